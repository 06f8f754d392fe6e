' Handles the registry form's export, backup and copy tools, plus two menu entries that open the
' value editor. ExportRegistry and BackupAll ask for a file name, open the shared writer sw and
' write a REGEDIT4 header. They then pass hive and subkey strings to ExportKey, which walks the
' key tree depth-first: it writes a bracketed section header before each subkey and one line per
' value. ExportKey may run only while sw is open, and both callers close and clear sw afterwards,
' whether the export succeeded or failed. CopyRegistry walks a source key the same way and
' recreates each value and subkey under a new path in the same hive.
Imports System.IO
Imports OpenNETCF.Win32

Partial Public Class frmRegistry
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Shared by ExportRegistry and BackupAll; each sets its own Filter and FileName before showing
    ''' it, so no setting carries over from the other tool.
    ''' </summary>
    Friend WithEvents saveDlg As System.Windows.Forms.SaveFileDialog
    ''' <summary>
    ''' Used by RestoreAll, which sets its Filter each time before showing it.
    ''' </summary>
    Friend WithEvents openDlg As System.Windows.Forms.OpenFileDialog

#End Region
    ''' <summary>
    ''' Shared by ExportRegistry and BackupAll with ExportKey. It must be open before ExportKey
    ''' runs, because ExportKey writes straight to it.
    ''' </summary>
    Private sw As System.IO.StreamWriter

    ''' <summary>
    ''' Opens the shared editor to add a new MultiString value to the key selected in the tree.
    ''' </summary>
    Private Sub mnuEditMultiString_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditMultiString.Click
        If PopupDemoMessage(False) Then Exit Sub
        If tvwReg Is Nothing Then Exit Sub
        If tvwReg.SelectedNode Is Nothing Then Exit Sub
        ' A node without a parent sits at the top of the tree and is refused, so the editor only
        ' ever receives a key below that level.
        If tvwReg.SelectedNode.Parent Is Nothing Then
            MsgBox("Cannot add key to top level key", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' The editor form is created once and then reused, so every field, including ValueName and
        ' ValueData, is reset here to avoid carrying over what was entered last time.
        If modMain.frmRegEdit Is Nothing Then modMain.frmRegEdit = New frmRegEdit
        ' The node's Tag holds the key path that the editor receives as RegPath, and the node's
        ' Text is the key's display name.
        modMain.frmRegEdit.RegPath = tvwReg.SelectedNode.Tag
        modMain.frmRegEdit.KeyName = tvwReg.SelectedNode.Text
        modMain.frmRegEdit.ValueData = ""
        modMain.frmRegEdit.ValueType = RegistryValueKind.MultiString
        modMain.frmRegEdit.ValueName = ""
        modMain.frmRegEdit.LoadData()
        modMain.frmRegEdit.Show()
    End Sub

    ''' <summary>
    ''' Same flow as the MultiString handler but for an ExpandString value; ValueName and ValueData
    ''' are set in the other order, which makes no difference because all fields are set before
    ''' LoadData runs.
    ''' </summary>
    Private Sub mnuEditExpString_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditExpString.Click
        If PopupDemoMessage(False) Then Exit Sub
        If tvwReg Is Nothing Then Exit Sub
        If tvwReg.SelectedNode Is Nothing Then Exit Sub
        If tvwReg.SelectedNode.Parent Is Nothing Then
            MsgBox("Cannot add key to top level key", MsgBoxStyle.Critical)
            Exit Sub
        End If
        If modMain.frmRegEdit Is Nothing Then modMain.frmRegEdit = New frmRegEdit
        modMain.frmRegEdit.RegPath = tvwReg.SelectedNode.Tag
        modMain.frmRegEdit.KeyName = tvwReg.SelectedNode.Text
        modMain.frmRegEdit.ValueType = RegistryValueKind.ExpandString
        modMain.frmRegEdit.ValueName = ""
        modMain.frmRegEdit.ValueData = ""
        modMain.frmRegEdit.LoadData()
        modMain.frmRegEdit.Show()
    End Sub

    ''' <summary>
    ''' Public wrapper around LoadKeyDetails so that code outside this form can trigger it.
    ''' </summary>
    Public Sub RefreshNode()
        Call LoadKeyDetails()
    End Sub

    Private Sub mnuToolExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolExport.Click
        If PopupDemoMessage(False) Then Exit Sub
        Call ExportRegistry()
    End Sub

    ''' <summary>
    ''' Writes a .reg-style text file starting from the key held in RegFind; a failure at any point
    ''' is logged and reported, and the writer is closed in every case.
    ''' </summary>
    Private Sub ExportRegistry()
        'exports the whole registry to a txt file that user specifies
        Dim sHKey As String, sSubKey As String
        Dim sFile As String

        Try
            saveDlg.Filter = "Registry files (*.reg)|*.reg"
            ' The "yyyyMdd" format gives no leading zero to a single-digit month, so month 3
            ' appears as one digit. No extension is added here.
            saveDlg.FileName = "Reg(" & Format(Now, "yyyyMdd") & ")"

            If saveDlg.ShowDialog <> DialogResult.Cancel Then
                sFile = saveDlg.FileName
                Application.DoEvents()

                ' Only the key held in RegFind and everything below it is exported, not every
                ' hive.
                sHKey = RegFind.HKey
                sSubKey = RegFind.SubKey

                sw = New System.IO.StreamWriter(sFile)
                sw.WriteLine("REGEDIT4")
                sw.WriteLine("")

                ' Mid(sSubKey, 2) drops the first character. For a path such as "\HKLM" it
                ' gives "HKLM", which matches the hive, so the header is skipped here because
                ' ExportKey writes "[HKLM]" itself. The comparison ignores case.
                If StrComp(sHKey, Mid(sSubKey, 2), CompareMethod.Text) <> 0 Then
                    ' For example, hive "HKLM" and subkey "Software" give "[HKLM\Software]". It
                    ' must come before ExportKey runs, because ExportKey writes this key's values
                    ' straight after it.
                    sw.WriteLine("[" & sHKey & "\" & sSubKey & "]")
                End If

                Cursor.Current = Cursors.WaitCursor
                ' ExportKey logs its own exceptions and does not rethrow them, so a key that fails
                ' part-way is skipped and "Export done!" still appears.
                ExportKey(sHKey, sSubKey, False)
                sw.WriteLine("")
                MsgBox("Export done!", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            Call ErrLog("BackupAll", ex.Message)
            MsgBox("Export failed!", MsgBoxStyle.Information)
            Cursor.Current = Cursors.Default
        End Try
        ' Runs after success, failure or cancel; on cancel sw was never opened and is skipped.
        ' Setting sw to Nothing marks the writer as closed before the next export.
        If Not sw Is Nothing Then
            sw.Flush()
            sw.Close()
            sw = Nothing
        End If
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Writes one key's values to sw, then for each subkey writes a blank line and its header and
    ''' recurses, so every section header precedes its own values.
    ''' </summary>
    Private Sub ExportKey(ByVal HKey As String, ByVal SubKey As String, _
           Optional ByVal IsRoot As Boolean = False)
        'used by ExportRegistry

        Dim b() As Byte
        Dim DwordValue As Integer
        Dim StrValue As String
        Dim ipos As Integer
        Dim HexData As String
        Dim ValueKind As RegistryValueKind
        Dim MultiStrArray() As String, MultiStrValue As String

        Dim oRegKey As RegistryKey
        Dim RegArray() As String

        Dim i As Integer

        Try
            ' Each of the four hive abbreviations maps to its root key. Any other HKey leaves
            ' oRegKey unset, and the method returns without writing anything.
            Select Case HKey
                Case "HKCR"
                    ' Root-marker case: the hive itself is opened, its header is written here
                    ' because the caller skipped it, and SubKey is cleared so child paths are
                    ' built as "HKCR\child" with nothing doubled.
                    If StrComp("HKCR", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                        oRegKey = Registry.ClassesRoot.OpenSubKey("")
                        SubKey = ""
                        sw.WriteLine("[" & HKey & "]")
                    Else
                        oRegKey = Registry.ClassesRoot.OpenSubKey(SubKey)
                    End If
                Case "HKCU"
                    If StrComp("HKCU", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                        oRegKey = Registry.CurrentUser.OpenSubKey("")
                        SubKey = ""
                        sw.WriteLine("[" & HKey & "]")
                    Else
                        oRegKey = Registry.CurrentUser.OpenSubKey(SubKey)
                    End If
                Case "HKLM"
                    If StrComp("HKLM", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                        oRegKey = Registry.LocalMachine.OpenSubKey("")
                        SubKey = ""
                        sw.WriteLine("[" & HKey & "]")
                    Else
                        oRegKey = Registry.LocalMachine.OpenSubKey(SubKey)
                    End If
                Case "HKU"
                    If StrComp("HKU", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                        oRegKey = Registry.Users.OpenSubKey("")
                        SubKey = ""
                        sw.WriteLine("[" & HKey & "]")
                    Else
                        oRegKey = Registry.Users.OpenSubKey(SubKey)
                    End If
            End Select

            If oRegKey Is Nothing Then Exit Sub
            RegArray = oRegKey.GetValueNames
            ' An empty name array has an upper bound of -1, so a key with no values skips this
            ' loop; the same holds for the subkey loop below.
            For i = 0 To RegArray.GetUpperBound(0)
                ValueKind = oRegKey.GetValueKind(RegArray(i))
                Select Case ValueKind
                    Case RegistryValueKind.Binary
                        b = oRegKey.GetValue(RegArray(i))
                        HexData = ByteArrayToString(b)
                        ' A value named "Default" in any case is written as the "@" entry. Only
                        ' the Binary, DWord and String branches make this check; the other kinds
                        ' keep the name in quotes.
                        If StrComp(RegArray(i), "Default", CompareMethod.Text) = 0 Then
                            sw.WriteLine("@=" & DefaultBinary & HexData)
                        Else
                            sw.WriteLine("""" & RegArray(i) & """=hex(3):" & HexData)
                        End If

                    Case RegistryValueKind.DWord
                        DwordValue = oRegKey.GetValue(RegArray(i))
                        If StrComp(RegArray(i), "Default", CompareMethod.Text) = 0 Then
                            ' "X8" gives eight upper-case hex digits: 255 becomes "000000FF", and
                            ' a negative Integer such as -1 becomes "FFFFFFFF".
                            sw.WriteLine("@=dword:" & DwordValue.ToString("X8"))
                        Else
                            sw.WriteLine("""" & RegArray(i) & """=dword:" & DwordValue.ToString("X8"))
                        End If

                    Case RegistryValueKind.String
                        StrValue = Convert.ToString(oRegKey.GetValue(RegArray(i)))
                        If StrComp(RegArray(i), "Default", CompareMethod.Text) = 0 Then
                            sw.WriteLine("@=""" & StrValue & """")
                        Else
                            sw.WriteLine("""" & RegArray(i) & """=""" & StrValue & """")
                        End If

                    Case RegistryValueKind.MultiString
                        MultiStrArray = oRegKey.GetValue(RegArray(i))
                        MultiStrValue = ""
                        ' Every element, the last included, is followed by vbCrLf, so {"a","b"}
                        ' becomes "a" CRLF "b" CRLF before it is turned into bytes for the hex(7)
                        ' line.
                        For ipos = 0 To MultiStrArray.GetUpperBound(0)
                            MultiStrValue = MultiStrValue & MultiStrArray(ipos) & vbCrLf
                        Next
                        b = StringToByteArray(MultiStrValue)
                        HexData = ByteArrayToString(b)
                        sw.WriteLine("""" & RegArray(i) & """=hex(7):" & HexData)

                    ' Expandable strings are written as hex(2) from the string's bytes rather than
                    ' as quoted text.
                    Case RegistryValueKind.ExpandString
                        StrValue = Convert.ToString(oRegKey.GetValue(RegArray(i)))
                        'convert it to a byte array first
                        b = StringToByteArray(StrValue)
                        StrValue = ByteArrayToString(b)
                        sw.WriteLine("""" & RegArray(i) & """=hex(2):" & StrValue)

                    ' Values with kind None are read as text, turned into bytes and written in a
                    ' U:"..." form.
                    Case RegistryValueKind.None
                        StrValue = Convert.ToString(oRegKey.GetValue(RegArray(i)))
                        b = StringToByteArray(StrValue)
                        HexData = ByteArrayToString(b)
                        sw.WriteLine("""" & RegArray(i) & """=U:""" & HexData & """")
                End Select
            Next

            RegArray = oRegKey.GetSubKeyNames

            For ipos = 0 To RegArray.GetUpperBound(0)
                ' At the hive root SubKey is empty, so the child path is just the child's name.
                ' For example, under HKCU the child "Software" gets "[HKCU\Software]" and the call
                ' ExportKey("HKCU","Software"), whose child "Classes" then gets
                ' "[HKCU\Software\Classes]".
                If SubKey = "" Then
                    sw.WriteLine("")
                    sw.WriteLine("[" & HKey & "\" & RegArray(ipos) & "]")
                    Call ExportKey(HKey, RegArray(ipos))
                Else
                    sw.WriteLine("")
                    sw.WriteLine("[" & HKey & "\" & SubKey & "\" & RegArray(ipos) & "]")
                    Call ExportKey(HKey, SubKey & "\" & RegArray(ipos))
                End If
            Next

        Catch ex As Exception
            ' Lines already written for this key stay in the file; the error is only logged, and
            ' the caller continues with the next key.
            Call ErrLog("ExportKey", ex.Message)
        End Try
        ' The parent key stays open while all its descendants are exported, so open handles grow
        ' with the depth of the tree; each is closed here on the way back up.
        If Not oRegKey Is Nothing Then
            oRegKey.Close()
            oRegKey.Dispose()
            oRegKey = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Recursively copies every value and subkey below SubKey to NewSubKey within the same hive. It
    ''' returns True when this level completes, and False when no node is selected or an exception
    ''' occurs.
    ''' </summary>
    Private Function CopyRegistry(ByVal HKey As String, ByVal SubKey As String, _
           Optional ByVal NewSubKey As String = "") As Boolean
        'used by find/replace

        Dim tn As TreeNode
        ' Without a selected tree node it returns False before touching the registry.
        If tvwReg.SelectedNode Is Nothing Then Exit Function
        tn = tvwReg.SelectedNode

        Dim ipos As Integer
        'current Registry key object that has just been located


        Dim oRegKey As RegistryKey
        Dim oRegKeyNew As RegistryKey
        Dim RegArray() As String

        Try
            ' The source is opened and the target created or opened in the same hive, so a copy
            ' never crosses hives.
            Select Case HKey
                Case "HKCR"
                    If StrComp("HKCR", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                        oRegKey = Registry.ClassesRoot.OpenSubKey("")
                        SubKey = ""
                        oRegKeyNew = Registry.ClassesRoot.CreateSubKey(NewSubKey)
                    Else
                        oRegKey = Registry.ClassesRoot.OpenSubKey(SubKey)
                        oRegKeyNew = Registry.ClassesRoot.CreateSubKey(NewSubKey)
                    End If
                Case "HKCU"
                    If StrComp("HKCU", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                        oRegKey = Registry.CurrentUser.OpenSubKey("")
                        SubKey = ""
                        oRegKeyNew = Registry.CurrentUser.CreateSubKey(NewSubKey)
                    Else
                        oRegKey = Registry.CurrentUser.OpenSubKey(SubKey)
                        oRegKeyNew = Registry.CurrentUser.CreateSubKey(NewSubKey)
                    End If
                Case "HKLM"
                    If StrComp("HKLM", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                        oRegKey = Registry.LocalMachine.OpenSubKey("")
                        SubKey = ""
                        oRegKeyNew = Registry.LocalMachine.CreateSubKey(NewSubKey)
                    Else
                        oRegKey = Registry.LocalMachine.OpenSubKey(SubKey)
                        oRegKeyNew = Registry.LocalMachine.CreateSubKey(NewSubKey)
                    End If
                Case "HKU"
                    If StrComp("HKU", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                        oRegKey = Registry.Users.OpenSubKey("")
                        SubKey = ""
                        oRegKeyNew = Registry.Users.CreateSubKey(NewSubKey)
                    Else
                        oRegKey = Registry.Users.OpenSubKey(SubKey)
                        oRegKeyNew = Registry.Users.CreateSubKey(NewSubKey)
                    End If
            End Select

            If oRegKey Is Nothing Then Exit Function

            RegArray = oRegKey.GetValueNames

            For ipos = 0 To RegArray.GetUpperBound(0)
                ' Values are copied by name with their kind, so a value that already exists under
                ' the target is overwritten.
                oRegKeyNew.SetValue(RegArray(ipos), oRegKey.GetValue(RegArray(ipos)), oRegKey.GetValueKind(RegArray(ipos)))
            Next

            RegArray = oRegKey.GetSubKeyNames

            For ipos = 0 To RegArray.GetUpperBound(0)
                If SubKey = "" Then
                    ' At the hive root each child is copied to a subkey of the same name under NewSubKey.
                    Call CopyRegistry(HKey, RegArray(ipos), NewSubKey & "\" & RegArray(ipos))
                Else
                    ' For example, SubKey "Software\A", NewSubKey "Software\B" and child "X" copy
                    ' "Software\A\X" to "Software\B\X".
                    Call CopyRegistry(HKey, SubKey & "\" & RegArray(ipos), NewSubKey & "\" & RegArray(ipos))
                End If
            Next

            ' The recursive calls' return values are not checked, so True reflects only that no
            ' exception reached this level.
            CopyRegistry = True

        Catch ex As Exception
            ' Each failing level shows its own message box, so a deep copy can raise several in a
            ' row.
            Call ErrLog("BackupAll", ex.Message)
            MsgBox(ex.Message)
        End Try
        ' Both keys are closed whether or not the copy succeeded.
        If Not oRegKeyNew Is Nothing Then
            oRegKeyNew.Close()
            oRegKeyNew.Dispose()
        End If

        If Not oRegKey Is Nothing Then
            oRegKey.Close()
            oRegKey.Dispose()
            oRegKey = Nothing
        End If
    End Function

    Private Sub mnuToolAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolAbout.Click
        ' The About form is created once and the same instance is shown on later clicks.
        If modMain.frmAbout Is Nothing Then modMain.frmAbout = New frmAbout
        modMain.frmAbout.Show()
    End Sub

    ''' <summary>
    ''' Exports every hive listed under the tree's first node into one file through the same writer
    ''' and recursion as ExportRegistry.
    ''' </summary>
    Private Sub BackupAll()
        'starts with each root key and exports
        Dim sHKey As String, sSubKey As String
        Dim tn As TreeNode
        Dim sFile As String
        Dim I As Integer

        Try
            saveDlg.Filter = "Bkp files (*.reg)|*.reg"
            ' Unlike ExportRegistry, this name already includes the .reg extension.
            saveDlg.FileName = "FullBackup(" & Format(Now, "yyyyMdd") & ").reg"

            If saveDlg.ShowDialog <> DialogResult.Cancel Then
                sFile = saveDlg.FileName
                Application.DoEvents()
                'get the treenode that contains the root
                tn = tvwReg.Nodes(0)

                sw = New StreamWriter(sFile)
                sw.WriteLine("REGEDIT4")
                sw.WriteLine("")
                Cursor.Current = Cursors.WaitCursor
                ' No section header is written here. ExportKey writes "[hive]" itself only
                ' when the subkey matches the root marker.
                For I = 0 To tn.Nodes.Count - 1
                    ' Each top-level child's Tag is split by TrimHKey and GetSubKey into the hive
                    ' and subkey pair that ExportKey expects.
                    sHKey = TrimHKey(tn.Nodes(I).Tag)
                    sSubKey = GetSubKey(tn.Nodes(I).Tag)
                    Call ExportKey(sHKey, sSubKey)
                Next
                sw.WriteLine("")
                MsgBox("Backup done!", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
            Call ErrLog("BackupAll", ex.Message)
            MsgBox("Backup failed!", MsgBoxStyle.Information)
            Cursor.Current = Cursors.Default
        End Try
        ' Closes and clears the shared writer after success, failure or cancel, as ExportRegistry
        ' does.
        If Not sw Is Nothing Then
            sw.Flush()
            sw.Close()
            sw = Nothing
        End If
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub mnuToolBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToolBackup.Click
        If PopupDemoMessage(False) Then Exit Sub
        BackupAll()
    End Sub

    Private Sub RestoreAll()
        'restore the specified bkp file
        Cursor.Current = Cursors.WaitCursor
        Try
            openDlg.Filter = "Bkp files (*.bkp)|*.bkp"
            openDlg.ShowDialog()
            Dim sFile As String
            sFile = openDlg.FileName
            MsgBox("Restore done!", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox("Restore failed!", MsgBoxStyle.Information)
            Cursor.Current = Cursors.Default
        End Try
        Cursor.Current = Cursors.Default
    End Sub

End Class
