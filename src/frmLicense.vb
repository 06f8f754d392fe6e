Imports OpenNETCF.Win32

''' <summary>
''' Shows and changes the program's registration. LoadLicenseInfo fills in the owner name, the
''' stored code and a status line: registered, evaluation expired, or the days left, computed as
''' TotalDays minus RunningDays. Register checks the typed code against the owner with IsRegKeyOK
''' and stores it as the License value under REGPATH. It then calls CheckRegistrationCode before
''' LoadLicenseInfo redraws the form.
''' </summary>
Public Class frmLicense
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Friend WithEvents lblOwner As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblCode As System.Windows.Forms.Label
    Friend WithEvents txtCode As System.Windows.Forms.TextBox
    Friend WithEvents btnRegister As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.lblOwner = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblCode = New System.Windows.Forms.Label()
        Me.txtCode = New System.Windows.Forms.TextBox()
        Me.btnRegister = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        '
        'lblOwner
        '
        Me.lblOwner.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.lblOwner.Location = New System.Drawing.Point(4, 6)
        Me.lblOwner.Size = New System.Drawing.Size(232, 18)
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblStatus.Location = New System.Drawing.Point(4, 28)
        Me.lblStatus.Size = New System.Drawing.Size(232, 18)
        '
        'lblCode
        '
        Me.lblCode.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.lblCode.Location = New System.Drawing.Point(4, 54)
        Me.lblCode.Size = New System.Drawing.Size(232, 18)
        Me.lblCode.Text = "Registration code:"
        '
        'txtCode
        '
        Me.txtCode.Location = New System.Drawing.Point(4, 74)
        Me.txtCode.Size = New System.Drawing.Size(232, 21)
        '
        'btnRegister
        '
        Me.btnRegister.Location = New System.Drawing.Point(84, 104)
        Me.btnRegister.Size = New System.Drawing.Size(72, 22)
        Me.btnRegister.Text = "Register"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(164, 104)
        Me.btnClose.Size = New System.Drawing.Size(72, 22)
        Me.btnClose.Text = "Close"
        '
        'frmLicense
        '
        Me.ClientSize = New System.Drawing.Size(240, 132)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnRegister)
        Me.Controls.Add(Me.txtCode)
        Me.Controls.Add(Me.lblCode)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblOwner)
        Me.Text = "Registration"

    End Sub
#End Region

    ''' <summary>
    ''' Shows the owner the code is tied to, the stored code and the state of the copy.
    ''' </summary>
    Public Sub LoadLicenseInfo()
        lblOwner.Text = "Owner: " & GetOwnerName()
        txtCode.Text = LoadLicense()
        If Not IsDemo Then
            lblStatus.Text = "Registered"
        ElseIf IsDemoExpired Then
            lblStatus.Text = "Evaluation expired"
        Else
            ' Example: with TotalDays 30 and RunningDays 12, the label reads "Evaluation: 18
            ' day(s) left".
            lblStatus.Text = "Evaluation: " & (TotalDays - RunningDays) & " day(s) left"
        End If
    End Sub

    Private Sub btnRegister_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRegister.Click
        Dim key As RegistryKey

        ' An invalid code changes nothing, so the stored code and the status stay as they were.
        If Not IsRegKeyOK(GetOwnerName(), txtCode.Text) Then
            MsgBox("Invalid registration code.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' Stored where LoadLicense reads it.
        key = Registry.LocalMachine.CreateSubKey(REGPATH)
        key.SetValue("License", txtCode.Text)
        key.Close()
        CheckRegistrationCode()
        LoadLicenseInfo()
        MsgBox("Thank you for registering.", MsgBoxStyle.Information)
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Hide()
    End Sub
End Class
