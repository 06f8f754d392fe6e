Imports OpenNETCF.Win32

''' <summary>
''' Edits or creates one registry value. The caller sets the five public fields and calls LoadData,
''' which shows the key, name, type and data. OK validates the input and opens the key named by
''' RegPath with write access, in the hive that the path's prefix names. It then converts the text
''' to the value's type, writes it, refreshes the main window's node and hides. Cancel, failed
''' checks and write errors leave the form without refreshing the main window.
''' </summary>
Public Class frmRegEdit
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Friend WithEvents lblKey As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents lblData As System.Windows.Forms.Label
    Friend WithEvents txtData As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.lblKey = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblType = New System.Windows.Forms.Label()
        Me.lblData = New System.Windows.Forms.Label()
        Me.txtData = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        '
        'lblKey
        '
        Me.lblKey.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblKey.Location = New System.Drawing.Point(4, 6)
        Me.lblKey.Size = New System.Drawing.Size(232, 18)
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(4, 28)
        Me.lblName.Size = New System.Drawing.Size(232, 18)
        Me.lblName.Text = "Value name:"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(4, 46)
        Me.txtName.Size = New System.Drawing.Size(232, 21)
        '
        'lblType
        '
        Me.lblType.Location = New System.Drawing.Point(4, 72)
        Me.lblType.Size = New System.Drawing.Size(232, 18)
        '
        'lblData
        '
        Me.lblData.Location = New System.Drawing.Point(4, 92)
        Me.lblData.Size = New System.Drawing.Size(232, 18)
        Me.lblData.Text = "Value data:"
        '
        'txtData
        '
        Me.txtData.AcceptsReturn = True
        Me.txtData.Location = New System.Drawing.Point(4, 110)
        Me.txtData.Multiline = True
        Me.txtData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtData.Size = New System.Drawing.Size(232, 110)
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(84, 228)
        Me.btnOK.Size = New System.Drawing.Size(72, 22)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(164, 228)
        Me.btnCancel.Size = New System.Drawing.Size(72, 22)
        Me.btnCancel.Text = "Cancel"
        '
        'frmRegEdit
        '
        Me.ClientSize = New System.Drawing.Size(240, 256)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtData)
        Me.Controls.Add(Me.lblData)
        Me.Controls.Add(Me.lblType)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.lblKey)
        Me.Text = "Edit Value"

    End Sub
#End Region

    Public ValueName As String
    Public ValueData As String
    ''' <summary>
    ''' Decides both the DWord display trimming and the conversion applied on save.
    ''' </summary>
    Public ValueType As RegistryValueKind
    Public KeyName As String
    ''' <summary>
    ''' Its hive prefix, from TrimHKey, picks the root, and GetSubKey's result is the key opened
    ''' under it.
    ''' </summary>
    Public RegPath As String

    ''' <summary>
    ''' Fills the form from the five fields. The data arrives as the value list shows it, so a
    ''' DWord keeps only its decimal part, e.g. "255 (0X000000FF)" gives "255".
    ''' </summary>
    Public Sub LoadData()
        lblKey.Text = KeyName
        txtName.Text = ValueName
        ' An existing value keeps its name: Rename changes it.
        txtName.ReadOnly = (ValueName <> "")
        lblType.Text = "Type: " & ValueType.ToString
        If ValueType = RegistryValueKind.DWord Then
            txtData.Text = Split(ValueData, " ")(0)
        Else
            txtData.Text = ValueData
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim RegK As RegistryKey
        Dim Number As Integer
        Dim SubKey As String = GetSubKey(RegPath)

        If Trim(txtName.Text) = "" Then
            MsgBox("Please enter a value name.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' TryParse accepts only signed 32-bit decimals, so hex such as 0xFF, or anything above
        ' 2147483647, is refused. Number keeps the parsed value for the write.
        If ValueType = RegistryValueKind.DWord AndAlso Not Integer.TryParse(Trim(txtData.Text), Number) Then
            MsgBox("Please enter a decimal number.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' A prefix other than these four leaves RegK as Nothing, which the next check reports as a
        ' key that cannot be opened.
        Select Case TrimHKey(RegPath)
            Case "HKCR"
                RegK = Registry.ClassesRoot.OpenSubKey(SubKey, True)
            Case "HKCU"
                RegK = Registry.CurrentUser.OpenSubKey(SubKey, True)
            Case "HKLM"
                RegK = Registry.LocalMachine.OpenSubKey(SubKey, True)
            Case "HKU"
                RegK = Registry.Users.OpenSubKey(SubKey, True)
        End Select
        If RegK Is Nothing Then
            MsgBox("Cannot open key " & RegPath & ".", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Try
            Select Case ValueType
                Case RegistryValueKind.DWord
                    RegK.SetValue(txtName.Text, Number, ValueType)
                Case RegistryValueKind.Binary
                    ' SimpleStringToByteArray drops the last token, so the hex pairs end in a space.
                    RegK.SetValue(txtName.Text, SimpleStringToByteArray(Trim(txtData.Text) & " "), ValueType)
                Case RegistryValueKind.MultiString
                    ' Each line becomes one string: carriage returns are stripped and trailing
                    ' line feeds trimmed, so "a" CR LF "b" CR LF is stored as the two strings "a"
                    ' and "b".
                    RegK.SetValue(txtName.Text, Split(txtData.Text.Replace(vbCr, "").TrimEnd(CChar(vbLf)), vbLf), ValueType)
                Case Else
                    RegK.SetValue(txtName.Text, txtData.Text, ValueType)
            End Select
        Catch ex As Exception
            ' On a write error the form stays open with its input, and Finally still closes the
            ' key.
            ErrLog("frmRegEdit", ex.Message)
            MsgBox("Error writing value.", MsgBoxStyle.Exclamation)
            Exit Sub
        Finally
            RegK.Close()
        End Try

        ' Runs only after a successful write, so the main window shows the new data.
        modMain.frmRegistry.RefreshNode()
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Hide()
    End Sub
End Class
