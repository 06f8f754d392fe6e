' Partial form code that imports a .reg-style text file into the registry and handles the Tools,
' context, View and Search menus. The import reads the file one line at a time and decides what
' each line is by its first character. A bracketed header line opens or creates a key and keeps it
' in objToSave. The value lines that follow are written into that key, so each value line depends
' on the last header above it. The menu handlers mostly check PopupDemoMessage first, then call
' import, delete, rename or find routines, or change which of the tree and list views is shown and
' where.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports OpenNETCF.Win32
Imports OpenNETCF.Windows.Forms

Partial Public Class frmRegistry
    Inherits System.Windows.Forms.Form

#Region "FORM_UI"
    ''' <summary>
    ''' These are declared WithEvents so that the Handles clauses further down can attach the click
    ''' handlers to them.
    ''' </summary>
    Friend WithEvents mnuItmPaste As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewValues As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewKeys As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewBoth As System.Windows.Forms.MenuItem
    Friend WithEvents mnuViewStatus As System.Windows.Forms.MenuItem
#End Region

    '============================================================================================
    'TOOL MENU
    '============================================================================================
    Private Sub ImportRegistry(Optional ByVal FileName As String = "")
        Dim sFilename As String
        Dim bytBinaryValue() As Byte
        Dim lngKeyPos As Long
        Dim sInputBuffer As String
        Dim arrMultiString() As String
        ' This is the key that value lines write into. Each handled header line replaces it, and
        ' it is closed once the whole file has been read.
        Dim objToSave As RegistryKey

        ' An empty FileName means the user picks the file in a dialog. A given name is only
        ' confirmed with a Yes/No box.
        If FileName = "" Then
            openDlg.Filter = "Reg files (*.reg)|*.reg"
            If openDlg.ShowDialog() <> DialogResult.Cancel Then
                sFilename = openDlg.FileName
            End If
        Else
            Dim iResponse As Integer
            iResponse = MsgBox("Do you want to import registry from " & FileName & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
            If iResponse = MsgBoxResult.No Then
                Exit Sub
            End If
            sFilename = FileName
        End If

        ' If the dialog is cancelled, sFilename stays Nothing. Visual Basic compares Nothing as
        ' equal to "", so nothing is read. LoadKeyDetails still runs at the end.
        If sFilename <> "" Then
            ' Pending UI messages are handled before the wait cursor is set and the long read
            ' begins.
            Application.DoEvents()
            Cursor.Current = Cursors.WaitCursor

            Dim srFile As New StreamReader(sFilename)

            sInputBuffer = srFile.ReadLine
            Do While Not sInputBuffer Is Nothing
                If sInputBuffer <> "" Then
                    Try
                        Dim tmpBase As String, tmpPath As String
                        Dim sBuff As String, sValueName As String
                        ' The first character picks the kind of line. Any line that starts with
                        ' something other than "[", "@" or a quote matches no case and is skipped.
                        Select Case Mid(sInputBuffer, 1, 1)
                            Case "["
                                If InStr(1, sInputBuffer, "\", CompareMethod.Text) > 0 Then
                                    ' For "[HKLM\Software\Foo]" the first "\" is at position 6, so
                                    ' Mid(s, 2, 4) gives "HKLM". A header with no backslash, such
                                    ' as "[HKLM]", has length 6 and also gives "HKLM" through
                                    ' Mid(s, 2, 4).
                                    tmpBase = Mid(sInputBuffer, 2, InStr(1, sInputBuffer, "\") - 2)
                                Else
                                    tmpBase = Mid(sInputBuffer, 2, (sInputBuffer.Length - 2))
                                End If
                                ' Removing "HKLM\" turns "[HKLM\Software\Foo]" into
                                ' "[Software\Foo]". The next two steps strip the last and then the
                                ' first character, which leaves "Software\Foo".
                                tmpPath = Replace(sInputBuffer, tmpBase & "\", "")
                                tmpPath = Mid(tmpPath, 1, Len(tmpPath) - 1)
                                tmpPath = Mid(tmpPath, 2)

                                ' Only these four abbreviated root names are matched, and Select
                                ' Case compares them with case. Any other base leaves objToSave
                                ' pointing at the previous key.
                                Select Case tmpBase
                                    Case "HKCR"
                                        ' A root-only header such as "[HKCR]" has no "HKCR\" to
                                        ' remove, so its path comes out as "HKCR" itself. That
                                        ' case is skipped, and no key is opened.
                                        If StrComp(tmpPath, "HKCR", CompareMethod.Text) = 0 Then
                                            'do notig
                                        Else
                                            ' The previous header's key is closed. The key is
                                            ' opened writable and created when OpenSubKey returns
                                            ' Nothing, so a header line works whether or not the
                                            ' key exists.
                                            If objToSave IsNot Nothing Then objToSave.Close()
                                            objToSave = Registry.ClassesRoot.OpenSubKey(tmpPath, True)
                                            If objToSave Is Nothing Then
                                                objToSave = Registry.ClassesRoot.CreateSubKey(tmpPath)
                                            End If
                                        End If

                                    Case "HKCU"
                                        If StrComp(tmpPath, "HKCU", CompareMethod.Text) = 0 Then
                                            'do notig
                                        Else
                                            If objToSave IsNot Nothing Then objToSave.Close()
                                            objToSave = Registry.CurrentUser.OpenSubKey(tmpPath, True)
                                            If objToSave Is Nothing Then
                                                objToSave = Registry.CurrentUser.CreateSubKey(tmpPath)
                                            End If
                                        End If

                                    Case "HKLM"
                                        If StrComp(tmpPath, "HKLM", CompareMethod.Text) = 0 Then
                                            'do notig
                                        Else
                                            If objToSave IsNot Nothing Then objToSave.Close()
                                            objToSave = Registry.LocalMachine.OpenSubKey(tmpPath, True)
                                            If objToSave Is Nothing Then
                                                objToSave = Registry.LocalMachine.CreateSubKey(tmpPath)
                                            End If
                                        End If

                                    Case "HKU"
                                        If StrComp(tmpPath, "HKU", CompareMethod.Text) = 0 Then
                                            'do notig
                                        Else
                                            If objToSave IsNot Nothing Then objToSave.Close()
                                            objToSave = Registry.Users.OpenSubKey(tmpPath, True)
                                            If objToSave Is Nothing Then
                                                objToSave = Registry.Users.CreateSubKey(tmpPath)
                                            End If
                                        End If

                                End Select

                            ' "@" marks the key's unnamed value, which is stored here under the
                            ' name "Default".
                            Case "@"
                                sValueName = "Default"

                                ' The two characters after the "@" must be ="; they open a string.
                                sBuff = Mid(sInputBuffer, 2, 2)

                                If StrComp(sBuff, "=""", CompareMethod.Text) = 0 Then
                                    lngKeyPos = InStr(1, sInputBuffer, "=""", CompareMethod.Text)
                                    ' For @="abc" (length 7), "=""" is found at position 2. Mid(s,
                                    ' 4, 7 - 2 - 2) returns "abc", so the closing quote is left
                                    ' out.
                                    sInputBuffer = Mid(sInputBuffer, lngKeyPos + 2, sInputBuffer.Length - lngKeyPos - 2)
                                    objToSave.SetValue(sValueName, sInputBuffer)
                                End If

                            Case """"

                                ' The name runs from position 2 up to the second quote. For
                                ' "Name"="val" that quote is at position 6, so Mid(s, 2, 4) gives
                                ' Name.
                                sValueName = Mid(sInputBuffer, 2, InStr(2, sInputBuffer, """", CompareMethod.Text) - 2)

                                ' The three characters starting at the name's closing quote tell
                                ' apart a plain string (quote, equals, quote) from the typed forms
                                ' checked below.
                                sBuff = Mid(sInputBuffer, InStr(2, sInputBuffer, """", CompareMethod.Text), 3)

                                If StrComp(sBuff, """=""", CompareMethod.Text) = 0 Then
                                    lngKeyPos = InStr(2, sInputBuffer, """=""", CompareMethod.Text)
                                    ' For "Name"="val" (length 12), lngKeyPos is 6, so Mid(s, 9,
                                    ' 12 - 6 - 3) returns val without its closing quote.
                                    sInputBuffer = Mid(sInputBuffer, lngKeyPos + 3, sInputBuffer.Length - lngKeyPos - 3)
                                    objToSave.SetValue(sValueName, sInputBuffer)

                                Else
                                    sBuff = Mid(sInputBuffer, InStr(2, sInputBuffer, """", CompareMethod.Text), 8)
                                    If StrComp(sBuff, """=dword:", CompareMethod.Text) = 0 Then
                                        lngKeyPos = InStr(2, sInputBuffer, """=dword:", CompareMethod.Text)
                                        ' For "N"=dword:0000000a (length 18), lngKeyPos is 3.
                                        ' Mid(s, 11, 18 - 3 - 7) returns the eight hex digits,
                                        ' which HexToDec converts before they are stored as a
                                        ' DWord.
                                        sInputBuffer = Mid(sInputBuffer, lngKeyPos + 8, sInputBuffer.Length - lngKeyPos - 7)

                                        objToSave.SetValue(sValueName, HexToDec(sInputBuffer), RegistryValueKind.DWord)
                                    Else
                                        ' Every hex(n) prefix is nine characters long, counting
                                        ' the closing quote of the name, so one nine-character
                                        ' slice serves all three type checks that follow.
                                        sBuff = Mid(sInputBuffer, InStr(2, sInputBuffer, """", CompareMethod.Text), 9)

                                        If StrComp(sBuff, """=hex(3):", CompareMethod.Text) = 0 Then
                                            'Binary
                                            lngKeyPos = InStr(2, sInputBuffer, """=hex(3):", CompareMethod.Text)
                                            ' For "N"=hex(3):01,02 (length 16), lngKeyPos is 3,
                                            ' and Mid(s, 12, 16 - 3 - 8) returns "01,02". That
                                            ' text is turned into bytes and stored as a Binary
                                            ' value.
                                            sInputBuffer = Mid(sInputBuffer, lngKeyPos + 9, sInputBuffer.Length - lngKeyPos - 8)
                                            bytBinaryValue = SimpleStringToByteArray(sInputBuffer)
                                            objToSave.SetValue(sValueName, bytBinaryValue, RegistryValueKind.Binary)

                                        ElseIf StrComp(sBuff, """=hex(7):", CompareMethod.Text) = 0 Then
                                            'Multi String
                                            lngKeyPos = InStr(2, sInputBuffer, """=hex(7):", CompareMethod.Text)
                                            sInputBuffer = Mid(sInputBuffer, lngKeyPos + 9, sInputBuffer.Length - lngKeyPos - 8)
                                            bytBinaryValue = SimpleStringToByteArray(sInputBuffer)
                                            ' The hex text becomes bytes first, and
                                            ' SimpleByteArrayToMS then splits those bytes into the
                                            ' array that is stored as a MultiString value.
                                            arrMultiString = SimpleByteArrayToMS(bytBinaryValue)
                                            objToSave.SetValue(sValueName, arrMultiString, RegistryValueKind.MultiString)

                                        ElseIf StrComp(sBuff, """=hex(2):", CompareMethod.Text) = 0 Then
                                            lngKeyPos = InStr(2, sInputBuffer, """=hex(2):", CompareMethod.Text)
                                            sInputBuffer = Mid(sInputBuffer, lngKeyPos + 9, sInputBuffer.Length - lngKeyPos - 8)
                                            ' The bytes are the UTF-16 text that StringToByteArray wrote;
                                            ' the last token (empty after the closing space, or an older
                                            ' file's closing quote) is dropped.
                                            bytBinaryValue = SimpleStringToByteArray(sInputBuffer)
                                            sInputBuffer = System.Text.Encoding.Unicode.GetString(bytBinaryValue)
                                            ' The decoded text is stored as ExpandString, so it
                                            ' keeps its type and is not written as a plain string.
                                            objToSave.SetValue(sValueName, sInputBuffer, RegistryValueKind.ExpandString)

                                        ElseIf StrComp(Mid(sInputBuffer, InStr(2, sInputBuffer, """", CompareMethod.Text), 4), """=U:", CompareMethod.Text) = 0 Then
                                            'String
                                            lngKeyPos = InStr(2, sInputBuffer, """=U:", CompareMethod.Text)
                                            ' The "=U:" prefix is 5 characters. The remainder after
                                            ' it is the hex of the UTF-16 text, as the export writes
                                            ' it; the closing quote is the last token, which is dropped.
                                            sInputBuffer = Mid(sInputBuffer, lngKeyPos + 5, sInputBuffer.Length - lngKeyPos - 4)
                                            bytBinaryValue = SimpleStringToByteArray(sInputBuffer)
                                            sInputBuffer = System.Text.Encoding.Unicode.GetString(bytBinaryValue)
                                            ' This value is written with
                                            ' RegistryValueKind.Unknown, so the string's stored
                                            ' type is left to SetValue.
                                            objToSave.SetValue(sValueName, sInputBuffer, RegistryValueKind.Unknown)
                                        End If
                                    End If
                                End If
                        End Select
                    Catch ex As Exception
                        ' An error on one line is logged, and that line is skipped. The loop then
                        ' goes on with the next line, so a partly bad file still imports its good
                        ' lines.
                        ErrLog("ImportRegistry", ex.Message)
                    End Try
                End If
                sInputBuffer = srFile.ReadLine
            Loop
            ' The reader is closed before the success message. That message appears whenever a
            ' file was read, even if some lines failed and were logged.
            srFile.Close()
            srFile = Nothing
            MsgBox("Import done!", MsgBoxStyle.Information)
        End If

        ' The last key opened by a header is still open here, so it is closed and disposed once
        ' after the loop.
        If objToSave Is Nothing = False Then
            objToSave.Close()
            objToSave.Dispose()
            objToSave = Nothing
        End If
        Cursor.Current = Cursors.Default

        ' This runs even when no file was chosen or the confirmation was answered No before
        ' reading began.
        LoadKeyDetails()
    End Sub

    Private Sub mnuToolImport_Click(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) Handles mnuToolImport.Click
        ' When PopupDemoMessage returns True, the import is not started.
        If PopupDemoMessage(False) = True Then Exit Sub

        ImportRegistry()
    End Sub

    '============================================================================================
    'POPUP CONTROL
    '============================================================================================
    Private Sub mnuConDelete_Click(ByVal sender As Object, _
                                   ByVal e As System.EventArgs) Handles mnuConDelete.Click
        ' Deleting uses the same PopupDemoMessage check as import. Rename below has no such check.
        If PopupDemoMessage(False) = True Then Exit Sub

        RemoveSubKey()
    End Sub

    Private Sub mnuConRename_Click(ByVal sender As Object, _
                                   ByVal e As System.EventArgs) Handles mnuConRename.Click
        RenameKey()
    End Sub

    '============================================================================================
    'POPUP MENU
    '============================================================================================
    Private Sub PasteKeyName()
        '''/////////////////////////////////////////////
        'Paste copied KeyName to a choosen TreeNode
        '''/////////////////////////////////////////////
        Dim strTmpName As String

        If tvwReg.SelectedNode Is Nothing Then Exit Sub
        ' Only the node's displayed text is replaced here. The shown code writes nothing to the
        ' registry.
        strTmpName = OpenNETCF.Windows.Forms.Clipboard.GetText
        tvwReg.SelectedNode.Text = strTmpName
    End Sub

    Private Sub lvwReg_MouseUp(ByVal sender As Object, _
                               ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim popupLoc As Point
        ' The event's coordinates are relative to lvwReg, which is also the control the menu is
        ' shown against, so the popup opens where the mouse was released.
        popupLoc.X = e.X
        popupLoc.Y = e.Y

        If lvwReg.FocusedItem Is Nothing = False Then
            ' The focused item's text is stored in RegFind before the menu opens, so the menu's
            ' commands act on that item.
            RegFind.SelectedValue = lvwReg.FocusedItem.Text
        End If

        ' Paste is enabled only when a value name has been copied into RegTmpValue.
        If RegTmpValue.Name = "" Then
            mnuItmPaste.Enabled = False
        Else
            mnuItmPaste.Enabled = True
        End If

        popupMnu.Show(lvwReg, popupLoc)
    End Sub

    '============================================================================================
    'VIEW MENU
    '============================================================================================
    Private Sub mnuViewStatus_Click(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) Handles mnuViewStatus.Click
        ' Each click flips the check mark, and the status bar's visibility follows the new state.
        mnuViewStatus.Checked = Not mnuViewStatus.Checked
        If mnuViewStatus.Checked = True Then
            StatBar.Visible = True
        Else
            StatBar.Visible = False
        End If
    End Sub

    Private Sub mnuViewBoth_Click(ByVal sender As Object, _
                                  ByVal e As System.EventArgs) Handles mnuViewBoth.Click
        ' The three view items act as a radio group: the chosen one is checked and the other two
        ' are cleared.
        mnuViewBoth.Checked = True
        mnuViewKeys.Checked = False
        mnuViewValues.Checked = False
        lvwReg.Visible = True
        tvwReg.Visible = True
        ' The tree takes y = 2 to 144 and the list takes y = 146 to 248, which leaves a 2-pixel
        ' gap between them.
        tvwReg.Top = 2
        tvwReg.Height = 142
        lvwReg.Top = 146
        lvwReg.Height = 102
    End Sub

    Private Sub mnuViewValues_Click(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) Handles mnuViewValues.Click
        mnuViewValues.Checked = True
        mnuViewKeys.Checked = False
        mnuViewBoth.Checked = False
        lvwReg.Visible = True
        ' When the list is shown alone it starts at y = 10 and is given the height the hidden tree
        ' would otherwise use.
        lvwReg.Top = 10
        ' The list fills the form less 50 pixels; a 320-pixel form gives 270.
        lvwReg.Height = Me.Height - 50
        tvwReg.Visible = False
    End Sub

    Private Sub mnuViewKeys_Click(ByVal sender As Object, _
                                  ByVal e As System.EventArgs) Handles mnuViewKeys.Click
        mnuViewKeys.Checked = True
        mnuViewValues.Checked = False
        mnuViewBoth.Checked = False
        tvwReg.Visible = True
        ' When the tree is shown alone it uses the same top of 10 as the values-only view.
        tvwReg.Top = 10
        ' The tree fills the form less 50 pixels.
        tvwReg.Height = Me.Height - 50
        lvwReg.Visible = False
    End Sub

    '============================================================================================
    'SEARCH MENU
    '============================================================================================
    Private Sub mnuSearchNew_Click(ByVal sender As Object, _
                                   ByVal e As System.EventArgs) Handles mnuSearchNew.Click
        If PopupDemoMessage(False) = True Then Exit Sub
        ' A single frmFind is kept in modMain. It is created the first time it is needed and is
        ' shown again on later clicks.
        If modMain.frmFind Is Nothing Then
            modMain.frmFind = New frmFind
        End If
        modMain.frmFind.Show()
    End Sub
    Private Sub mnuSearchNext_Click(ByVal sender As Object, _
                                    ByVal e As System.EventArgs) Handles mnuSearchNext.Click

        Cursor.Current = Cursors.WaitCursor
        ' isFind is True only while FindNext runs and is set back to False straight after it
        ' returns.
        RegFind.isFind = True
        FindNext()
        RegFind.isFind = False
        Cursor.Current = Cursors.Default
    End Sub

End Class
