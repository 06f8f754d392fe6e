''' <summary>
''' Collects the search options into RegFind and hands the search to the main window. Find first
''' checks that there is text to look for and at least one place to look. It then copies the text
''' and the five check boxes into RegFind and clears the main window's earlier find details. Last,
''' it hides itself and clicks the main window's Find Next menu item, so the search runs through the
''' same path as Find Next.
''' </summary>
Public Class frmFind
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Friend WithEvents lblFind As System.Windows.Forms.Label
    Friend WithEvents txtFind As System.Windows.Forms.TextBox
    Friend WithEvents chkKey As System.Windows.Forms.CheckBox
    Friend WithEvents chkData As System.Windows.Forms.CheckBox
    Friend WithEvents chkValue As System.Windows.Forms.CheckBox
    Friend WithEvents chkMatch As System.Windows.Forms.CheckBox
    Friend WithEvents chkCase As System.Windows.Forms.CheckBox
    Friend WithEvents btnFind As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        Me.lblFind = New System.Windows.Forms.Label()
        Me.txtFind = New System.Windows.Forms.TextBox()
        Me.chkKey = New System.Windows.Forms.CheckBox()
        Me.chkData = New System.Windows.Forms.CheckBox()
        Me.chkValue = New System.Windows.Forms.CheckBox()
        Me.chkMatch = New System.Windows.Forms.CheckBox()
        Me.chkCase = New System.Windows.Forms.CheckBox()
        Me.btnFind = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        '
        'lblFind
        '
        Me.lblFind.Location = New System.Drawing.Point(4, 6)
        Me.lblFind.Size = New System.Drawing.Size(232, 18)
        Me.lblFind.Text = "Find what:"
        '
        'txtFind
        '
        Me.txtFind.Location = New System.Drawing.Point(4, 26)
        Me.txtFind.Size = New System.Drawing.Size(232, 21)
        '
        'chkKey
        '
        Me.chkKey.Checked = True
        Me.chkKey.Location = New System.Drawing.Point(4, 54)
        Me.chkKey.Size = New System.Drawing.Size(232, 20)
        Me.chkKey.Text = "Keys"
        '
        'chkData
        '
        Me.chkData.Checked = True
        Me.chkData.Location = New System.Drawing.Point(4, 76)
        Me.chkData.Size = New System.Drawing.Size(232, 20)
        Me.chkData.Text = "Value names"
        '
        'chkValue
        '
        Me.chkValue.Checked = True
        Me.chkValue.Location = New System.Drawing.Point(4, 98)
        Me.chkValue.Size = New System.Drawing.Size(232, 20)
        Me.chkValue.Text = "Value data"
        '
        'chkMatch
        '
        Me.chkMatch.Location = New System.Drawing.Point(4, 126)
        Me.chkMatch.Size = New System.Drawing.Size(232, 20)
        Me.chkMatch.Text = "Match whole string only"
        '
        'chkCase
        '
        Me.chkCase.Location = New System.Drawing.Point(4, 148)
        Me.chkCase.Size = New System.Drawing.Size(232, 20)
        Me.chkCase.Text = "Match case"
        '
        'btnFind
        '
        Me.btnFind.Location = New System.Drawing.Point(84, 178)
        Me.btnFind.Size = New System.Drawing.Size(72, 22)
        Me.btnFind.Text = "Find"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(164, 178)
        Me.btnCancel.Size = New System.Drawing.Size(72, 22)
        Me.btnCancel.Text = "Cancel"
        '
        'frmFind
        '
        Me.AcceptButton = Me.btnFind
        Me.ClientSize = New System.Drawing.Size(240, 206)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnFind)
        Me.Controls.Add(Me.chkCase)
        Me.Controls.Add(Me.chkMatch)
        Me.Controls.Add(Me.chkValue)
        Me.Controls.Add(Me.chkData)
        Me.Controls.Add(Me.chkKey)
        Me.Controls.Add(Me.txtFind)
        Me.Controls.Add(Me.lblFind)
        Me.Text = "Find"

    End Sub
#End Region

    ''' <summary>
    ''' Starts a fresh search from the selected key, as Find Next runs it.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFind.Click
        If txtFind.Text = "" Then
            MsgBox("Please enter the text to find.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' Keys, value names and value data all start checked. Unchecking all three is refused,
        ' because the search would have nowhere to look.
        If Not (chkKey.Checked Or chkData.Checked Or chkValue.Checked) Then
            MsgBox("Please choose where to look.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        RegFind.Value = txtFind.Text
        RegFind.FindKey = chkKey.Checked
        RegFind.FindData = chkData.Checked
        RegFind.FindValue = chkValue.Checked
        RegFind.MatchString = chkMatch.Checked
        RegFind.CaseSensitive = chkCase.Checked
        modMain.frmRegistry.ClearFindDetails()
        Me.Hide()
        modMain.frmRegistry.mnuSearchNext.PerformClick()
    End Sub


    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Hide()
    End Sub
End Class
