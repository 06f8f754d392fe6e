''' <summary>
''' Dialog for entering one name, which it passes to and from its caller through RegModify. Each
''' time the form becomes visible it reads the caption and the current name from RegModify. OK
''' writes the edited text back to RegModify.Value before returning DialogResult.OK. A blank entry
''' is refused with a message, and the dialog stays open.
''' </summary>
Public Class frmEdit
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        '
        'lblName
        '
        Me.lblName.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblName.Location = New System.Drawing.Point(4, 6)
        Me.lblName.Size = New System.Drawing.Size(232, 18)
        '
        'txtName
        '
        Me.txtName.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.txtName.Location = New System.Drawing.Point(4, 26)
        Me.txtName.Size = New System.Drawing.Size(232, 21)
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(84, 54)
        Me.btnOK.Size = New System.Drawing.Size(72, 22)
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(164, 54)
        Me.btnCancel.Size = New System.Drawing.Size(72, 22)
        Me.btnCancel.Text = "Cancel"
        '
        'frmEdit
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(240, 82)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblName)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Edit"

    End Sub
#End Region

    ''' <summary>
    ''' Each opening shows the caption and the current name that the caller put in RegModify.
    ''' </summary>
    Private Sub frmEdit_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Not Me.Visible Then Exit Sub
        lblName.Text = RegModify.Name
        txtName.Text = RegModify.Value
        txtName.Focus()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Trim makes an entry of only spaces count as empty, but the untrimmed text is what gets
        ' stored.
        If Trim(txtName.Text) = "" Then
            MsgBox("Please enter a name.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        RegModify.Value = txtName.Text
        Me.DialogResult = DialogResult.OK
    End Sub

    ' Cancel leaves RegModify.Value as it was, so the caller changes nothing.
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
