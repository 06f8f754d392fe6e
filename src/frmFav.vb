Imports OpenNETCF.Win32

''' <summary>
''' Keeps a list of favourite registry keys as named values under REGPATH\Favourites in the local
''' machine hive, each value's data holding the key's tag. SaveKey adds a favourite, and LoadFav
''' refills the list box from the value names. Open passes the selected name through GetSelectedFav
''' to OpenKey. Delete removes the selected value and reloads the list. Close only hides the form,
''' so the list it shows stays as it is until LoadFav runs again.
''' </summary>
Public Class frmFav
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Friend WithEvents lstFav As System.Windows.Forms.ListBox
    Friend WithEvents btnOpen As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.lstFav = New System.Windows.Forms.ListBox()
        Me.btnOpen = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        '
        'lstFav
        '
        Me.lstFav.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.lstFav.Location = New System.Drawing.Point(2, 2)
        Me.lstFav.Size = New System.Drawing.Size(236, 210)
        '
        'btnOpen
        '
        Me.btnOpen.Location = New System.Drawing.Point(4, 218)
        Me.btnOpen.Size = New System.Drawing.Size(72, 22)
        Me.btnOpen.Text = "Open"
        '
        'btnDelete
        '
        Me.btnDelete.Location = New System.Drawing.Point(84, 218)
        Me.btnDelete.Size = New System.Drawing.Size(72, 22)
        Me.btnDelete.Text = "Delete"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(164, 218)
        Me.btnClose.Size = New System.Drawing.Size(72, 22)
        Me.btnClose.Text = "Close"
        '
        'frmFav
        '
        Me.ClientSize = New System.Drawing.Size(240, 246)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.btnOpen)
        Me.Controls.Add(Me.lstFav)
        Me.Text = "Favourites"

    End Sub
#End Region

    ' The key selected in the tree when the form was opened.
    Public Key As String

    ''' <summary>
    ''' Stores one favourite: the value's name is the favourite's name, its data the key's tag.
    ''' </summary>
    Public Sub SaveKey(ByVal Base As String, ByVal Name As String, ByVal Tag As String)
        ' CreateSubKey also creates the Favourites key on the first save, and saving under a name
        ' that already exists overwrites that favourite's tag.
        Dim RegKey As RegistryKey = Registry.LocalMachine.CreateSubKey(REGPATH & "\Favourites")
        RegKey.SetValue(Name, Tag)
        RegKey.Close()
    End Sub

    Public Sub LoadFav()
        Dim RegKey As RegistryKey
        lstFav.Items.Clear()
        RegKey = Registry.LocalMachine.OpenSubKey(REGPATH & "\Favourites")
        ' No Favourites key yet means no favourites, so the list stays cleared.
        If RegKey Is Nothing Then Exit Sub
        lstFav.Items.AddRange(RegKey.GetValueNames)
        RegKey.Close()
    End Sub

    Private Sub btnOpen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        If lstFav.SelectedItem Is Nothing Then Exit Sub
        OpenKey(GetSelectedFav(lstFav.SelectedItem))
    End Sub

    Private Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim RegKey As RegistryKey
        If lstFav.SelectedItem Is Nothing Then Exit Sub
        RegKey = Registry.LocalMachine.OpenSubKey(REGPATH & "\Favourites", True)
        If RegKey Is Nothing Then Exit Sub
        RegKey.DeleteValue(lstFav.SelectedItem)
        RegKey.Close()
        LoadFav()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Hide()
    End Sub
End Class
