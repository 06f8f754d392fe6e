' Renames, copies and pastes registry keys shown in the tvwReg tree, and handles the favourites,
' refresh and license menu commands. A copy writes the selected key, its values and its subkeys
' into the tvwTmp tree. Each value becomes a node with the text "name%%%data%%%KIND", and each
' subkey becomes a node of its own. A paste walks that tree to rebuild the keys and values under
' the selected key. CutTreeTag keeps the copied key's tag between the two steps, and when
' isCutTree is set the source is deleted after the paste. A rename copies the key to its new name
' with CopyRegistry and then deletes the old key.
Option Strict Off
Option Explicit On

Imports OpenNETCF

Partial Public Class frmRegistry
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Tag of the node last copied, in the "\HIVE\SubKey" form; the paste checks it against the
    ''' destination path, and DeletePreviousCopiedTree splits it to find the cut source to remove.
    ''' </summary>
    Private CutTreeTag As String
    Private IsCopyTree As Boolean
    ''' <summary>
    ''' Scratch tree that serves as the clipboard: its single root node stands for the copied key
    ''' and its descendants hold the serialized values and subkeys.
    ''' </summary>
    Friend WithEvents tvwTmp As System.Windows.Forms.TreeView
    ''' <summary>
    ''' InitializeCopyTree enables it and InitializePasteTree disables it again, so each copy allows
    ''' one paste.
    ''' </summary>
    Friend WithEvents mnuConPaste As System.Windows.Forms.MenuItem

    ''' <summary>
    ''' Renames the selected key by copying it to a sibling path that carries the new name and then
    ''' deleting the old path; the old key is deleted only when CopyRegistry returns True.
    ''' </summary>
    Private Sub RenameKey()
        Dim RetVal As Boolean
        Dim x() As String
        Dim RootKey As String
        Dim TempKey As String
        Dim SubKey As String
        Dim i As Integer
        Dim TempRegKey As OpenNETCF.Win32.RegistryKey

        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If

        With tvwReg.SelectedNode
            RegModify.Name = "Key Name"
            RegModify.Value = .Text
            ' The root node and its direct children are refused, so only keys at least two levels
            ' down in the tree can be renamed.
            If tvwReg.SelectedNode.Parent Is Nothing Then
                MsgBox("Cannot rename top level key", MsgBoxStyle.Critical)
                Exit Sub
            Else
                If tvwReg.SelectedNode.Parent.Parent Is Nothing Then
                    MsgBox("Cannot rename top level key", MsgBoxStyle.Critical)
                    Exit Sub
                End If
            End If

            ' ShowDialog blocks until the edit form closes, after which RegModify.Value holds the
            ' name that was entered.
            modMain.frmEdit.Top = Me.Height / 2 - modMain.frmEdit.Height
            modMain.frmEdit.ShowDialog()

            ' A cancelled or unchanged name ends the rename; the comparison ignores case, so
            ' changing only the case, such as Foo to FOO, counts as unchanged.
            If RegModify.Value Is Nothing Or StrComp(.Text, RegModify.Value, CompareMethod.Text) = 0 Then 'same key name
                Exit Sub
            End If

            ' RegFind is taken to describe the selected node: HKey is the hive abbreviation and
            ' SubKey is the path below the hive.
            RootKey = RegFind.HKey
            SubKey = RegFind.SubKey

            ' The new path keeps every segment but the last: SubKey "Software\Foo\Bar" renamed to
            ' "Baz" gives TempKey "Software\Foo" and Base "Software\Foo\Baz", while a
            ' single-segment SubKey "Foo" gives Base "Baz".
            x = Split(SubKey, "\")
            If x.GetUpperBound(0) = 0 Then
                RegModify.Base = RegModify.Value
            Else
                For i = 0 To x.GetUpperBound(0)
                    If i <> x.GetUpperBound(0) Then
                        If TempKey = "" Then
                            TempKey = x(i)
                        Else
                            TempKey = TempKey & "\" & x(i)
                        End If
                    End If
                Next
                RegModify.Base = TempKey & "\" & RegModify.Value
            End If

            Dim oReg As New OpenNETCF.Win32.Registry

            ' A key that already exists at the new path blocks the rename; only HKCR, HKCU and
            ' HKLM are probed, so for any other hive RetVal stays False and the copy goes ahead.
            Select Case RootKey
                Case "HKCR"
                    TempRegKey = oReg.ClassesRoot.OpenSubKey(RegModify.Base)
                    If Not (TempRegKey Is Nothing) Then
                        RetVal = True
                    End If
                Case "HKCU"
                    TempRegKey = oReg.CurrentUser.OpenSubKey(RegModify.Base)
                    If Not (TempRegKey Is Nothing) Then
                        RetVal = True
                    End If
                Case "HKLM"
                    TempRegKey = oReg.LocalMachine.OpenSubKey(RegModify.Base)
                    If Not (TempRegKey Is Nothing) Then
                        RetVal = True
                    End If
            End Select

            ' The probe handle is closed whether or not the key was found, before either the
            ' message or the copy.
            If Not (TempRegKey Is Nothing) Then
                TempRegKey.Close()
                TempRegKey.Dispose()
                TempRegKey = Nothing
            End If

            If RetVal = True Then
                MsgBox("Same key name found in selected registry key." & vbNewLine & _
                       "Rename failed.", MsgBoxStyle.Exclamation)
                Exit Sub
            Else
                ' CopyRegistry receives the hive, the old path and the new path; only a True
                ' result leads on to deleting the old key.
                RetVal = CopyRegistry(RootKey, SubKey, RegModify.Base)

                If RetVal = True Then
                    'check to see if oldkey has values or subkey
                    'if yes then use DeleteSubKeyTree else use DeleteSubKey
                    ' The old key's handle is closed before deleting, so no handle to it is held
                    ' during the delete. DeleteSubKey is used when the key has neither subkeys nor
                    ' values (both upper bounds are -1), and DeleteSubKeyTree otherwise.
                    Dim FoundTree(), FoundValue() As String
                    If RootKey = "HKCR" Then
                        TempRegKey = oReg.ClassesRoot.OpenSubKey(SubKey)
                        If Not (TempRegKey Is Nothing) Then
                            FoundTree = TempRegKey.GetSubKeyNames
                            FoundValue = TempRegKey.GetValueNames
                            TempRegKey.Close()
                            TempRegKey.Dispose()
                            TempRegKey = Nothing
                            Application.DoEvents()
                            'delete current old key
                            If (FoundTree.GetUpperBound(0) = -1 And FoundValue.GetUpperBound(0) = -1) Then
                                oReg.ClassesRoot.DeleteSubKey(SubKey)
                            Else
                                oReg.ClassesRoot.DeleteSubKeyTree(SubKey)
                            End If
                        End If
                    ElseIf RootKey = "HKCU" Then
                        TempRegKey = oReg.CurrentUser.OpenSubKey(SubKey)
                        If Not (TempRegKey Is Nothing) Then
                            FoundTree = TempRegKey.GetSubKeyNames
                            FoundValue = TempRegKey.GetValueNames
                            TempRegKey.Close()
                            TempRegKey.Dispose()
                            TempRegKey = Nothing
                            Application.DoEvents()
                            'delete current old key
                            If (FoundTree.GetUpperBound(0) = -1 And FoundValue.GetUpperBound(0) = -1) Then
                                oReg.CurrentUser.DeleteSubKey(SubKey)
                            Else
                                oReg.CurrentUser.DeleteSubKeyTree(SubKey)
                            End If
                        End If
                    ElseIf RootKey = "HKLM" Then
                        TempRegKey = oReg.LocalMachine.OpenSubKey(SubKey)
                        If Not (TempRegKey Is Nothing) Then
                            FoundTree = TempRegKey.GetSubKeyNames
                            FoundValue = TempRegKey.GetValueNames
                            TempRegKey.Close()
                            TempRegKey.Dispose()
                            TempRegKey = Nothing
                            Application.DoEvents()
                            'delete current old key
                            If (FoundTree.GetUpperBound(0) = -1 And FoundValue.GetUpperBound(0) = -1) Then
                                oReg.LocalMachine.DeleteSubKey(SubKey)
                            Else
                                oReg.LocalMachine.DeleteSubKeyTree(SubKey)
                            End If
                        End If
                    End If
                End If

                ' Tags hold the full path as "\HIVE\SubKey", e.g. "\HKLM\Software\Foo\Baz". The
                ' node keeps its place in the tree and its text and tag change. Its subkeys are read
                ' again under the new tag, as a first selection reads them.
                tvwReg.SelectedNode.Tag = "\" & RegFind.HKey & "\" & RegModify.Base
                .Nodes.Clear()
                AddDummyNode(tvwReg.SelectedNode)

                .Text = RegModify.Value
                ' The status line, RegFind and the saved last path follow the new tag.
                tvwReg_AfterSelect(tvwReg, New TreeViewEventArgs(tvwReg.SelectedNode))

                If Not (TempRegKey Is Nothing) Then
                    TempRegKey.Close()
                    TempRegKey.Dispose()
                    TempRegKey = Nothing
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' The item menu's rename calls RenameDataName; as in the other guarded handlers, a True result
    ''' from PopupDemoMessage(False) stops the action.
    ''' </summary>
    Private Sub mnuItmRename_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuItmRename.Click
        If PopupDemoMessage(False) Then
            Exit Sub
        End If
        RenameDataName()
    End Sub

    Private Sub mnuFavShow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFavShow.Click
        ManageFavourites()
    End Sub

    ''' <summary>
    ''' Creates the shared favourites form on first use and reloads its list on every call. It then
    ''' passes the selected node's tag as Key and shows the form without blocking.
    ''' </summary>
    Private Sub ManageFavourites()
        Dim CurrentTag As String
        If PopupDemoMessage(False) Then
            Exit Sub
        End If
        If modMain.frmFav Is Nothing Then
            modMain.frmFav = New frmFav
        End If
        modMain.frmFav.LoadFav()
        If Not (tvwReg Is Nothing) Then
            If Not (tvwReg.SelectedNode Is Nothing) Then
                CurrentTag = tvwReg.SelectedNode.Tag
                modMain.frmFav.Key = CurrentTag
            End If
        End If
        modMain.frmFav.Show()
    End Sub

    Private Sub mnuFavAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFavAdd.Click
        AddFavourite()
    End Sub

    ''' <summary>
    ''' Saves the selected node's text and tag through SaveKey with an empty first argument; nothing
    ''' is saved when no node is selected or when PopupDemoMessage returns True.
    ''' </summary>
    Private Sub AddFavourite()
        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If
        If PopupDemoMessage(False) Then
            Exit Sub
        End If
        If modMain.frmFav Is Nothing Then
            modMain.frmFav = New frmFav
        End If
        modMain.frmFav.SaveKey("", tvwReg.SelectedNode.Text, tvwReg.SelectedNode.Tag)
    End Sub

#Region "Copy Tree"

    Private Sub mnuConCopyTree_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuConCopyTree.Click
        If PopupDemoMessage(False) Then
            Exit Sub
        End If
        InitializeCopyTree()
    End Sub

    ''' <summary>
    ''' Serializes the selected key into tvwTmp, replacing any earlier copy. Starting a copy clears
    ''' isCutTree, so a later paste does not delete the source of an earlier cut.
    ''' </summary>
    Private Sub InitializeCopyTree()

        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If

        ' The root node has no parent and cannot be copied.
        If tvwReg.SelectedNode.Parent Is Nothing Then
            Exit Sub
        End If

        IsCopyTree = True
        isCutTree = False
        CutTreeTag = tvwReg.SelectedNode.Tag
        Cursor.Current = Cursors.WaitCursor
        tvwTmp.Nodes.Clear()
        Dim NodeX As TreeNode
        ' The scratch root takes the selected node's text and tag; on paste that text becomes the
        ' name of the top key to create.
        NodeX = tvwTmp.Nodes.Add(tvwReg.SelectedNode.Text)
        NodeX.Tag = tvwReg.SelectedNode.Tag

        tvwTmp.BeginUpdate()
        ' RegFind supplies the hive and path of the selected key, and BeginUpdate/EndUpdate keep
        ' tvwTmp from redrawing as each node is added.
        CopyTree(NodeX, RegFind.HKey, RegFind.SubKey)
        tvwTmp.EndUpdate()
        mnuConPaste.Enabled = True
        Cursor.Current = Cursors.Default
    End Sub

    ''' <summary>
    ''' Recursively adds the values and subkeys of HKey\SubKey as children of NodeX: one
    ''' "name%%%data%%%KIND" node per value and one tagged node per subkey, which holds that
    ''' subkey's own content. A key that fails to open adds nothing.
    ''' </summary>
    Private Sub CopyTree(ByVal NodeX As TreeNode, ByVal HKey As String, ByVal SubKey As String)
        Dim BinData() As Byte
        Dim DWordData As Integer
        Dim MultiString() As String
        Dim StringData As String
        Dim x As Integer
        Dim TempNode As TreeNode
        Dim mRegKey As OpenNETCF.Win32.RegistryKey

        Dim oReg As New OpenNETCF.Win32.Registry

        'open registry key
        Select Case HKey
            Case "HKCR"
                ' Mid(SubKey, 2) drops the first character, so a SubKey of "\HKCR" stands for the
                ' hive itself; the hive root is then opened and SubKey is cleared. The same rule
                ' holds in each of the four branches.
                If StrComp("HKCR", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                    mRegKey = oReg.ClassesRoot.OpenSubKey("")
                    SubKey = ""
                Else
                    mRegKey = oReg.ClassesRoot.OpenSubKey(SubKey)
                End If
            Case "HKCU"
                If StrComp("HKCU", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                    mRegKey = oReg.CurrentUser.OpenSubKey("")
                    SubKey = ""
                Else
                    mRegKey = oReg.CurrentUser.OpenSubKey(SubKey)
                End If
            Case "HKLM"
                If StrComp("HKLM", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                    mRegKey = oReg.LocalMachine.OpenSubKey("")
                    SubKey = ""
                Else
                    mRegKey = oReg.LocalMachine.OpenSubKey(SubKey)
                End If
            Case "HKU"
                If StrComp("HKU", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                    mRegKey = oReg.Users.OpenSubKey("")
                    SubKey = ""
                Else
                    mRegKey = oReg.Users.OpenSubKey(SubKey)
                End If
        End Select

        If mRegKey Is Nothing Then
            Exit Sub
        End If

        'read registry key
        Dim KindName As String
        Dim FoundName() As String
        Dim FoundTree() As String
        Dim cName As String

        ' Value kinds are matched by their upper-case name, and values of any kind outside the six
        ' listed are not copied.
        FoundName = mRegKey.GetValueNames()
        For i As Integer = 0 To FoundName.GetUpperBound(0)
            KindName = mRegKey.GetValueKind(FoundName(i)).ToString.ToUpper
            If KindName = "BINARY" Then
                BinData = mRegKey.GetValue(FoundName.GetValue(i))
                StringData = ByteArrayToString(BinData)
                cName = (FoundName.GetValue(i) & "%%%" & StringData & "%%%BINARY")
                NodeX.Nodes.Add(cName)
            ElseIf KindName = "DWORD" Then
                DWordData = mRegKey.GetValue(FoundName.GetValue(i))
                ' A DWORD is kept as eight hex digits, such as 255 as "000000FF"; PasteTree
                ' converts it back with HexToDec.
                cName = (FoundName.GetValue(i) & "%%%" & DWordData.ToString("X8") & "%%%DWORD")
                NodeX.Nodes.Add(cName)
            ElseIf KindName = "EXPANDSTRING" Then
                StringData = mRegKey.GetValue(FoundName.GetValue(i))
                cName = (FoundName.GetValue(i) & "%%%" & StringData & "%%%EXPANDSTRING")
                NodeX.Nodes.Add(cName)
            ElseIf KindName = "MULTISTRING" Then
                ' The parts of a multi-string are joined with a newline after each one and passed
                ' through the byte-array helpers; PasteTree reads this form back with
                ' SimpleStringToByteArray and SimpleByteArrayToMS.
                MultiString = CType(mRegKey.GetValue(FoundName.GetValue(i)), String())
                StringData = ""
                For x = 0 To MultiString.GetUpperBound(0)
                    StringData = StringData & MultiString(x) & vbNewLine
                Next
                BinData = StringToByteArray(StringData)
                StringData = ByteArrayToString(BinData)
                cName = (FoundName.GetValue(i) & "%%%" & StringData & "%%%MULTISTRING")
                NodeX.Nodes.Add(cName)
            ElseIf KindName = "STRING" Then
                StringData = mRegKey.GetValue(FoundName.GetValue(i))
                cName = (FoundName.GetValue(i) & "%%%" & StringData & "%%%STRING")
                NodeX.Nodes.Add(cName)
            ElseIf KindName = "UNKNOWN" Then
                StringData = mRegKey.GetValue(FoundName.GetValue(i))
                cName = (FoundName.GetValue(i) & "%%%" & StringData & "%%%UNKNOWN")
                NodeX.Nodes.Add(cName)
            End If
        Next

        'check subtrees
        FoundTree = mRegKey.GetSubKeyNames()
        If Not (mRegKey Is Nothing) Then
            mRegKey.Close()
            mRegKey.Dispose()
            mRegKey = Nothing
        End If

        For x = 0 To FoundTree.GetUpperBound(0)    ' looping through subtrees
            ' Subkeys of a hive root are recursed into NodeX itself and get no node of their own.
            ' Below a hive, each subkey gets a node: HKey "HKLM", SubKey "Software" and subkey
            ' "Foo" give the tag "\HKLM\Software\Foo" and a recursion with SubKey "Software\Foo".
            If StrComp(SubKey, "", CompareMethod.Binary) = 0 Then
                CopyTree(NodeX, HKey, FoundTree(x))
            Else
                TempNode = NodeX.Nodes.Add(FoundTree.GetValue(x))
                TempNode.Tag = "\" & HKey & "\" & SubKey & "\" & FoundTree.GetValue(x)
                CopyTree(TempNode, HKey, SubKey & "\" & FoundTree.GetValue(x))
            End If
        Next

    End Sub

#End Region

    Private Sub mnuConPaste_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuConPaste.Click
        If PopupDemoMessage(False) Then
            Exit Sub
        End If
        InitializePasteTree()
    End Sub

    ''' <summary>
    ''' Writes the tvwTmp branch as a new subkey of the selected key, asking first before it
    ''' replaces one with the same name. It then saves settings, removes a cut source and refreshes
    ''' the tree.
    ''' </summary>
    Private Function InitializePasteTree() As Boolean
        Dim mNode As TreeNode
        'get currently selected branch of registry treeview

        'paste new tree copied from the treeview into the selected registry branch
        If tvwReg.SelectedNode.Parent Is Nothing Then
            MsgBox("Cannot add key to top level key", MsgBoxStyle.Critical)
            Exit Function
        ElseIf tvwTmp.Nodes.Count = 0 Then
            MsgBox("There is no data in clipboard to paste.", MsgBoxStyle.Critical)
            Exit Function
        End If

        Dim oReg As New OpenNETCF.Win32.Registry

        Dim mRegKey As OpenNETCF.Win32.RegistryKey
        Dim NewRegKey As OpenNETCF.Win32.RegistryKey
        Dim CurrentTmpNode As TreeNode
        Dim HKeyX As String
        Dim SubKeyX As String

        SubKeyX = RegFind.SubKey
        HKeyX = RegFind.HKey

        If tvwReg.SelectedNode Is tvwReg.Nodes.Item(0) Then
            MsgBox("Invalid action. Cannot paste in root directory.", MsgBoxStyle.Exclamation)
            Exit Function
        End If

        ' The target key is opened writable; as in CopyTree, a SubKeyX equal to a backslash plus
        ' the hive name opens the hive root.
        Select Case RegFind.HKey
            Case "HKCR"
                If StrComp("HKCR", Mid(SubKeyX, 2), CompareMethod.Text) = 0 Then
                    mRegKey = oReg.ClassesRoot.OpenSubKey("", True)
                    SubKeyX = ""
                Else
                    mRegKey = oReg.ClassesRoot.OpenSubKey(SubKeyX, True)
                End If
            Case "HKCU"
                If StrComp("HKCU", Mid(SubKeyX, 2), CompareMethod.Text) = 0 Then
                    mRegKey = oReg.CurrentUser.OpenSubKey("", True)
                    SubKeyX = ""
                Else
                    mRegKey = oReg.CurrentUser.OpenSubKey(SubKeyX, True)
                End If
            Case "HKLM"
                If StrComp("HKLM", Mid(SubKeyX, 2), CompareMethod.Text) = 0 Then
                    mRegKey = oReg.LocalMachine.OpenSubKey("", True)
                    SubKeyX = ""
                Else
                    mRegKey = oReg.LocalMachine.OpenSubKey(SubKeyX, True)
                End If
            Case "HKU"
                If StrComp("HKU", Mid(SubKeyX, 2), CompareMethod.Text) = 0 Then
                    mRegKey = oReg.Users.OpenSubKey("", True)
                Else
                    mRegKey = oReg.Users.OpenSubKey(SubKeyX, True)
                End If
        End Select

        ' The scratch tree's only root is the copied key, and its text is the name of the subkey
        ' to create under the target.
        tvwTmp.SelectedNode = tvwTmp.Nodes.Item(0)
        CurrentTmpNode = tvwTmp.SelectedNode
        If Not (tvwTmp Is Nothing) AndAlso Not (CurrentTmpNode Is Nothing) Then
            NewRegKey = mRegKey.OpenSubKey(CurrentTmpNode.Text, True)
            If Not (NewRegKey Is Nothing) Then
                NewRegKey.Close()
                NewRegKey.Dispose()
                ' On Yes the existing key is removed by DeleteSubKey and then DeleteSubKeyTree,
                ' each in its own empty Try so an error from either is ignored, and the key is
                ' then created again; on No the paste ends before anything is written.
                If MsgBox("Key already exists. Overwrite?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation) = MsgBoxResult.Yes Then
                    Try
                        mRegKey.DeleteSubKey(CurrentTmpNode.Text)
                    Catch ex As System.Exception
                    End Try
                    Try
                        mRegKey.DeleteSubKeyTree(CurrentTmpNode.Text)
                    Catch ex As System.Exception
                    End Try
                    NewRegKey = mRegKey.CreateSubKey(CurrentTmpNode.Text)
                    ' A tree node for the new key is added under the selected node with the full
                    ' "\HIVE\SubKey\Name" tag, and PasteTree adds the subkey nodes under it.
                    mNode = tvwReg.SelectedNode.Nodes.Add(CurrentTmpNode.Text)
                    mNode.Tag = "\" & RegFind.HKey & "\" & RegFind.SubKey & "\" & CurrentTmpNode.Text
                Else
                    Exit Function
                End If
            Else
                NewRegKey = mRegKey.CreateSubKey(CurrentTmpNode.Text)
                mNode = tvwReg.SelectedNode.Nodes.Add(CurrentTmpNode.Text)
                mNode.Tag = "\" & RegFind.HKey & "\" & RegFind.SubKey & "\" & CurrentTmpNode.Text
            End If
        End If
        ' The created handle is closed here because PasteTree reopens the key by name from
        ' mRegKey.
        If Not (NewRegKey Is Nothing) Then
            NewRegKey.Close()
            NewRegKey.Dispose()
        End If
        tvwReg.BeginUpdate()
        ' PasteTree receives mRegKey as the parent of the new key and closes the handle it
        ' receives before returning.
        PasteTree(mRegKey, CurrentTmpNode, mNode, RegFind.HKey, RegFind.SubKey)
        tvwReg.EndUpdate()
        ' RegFind.FoundTag is set to the destination key before SaveSettings runs.
        RegFind.FoundTag = tvwReg.SelectedNode.Tag
        If Not (mRegKey Is Nothing) Then
            mRegKey.Close()
            mRegKey.Dispose()
            mRegKey = Nothing
        End If

        Application.DoEvents()
        SaveSettings()
        Application.DoEvents()

        ' The cut source is deleted only after the paste has been written and settings saved, so a
        ' paste that is declined keeps the original. A paste onto the source itself or below it
        ' lies inside the source, so the source then stays.
        If isCutTree Then
            ' With CutTreeTag "\HKLM\Software\A", pasting A into "\HKLM\Software\A" tests
            ' "\HKLM\Software\A\A\", which begins with "\HKLM\Software\A\" and keeps the source,
            ' while pasting into "\HKLM\System" tests "\HKLM\System\A\" and deletes it; the
            ' trailing backslashes stop "\HKLM\Software\AB" from matching.
            If InStr(1, tvwReg.SelectedNode.Tag & "\" & CurrentTmpNode.Text & "\", CutTreeTag & "\", CompareMethod.Text) <> 1 Then DeletePreviousCopiedTree()
            isCutTree = False
        End If

        ' Paste stays disabled until the next copy.
        mnuConPaste.Enabled = False

        ' RefreshTree runs last, after every registry write and the cut deletion.
        RefreshTree()
        Application.DoEvents()
    End Function


    ''' <summary>
    ''' Deletes the key that CutTreeTag names, using TrimHKey for its hive and GetSubKey for its
    ''' path. Only HKCR, HKCU and HKLM are handled, and a key that no longer exists is left alone.
    ''' Any exception is logged with ErrLog and shown to the user.
    ''' </summary>
    Private Sub DeletePreviousCopiedTree()
        Dim HKey As String
        Dim oReg As OpenNETCF.Win32.Registry

        ' An empty tree means nothing has been loaded, and the delete is skipped.
        If tvwReg.Nodes.Count = 0 Then
            Exit Sub
        End If
        oReg = New OpenNETCF.Win32.Registry
        HKey = TrimHKey(CutTreeTag)
        Dim SubKeyX As String = GetSubKey(CutTreeTag)

        Dim mRegKey As OpenNETCF.Win32.RegistryKey

        Dim FoundTree(), FoundValue() As String

        Try
            Select Case HKey
                Case "HKCR"
                    mRegKey = oReg.ClassesRoot.OpenSubKey(SubKeyX)
                    If Not (mRegKey Is Nothing) Then
                        FoundTree = mRegKey.GetSubKeyNames
                        FoundValue = mRegKey.GetValueNames
                        mRegKey.Close()
                        mRegKey.Dispose()
                        mRegKey = Nothing
                        Application.DoEvents()
                        ' An empty key is removed with DeleteSubKey and any other with
                        ' DeleteSubKeyTree, after its handle has been closed.
                        If (FoundTree.GetUpperBound(0) = -1 And FoundValue.GetUpperBound(0) = -1) Then
                            oReg.ClassesRoot.DeleteSubKey(SubKeyX)
                        Else
                            oReg.ClassesRoot.DeleteSubKeyTree(SubKeyX)
                        End If
                    End If
                Case "HKCU"
                    mRegKey = oReg.CurrentUser.OpenSubKey(SubKeyX)
                    If Not (mRegKey Is Nothing) Then
                        FoundTree = mRegKey.GetSubKeyNames
                        FoundValue = mRegKey.GetValueNames
                        mRegKey.Close()
                        mRegKey.Dispose()
                        mRegKey = Nothing
                        Application.DoEvents()
                        If (FoundTree.GetUpperBound(0) = -1 And FoundValue.GetUpperBound(0) = -1) Then
                            oReg.CurrentUser.DeleteSubKey(SubKeyX)
                        Else
                            oReg.CurrentUser.DeleteSubKeyTree(SubKeyX)
                        End If
                    End If
                Case "HKLM"
                    mRegKey = oReg.LocalMachine.OpenSubKey(SubKeyX)
                    If Not (mRegKey Is Nothing) Then
                        FoundTree = mRegKey.GetSubKeyNames
                        FoundValue = mRegKey.GetValueNames
                        mRegKey.Close()
                        mRegKey.Dispose()
                        mRegKey = Nothing
                        Application.DoEvents()
                        If (FoundTree.GetUpperBound(0) = -1 And FoundValue.GetUpperBound(0) = -1) Then
                            oReg.LocalMachine.DeleteSubKey(SubKeyX)
                        Else
                            oReg.LocalMachine.DeleteSubKeyTree(SubKeyX)
                        End If
                    End If
            End Select

            If Not (mRegKey Is Nothing) Then
                mRegKey.Close()
                mRegKey.Dispose()
                mRegKey = Nothing
            End If
        Catch ex As System.Exception
            ErrLog("DeletePreviousCopiedTree", ex.Message)
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the children of NodeX into the key named NodeX.Text below oRegKey: value entries
    ''' become values of that key, and subkey entries become subkeys that a recursive call fills.
    ''' That key must already exist, since InitializePasteTree creates the top one and each level
    ''' creates the next before it recurses. The tree node of every new subkey goes directly under
    ''' SelNode, at any depth.
    ''' </summary>
    Private Sub PasteTree(ByVal oRegKey As OpenNETCF.Win32.RegistryKey, ByVal NodeX As TreeNode, ByVal SelNode As TreeNode, ByVal HKey As String, ByVal SubKey As String)

        Dim BinData() As Byte
        Dim FoundValues() As String
        Dim RegData() As String
        Dim i As Integer
        Dim n As TreeNode
        Dim newRegKey As OpenNETCF.Win32.RegistryKey

        If oRegKey Is Nothing Then
            Exit Sub
        End If

        FoundValues = oRegKey.GetValueNames
        For i = 0 To NodeX.Nodes.Count - 1   ' NodeX.Count - 1 subtree and values
            If NodeX.Nodes.Count > 0 Then
                ' Text that contains "%%%" marks a value entry, and it is written only when it
                ' splits into exactly three parts: name, data and kind.
                If InStr(NodeX.Nodes(i).Text, "%%%", CompareMethod.Text) > 0 Then
                    RegData = Split(NodeX.Nodes(i).Text, "%%%")
                    If RegData.GetUpperBound(0) = 2 Then
                        ' The NodeX.Text key is reopened writable for each value and closed again
                        ' once the value is set.
                        newRegKey = oRegKey.OpenSubKey(NodeX.Text, True)
                        Select Case RegData(2)
                            Case "BINARY"
                                BinData = SimpleStringToByteArray(RegData(1))
                                newRegKey.SetValue(RegData(0), BinData, OpenNETCF.Win32.RegistryValueKind.Binary)
                            Case "DWORD"
                                ' HexToDec turns the eight-digit form back into a number, for
                                ' example "000000FF" into 255.
                                newRegKey.SetValue(RegData(0), HexToDec(RegData(1)), OpenNETCF.Win32.RegistryValueKind.DWord)
                            Case "STRING"
                                ' STRING and UNKNOWN entries are written with no kind, so SetValue
                                ' chooses the kind from the data.
                                newRegKey.SetValue(RegData(0), RegData(1))
                            Case "MULTISTRING"
                                BinData = SimpleStringToByteArray(RegData(1))
                                Dim MultiString() As String
                                MultiString = SimpleByteArrayToMS(BinData)
                                newRegKey.SetValue(RegData(0), MultiString, OpenNETCF.Win32.RegistryValueKind.MultiString)
                            Case "EXPANDSTRING"
                                newRegKey.SetValue(RegData(0), RegData(1), OpenNETCF.Win32.RegistryValueKind.ExpandString)
                            Case "UNKNOWN"
                                newRegKey.SetValue(RegData(0), RegData(1))
                        End Select
                        If Not (newRegKey Is Nothing) Then
                            newRegKey.Close()
                            newRegKey.Dispose()
                        End If
                    End If
                Else
                    ' Text without "%%%" marks a subkey: its tree node goes under SelNode and the
                    ' key NodeX.Text\Name is created below oRegKey, so NodeX "Foo" with child
                    ' "Bar" creates "Foo\Bar".
                    n = SelNode.Nodes.Add(NodeX.Nodes(i).Text)
                    newRegKey = oRegKey.CreateSubKey(NodeX.Text & "\" & n.Text)
                    newRegKey.Close()
                    ' Reopens the key named NodeX.Text writable so the recursive call finds the new
                    ' subkey by name under it and writes into it, as this call did for NodeX.
                    newRegKey = oRegKey.OpenSubKey(NodeX.Text, True)
                    PasteTree(newRegKey, NodeX.Nodes(i), SelNode, HKey, SubKey & "\" & NodeX.Text & "\" & n.Text)
                    If Not (newRegKey Is Nothing) Then
                        newRegKey.Close()
                        newRegKey.Dispose()
                    End If

                End If
            End If
        Next

        If Not (newRegKey Is Nothing) Then
            newRegKey.Close()
            newRegKey.Dispose()
        End If
        ' The handle passed in is closed before return, so callers do not go on using it
        ' afterwards.
        If Not (oRegKey Is Nothing) Then
            oRegKey.Close()
            oRegKey.Dispose()
            oRegKey = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The context menu's favourite command follows the same path as the Favourites menu's add
    ''' command.
    ''' </summary>
    Private Sub mnuConFav_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuConFav.Click
        AddFavourite()
    End Sub

    ''' <summary>
    ''' The Tools menu's refresh calls RefreshTree, while the item menu's refresh calls RefreshNode.
    ''' </summary>
    Private Sub mnuToolRefresh_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuToolRefresh.Click
        RefreshTree()
    End Sub

    Private Sub lvwReg_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
    End Sub

    Private Sub mnuItmRefresh_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuItmRefresh.Click
        RefreshNode()
    End Sub

    ''' <summary>
    ''' Creates the shared license form on first use, loads its information on every call and shows
    ''' it without blocking.
    ''' </summary>
    Private Sub mnuReg_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuReg.Click
        If modMain.frmLicense Is Nothing Then
            modMain.frmLicense = New frmLicense
        End If
        modMain.frmLicense.LoadLicenseInfo()
        modMain.frmLicense.Show()
    End Sub

End Class
