' Drives the registry browser's tree and value list. Each tree node's Tag holds a key path, which
' is split into a hive name (HKCR, HKCU, HKLM or HKU) and a subkey, then opened against the
' matching OpenNETCF Registry root. The tree loads lazily: BeforeExpand swaps a node's dummy child
' for its real subkeys through AddNodes, selects the node, records its path in RegFind and fills
' the list view through LoadKeyDetails. RemoveKey and AddNewKey act on the hive and subkey held in
' RegFind rather than on the selected node's Tag, so they target the key that BeforeExpand last
' recorded. Value editing and creation share one frmRegEdit instance kept in modMain, whose
' properties are set before LoadData and Show are called.
Option Strict Off
Option Explicit On
Imports OpenNETCF.Win32

Partial Public Class frmRegistry
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' RefreshTree sets this to False before reloading and back to True once the tree and the
    ''' previous key or the import have been restored.
    ''' </summary>
    Private LastPathLoaded As Boolean
    ''' <summary>
    ''' RefreshTree sets this to True at the start of every reload; nothing in this file clears it.
    ''' </summary>
    Private FirstTime As Boolean
    ''' <summary>
    ''' AddNewKey resets this to False each time a key is added.
    ''' </summary>
    Private isCutTree As Boolean

    ''' <summary>
    ''' Shows the selected key's values as name, data and type columns. EditDetails reads
    ''' SubItems(1) and SubItems(2) by position, so the column order built in LoadKeyDetails must
    ''' stay as it is.
    ''' </summary>
    Friend WithEvents lvwReg As System.Windows.Forms.ListView
    Friend WithEvents popupMnu As System.Windows.Forms.ContextMenu
    Public WithEvents tvwReg As System.Windows.Forms.TreeView
    Friend WithEvents lblWait As System.Windows.Forms.Label
    Friend WithEvents StatBar As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Fills Node with one child per subkey of the key its Tag names. Each child's Tag extends the
    ''' parent's path, and each child gets a dummy node so it can be expanded later. Called from
    ''' BeforeExpand after the dummy child has been cleared.
    ''' </summary>
    Private Sub AddNodes(ByVal Node As TreeNode)


        Dim SubNode As TreeNode
        Dim counter As Integer
        Dim key As RegistryKey
        Dim subKeys() As String
        Dim hive As String

        Dim TagInfo As String

        TagInfo = CStr(Node.Tag)

        ' TagInfo will be in the format HiveName\KeyName\SubKeyName
        ' First determine the hive of this node
        hive = TrimHKey(TagInfo)
        Dim subKey As String = GetSubKey(TagInfo)

        Cursor.Current = Cursors.WaitCursor

        ' BeginUpdate holds back repainting while many children are added; the matching EndUpdate
        ' comes after the Select.
        tvwReg.BeginUpdate()

        ' A hive name outside these four cases leaves key as Nothing, and no children are added.
        Select Case hive
            Case "HKCR"
                key = Registry.ClassesRoot.OpenSubKey(subKey)
                ' A node whose grandparent is Nothing sits directly below the top node and is a
                ' hive itself, so its children are the hive's own subkeys. A deeper key that
                ' cannot be opened gets no children.
                If Node.Parent.Parent Is Nothing Then
                    'Loop through all the registry keys and store in node.
                    subKeys = Registry.ClassesRoot.GetSubKeyNames
                    For counter = 0 To subKeys.GetUpperBound(0)
                        SubNode = Node.Nodes.Add(subKeys(counter))
                        ' The child's path is the parent's path plus the subkey name, so a node
                        ' tagged "HKCU\Software" gets a child "Foo" tagged "HKCU\Software\Foo".
                        SubNode.Tag = CStr(Node.Tag) & "\" & subKeys(counter)
                        SubNode.ImageIndex = 2
                        ' The placeholder makes the child show as expandable before its own
                        ' subkeys are read; BeforeExpand replaces it on first expansion.
                        AddDummyNode(SubNode)
                    Next
                ElseIf key IsNot Nothing Then
                    'Loop through all the registry keys and store in node.
                    subKeys = key.GetSubKeyNames
                    For counter = 0 To subKeys.GetUpperBound(0)
                        SubNode = Node.Nodes.Add(subKeys(counter))
                        SubNode.Tag = CStr(Node.Tag) & "\" & subKeys(counter)
                        SubNode.ImageIndex = 2
                        AddDummyNode(SubNode)
                    Next
                End If

            Case "HKCU"
                key = Registry.CurrentUser.OpenSubKey(subKey)
                If Node.Parent.Parent Is Nothing Then
                    'Loop through all the registry keys and store in node.
                    subKeys = Registry.CurrentUser.GetSubKeyNames
                    For counter = 0 To subKeys.GetUpperBound(0)
                        SubNode = Node.Nodes.Add(subKeys(counter))
                        SubNode.Tag = CStr(Node.Tag) & "\" & subKeys(counter)
                        SubNode.ImageIndex = 2
                        AddDummyNode(SubNode)
                    Next
                ElseIf key IsNot Nothing Then
                    'Loop through all the registry keys and store in node.
                    subKeys = key.GetSubKeyNames
                    For counter = 0 To subKeys.GetUpperBound(0)
                        SubNode = Node.Nodes.Add(subKeys(counter))
                        SubNode.Tag = CStr(Node.Tag) & "\" & subKeys(counter)
                        SubNode.ImageIndex = 2
                        AddDummyNode(SubNode)
                    Next
                End If
            Case "HKLM"
                key = Registry.LocalMachine.OpenSubKey(subKey)
                If Node.Parent.Parent Is Nothing Then
                    'Loop through all the registry keys and store in node.
                    subKeys = Registry.LocalMachine.GetSubKeyNames
                    For counter = 0 To subKeys.GetUpperBound(0)
                        SubNode = Node.Nodes.Add(subKeys(counter))
                        SubNode.Tag = CStr(Node.Tag) & "\" & subKeys(counter)
                        SubNode.ImageIndex = 2
                        AddDummyNode(SubNode)
                    Next
                ElseIf key IsNot Nothing Then
                    'Loop through all the registry keys and store in node.
                    subKeys = key.GetSubKeyNames
                    For counter = 0 To subKeys.GetUpperBound(0)
                        SubNode = Node.Nodes.Add(subKeys(counter))
                        SubNode.Tag = CStr(Node.Tag) & "\" & subKeys(counter)
                        SubNode.ImageIndex = 2
                        AddDummyNode(SubNode)
                    Next
                End If
            Case "HKU"
                key = Registry.Users.OpenSubKey(subKey)
                If Node.Parent.Parent Is Nothing Then
                    'Loop through all the registry keys and store in node.
                    subKeys = Registry.Users.GetSubKeyNames
                    For counter = 0 To subKeys.GetUpperBound(0)
                        SubNode = Node.Nodes.Add(subKeys(counter))
                        SubNode.Tag = CStr(Node.Tag) & "\" & subKeys(counter)
                        SubNode.ImageIndex = 2
                        AddDummyNode(SubNode)
                    Next
                ElseIf key IsNot Nothing Then
                    'Loop through all the registry keys and store in node.
                    subKeys = key.GetSubKeyNames
                    For counter = 0 To subKeys.GetUpperBound(0)
                        SubNode = Node.Nodes.Add(subKeys(counter))
                        SubNode.Tag = CStr(Node.Tag) & "\" & subKeys(counter)
                        SubNode.ImageIndex = 2
                        AddDummyNode(SubNode)
                    Next
                End If
        End Select

        tvwReg.EndUpdate()

        Cursor.Current = Cursors.Default

        ' key is opened in both branches but is only read in the deeper-key branch; it is closed
        ' here either way.
        If key IsNot Nothing Then
            key.Close()
            key.Dispose()
            key = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Writes each byte as a decimal number followed by a space, so {1, 255} gives "1 255 " with a
    ''' trailing space. arrInput must not be Nothing, because its Length is read first.
    ''' </summary>
    Public Function SimpleByteArrayToString(ByVal arrInput() As Byte) As String
        Dim i As Integer
        Dim sString As New System.Text.StringBuilder(arrInput.Length)

        For i = 0 To arrInput.Length - 1
            sString.Append(CStr(arrInput(i)) & " ")
        Next

        SimpleByteArrayToString = sString.ToString

    End Function

    ''' <summary>
    ''' Turns a UTF-16 byte block back into a string array for multi-string values.
    ''' </summary>
    Public Function SimpleByteArrayToMS(ByVal arrInput() As Byte) As String()
        Dim mString() As String

        ' The bytes are the UTF-16 text that StringToByteArray wrote, and each CR LF closes one
        ' string. For example, "ab", CR, LF, "c", CR, LF gives {"ab", "c"}. With no CR LF the
        ' result is Nothing, and text after the final CR LF is not returned.
        mString = Split(System.Text.Encoding.Unicode.GetString(arrInput), vbCrLf)
        If mString.GetUpperBound(0) = 0 Then Return Nothing
        ' ReDim Preserve keeps every element except the last one.
        ReDim Preserve mString(mString.GetUpperBound(0) - 1)

        SimpleByteArrayToMS = mString

    End Function
    ''' <summary>
    ''' Writes each byte as two uppercase hex digits followed by a space, so {10, 255} gives "0A FF
    ''' ". LoadKeyDetails uses this to display Binary values.
    ''' </summary>
    Public Function ByteArrayToString(ByVal arrInput() As Byte) As String
        Dim i As Integer
        Dim sString As New System.Text.StringBuilder(arrInput.Length)

        For i = 0 To arrInput.Length - 1
            ' The "X2" formats the byte as a two-character
            ' hexadecimal number.
            sString.Append(arrInput(i).ToString("X2") & " ")
        Next

        ByteArrayToString = sString.ToString()
    End Function

    ''' <summary>
    ''' Rebuilds lvwReg from the values of the key named by the selected node's Tag. Each row holds
    ''' the name, the data rendered as text, and the kind name that GetRegType later turns back into
    ''' a RegistryValueKind. Returns at once when no node is selected.
    ''' </summary>
    Private Sub LoadKeyDetails()
        Dim key As RegistryKey
        Dim index As Integer
        Dim item As ListViewItem
        Dim subindex As Integer
        Dim HiveKey As String
        Dim Node As TreeNode
        Dim valueNames() As String


        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If

        ' Retrieve the node reference
        Node = tvwReg.SelectedNode

        HiveKey = CStr(Node.Tag)

        Dim hive As String = TrimHKey(HiveKey)

        Dim subKey As String = GetSubKey(HiveKey)

        ' First, clear all the entries.
        lvwReg.Items.Clear()

        ' The list has already been cleared, so a key that cannot be opened, or an unknown hive,
        ' leaves the list empty.
        Select Case hive
            Case "HKCR"
                key = Registry.ClassesRoot.OpenSubKey(subKey)

            Case "HKCU"
                key = Registry.CurrentUser.OpenSubKey(subKey)

            Case "HKLM"
                key = Registry.LocalMachine.OpenSubKey(subKey)

            Case "HKU"
                key = Registry.Users.OpenSubKey(subKey)

        End Select

        Dim kind As RegistryValueKind
        ' Each value produces exactly one row, in the order GetValueNames returns the names.
        If key IsNot Nothing Then
            valueNames = key.GetValueNames
            For index = 0 To valueNames.GetUpperBound(0)
                Dim sdata As String = ""

                Dim SubI As ListViewItem.ListViewSubItem = New ListViewItem.ListViewSubItem
                Dim TypeSubI As ListViewItem.ListViewSubItem = New ListViewItem.ListViewSubItem

                item = New ListViewItem(valueNames(index))
                kind = key.GetValueKind(valueNames(index))
                ' The type column holds kind.ToString, such as "DWord", which is the text
                ' GetRegType matches without regard to case.
                TypeSubI.Text = kind.ToString
                Select Case kind
                    Case RegistryValueKind.Binary
                        Dim ByteData() As Byte = CType(key.GetValue(valueNames(index)), Byte())
                        sdata = ByteArrayToString(ByteData)
                        SubI.Text = sdata
                        item.ImageIndex = 4
                    Case RegistryValueKind.DWord
                        Dim DWordValue As Integer = CInt(key.GetValue(valueNames(index)))
                        ' Shows the signed value with its eight-digit hex form, so 255 gives "255
                        ' (0X000000FF)" and -1 gives "-1 (0XFFFFFFFF)".
                        SubI.Text = Convert.ToString(DWordValue) + " (0X" + DWordValue.ToString("X8") + ")"
                        item.ImageIndex = 6
                    Case RegistryValueKind.String
                        item.ImageIndex = 5
                        SubI.Text = CStr(key.GetValue(valueNames(index)))
                    Case RegistryValueKind.MultiString
                        ' Each string is followed by CR LF, so {"a", "b"} gives "a" CR LF "b" CR
                        ' LF. This is the same layout SimpleByteArrayToMS splits.
                        Dim mstring() As String = CType(key.GetValue(valueNames(index)), String())
                        For subindex = 0 To mstring.GetUpperBound(0)
                            sdata = sdata & mstring(subindex) + vbCrLf
                        Next
                        SubI.Text = sdata
                        item.ImageIndex = 7
                    Case RegistryValueKind.ExpandString
                        SubI.Text = CStr(key.GetValue(valueNames(index)))
                        item.ImageIndex = 8
                    Case RegistryValueKind.Unknown
                        ' Convert.ToString is used here because the data of an Unknown value need
                        ' not be a string.
                        SubI.Text = Convert.ToString(key.GetValue(valueNames(index)))
                        item.ImageIndex = 9
                End Select

                ' A kind not matched above keeps empty data text and the item's default image, but
                ' it still gets a row.
                item.SubItems.Add(SubI)
                item.SubItems.Add(TypeSubI)
                lvwReg.Items.Add(item)
            Next index
        End If
        If key IsNot Nothing Then
            key.Close()
            key.Dispose()
            key = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Loads a node's children on first expansion, then makes it the current key for the status
    ''' bar, RegFind and the value list.
    ''' </summary>
    Private Sub tvwReg_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwReg.BeforeExpand
        'Node that is about to be expand
        Dim ExpandingNode As TreeNode
        'Number of subnode that ExpandingNode has
        Dim SubNodeCount As Integer

        'Determine the node that is expanding
        ExpandingNode = e.Node

        StatBar.Text = CStr(ExpandingNode.Tag)

        'Determine the number of subnodes that ExpandingNode has
        SubNodeCount = ExpandingNode.GetNodeCount(False)

        'If the ExpandingNode has at least one subnode, and its tag contains "DUMMY_",
        '  it has not yet been populated with its "true" subnodes
        If SubNodeCount > 0 Then
            ' The text comparison ignores case. The first child counts as a placeholder when its
            ' Tag contains "DUMMY_"; otherwise the node already holds real children and is left
            ' alone.
            If InStr(CStr(ExpandingNode.Nodes(0).Tag), "DUMMY_", CompareMethod.Text) > 0 Then
                'Remove the dummy node
                ExpandingNode.Nodes.Clear()
                AddNodes(ExpandingNode)
            End If
        End If

        tvwReg.SelectedNode = ExpandingNode

        ' The top node always gets image 0. Any other node that now has children is switched from
        ' image 2, the index AddNodes gives new children, to image 1.
        If tvwReg.SelectedNode Is tvwReg.Nodes(0) Then
            ' Hide the explorer icon
            tvwReg.SelectedNode.ImageIndex = 0
            tvwReg.SelectedNode.SelectedImageIndex = 0
        ElseIf e.Node.Nodes.Count <> 0 Then
            If (e.Node.ImageIndex = 2) Then
                e.Node.ImageIndex = 1
                e.Node.SelectedImageIndex = 1
            End If
        End If

        tvwReg.SelectedNode = tvwReg.SelectedNode

        ' RegFind now names the expanded key. RemoveKey and AddNewKey act on these fields rather
        ' than on the node's Tag.
        RegFind.HKey = TrimHKey(CStr(tvwReg.SelectedNode.Tag))
        RegFind.SubKey = GetSubKey(CStr(tvwReg.SelectedNode.Tag))
        RegFind.FoundTag = CStr(tvwReg.SelectedNode.Tag)

        ' The value list is refreshed on every expansion, not only the first.
        LoadKeyDetails()

    End Sub

    Private Sub mnuFileExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the shared editor on the focused list row, passing the value's name, displayed data
    ''' text and kind, plus the selected key's name and path. Does nothing when no row has focus.
    ''' </summary>
    Private Sub EditDetails()
        If lvwReg Is Nothing Then
            Exit Sub
        End If

        If lvwReg.FocusedItem Is Nothing Then
            Exit Sub
        End If

        ' A single editor form is created on first use and reused for each later edit; the
        ' new-value handlers below share the same instance.
        If modMain.frmRegEdit Is Nothing Then
            modMain.frmRegEdit = New frmRegEdit
        End If

        modMain.frmRegEdit.ValueName = lvwReg.FocusedItem.Text
        modMain.frmRegEdit.ValueData = lvwReg.FocusedItem.SubItems(1).Text
        ' The kind comes from the type column text, so it depends on LoadKeyDetails writing
        ' kind.ToString there.
        modMain.frmRegEdit.ValueType = GetRegType(lvwReg.FocusedItem.SubItems(2).Text)
        modMain.frmRegEdit.KeyName = tvwReg.SelectedNode.Text
        modMain.frmRegEdit.RegPath = CStr(tvwReg.SelectedNode.Tag)

        modMain.frmRegEdit.LoadData()

        modMain.frmRegEdit.Show()

    End Sub

    ''' <summary>
    ''' Maps a kind name, in any case, back to RegistryValueKind; "dword" gives DWord. A name not
    ''' listed leaves returnValue at the enum's default value.
    ''' </summary>
    Private Function GetRegType(ByVal KindName As String) As RegistryValueKind
        Dim returnValue As RegistryValueKind

        Select Case KindName.ToUpper
            Case "DWORD"
                returnValue = RegistryValueKind.DWord
            Case "EXPANDSTRING"
                returnValue = RegistryValueKind.ExpandString
            Case "BINARY"
                returnValue = RegistryValueKind.Binary
            Case "STRING"
                returnValue = RegistryValueKind.String
            Case "MULTISTRING"
                returnValue = RegistryValueKind.MultiString
            Case "UNKNOWN"
                returnValue = RegistryValueKind.Unknown
        End Select

        Return returnValue

    End Function

    Private Sub mnuEditKey_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditKey.Click
        ' Do nothing if this is the demo version
        If PopupDemoMessage(False) Then Exit Sub

        ' AddKey Code
        AddNewKey()

    End Sub

    ''' <summary>
    ''' Returns "NewKey" plus the lowest number from counter upward that no child of the selected
    ''' node already uses, comparing without regard to case. Returns Nothing when no node is
    ''' selected.
    ''' </summary>
    Private Function RetrieveNewKeyName(Optional ByVal counter As Integer = 1) As String
        Dim node As TreeNode

        ' The default key name if NewKey
        Dim retval As String = "NewKey"
        Dim ctr As Integer = counter

        If tvwReg.SelectedNode Is Nothing Then
            Exit Function
        End If

        node = tvwReg.SelectedNode
        Dim tempName As String
        tempName = retval & CStr(ctr)

        ' On a clash the search restarts in a recursive call with the next number, and the loop
        ' then goes on checking that result against the remaining children. With children
        ' "NewKey1" and "NewKey2", the first match recurses with 2, which itself recurses with 3,
        ' and "NewKey3" is returned.
        For i As Integer = 0 To node.Nodes.Count - 1
            If StrComp(tempName, node.Nodes(i).Text, CompareMethod.Text) = 0 Then
                ctr = ctr + 1
                tempName = RetrieveNewKeyName(ctr)
            End If
        Next i

        RetrieveNewKeyName = tempName

    End Function

    ''' <summary>
    ''' Deletes the key recorded in RegFind, with its subkeys and values, after the user confirms,
    ''' and then updates the tree from the selected node.
    ''' </summary>
    Private Sub RemoveKey()
        Dim node As TreeNode
        Dim hivename As String
        Dim hivekey As RegistryKey

        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If

        If MsgBox("Are you sure you want to delete this key?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation) = MsgBoxResult.No Then
            Exit Sub
        End If

        ' Delete the selected key and all of its subkeys.

        node = tvwReg.SelectedNode
        ' The hive and subkey come from RegFind, which BeforeExpand set, not from node's Tag.
        hivename = RegFind.HKey


        Dim SubKey As String = RegFind.SubKey

        Try
            Select Case hivename
                Case "HKCR"
                    ' DeleteSubKey fails when the key has subkeys, and DeleteSubKeyTree then
                    ' removes the whole tree. Each call has its own Try so that a failure in the
                    ' first never skips the second; a key still there after both is an error.
                    Try
                        Registry.ClassesRoot.DeleteSubKey(SubKey)
                    Catch ex As Exception
                        'just catch it
                    End Try
                    Try
                        Registry.ClassesRoot.DeleteSubKeyTree(SubKey)
                    Catch ex As Exception
                        hivekey = Registry.ClassesRoot.OpenSubKey(SubKey)
                        If hivekey IsNot Nothing Then Throw
                    End Try
                Case "HKCU"
                    Try
                        Registry.CurrentUser.DeleteSubKey(SubKey)
                    Catch ex As Exception
                        'just catch it
                    End Try
                    Try
                        Registry.CurrentUser.DeleteSubKeyTree(SubKey)
                    Catch ex As Exception
                        hivekey = Registry.CurrentUser.OpenSubKey(SubKey)
                        If hivekey IsNot Nothing Then Throw
                    End Try
                Case "HKLM"
                    Try
                        Registry.LocalMachine.DeleteSubKey(SubKey)
                    Catch ex As Exception
                        'just catch it
                    End Try
                    Try
                        Registry.LocalMachine.DeleteSubKeyTree(SubKey)
                    Catch ex As Exception
                        hivekey = Registry.LocalMachine.OpenSubKey(SubKey)
                        If hivekey IsNot Nothing Then Throw
                    End Try
                Case "HKU"
                    Try
                        Registry.Users.DeleteSubKey(SubKey)
                    Catch ex As Exception
                        'just catch it
                    End Try
                    Try
                        Registry.Users.DeleteSubKeyTree(SubKey)
                    Catch ex As Exception
                        hivekey = Registry.Users.OpenSubKey(SubKey)
                        If hivekey IsNot Nothing Then Throw
                    End Try
            End Select

            ' Only the tree changes here. The top node clears the whole tree, a node whose parent
            ' is tagged "\" keeps itself but loses its children, and any other node is removed.
            If node.Parent Is Nothing Then 'If node is the top node
                tvwReg.Nodes.Clear()  ' Clear the treeview and reload.
            ElseIf node.Parent.Tag = "\" Then
                node.Nodes.Clear()
            Else
                node.Remove()
            End If

            ' If key contains values, they will be deleted (with key)
        Catch ex As Exception
            ' Any failure that reaches here is logged and reported; the tree is left unchanged,
            ' because the tree updates come after the deletes inside the Try.
            ErrLog("RemoveKey", ex.Message)
            MsgBox("Error removing key.", MsgBoxStyle.Exclamation)
        End Try

        ' hivekey is set only when a tree delete failed; it is closed here whether or not the
        ' error was raised again.
        If hivekey IsNot Nothing Then
            hivekey.Close()
            hivekey.Dispose()
            hivekey = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Creates a uniquely named subkey under the key recorded in RegFind, adds a matching node
    ''' under the selected node and starts renaming it. The top node is refused.
    ''' </summary>
    Private Sub AddNewKey()

        Dim MyParentNode As TreeNode
        Dim MyNewNode As TreeNode
        Dim keyname As String
        Dim hivekey As RegistryKey

        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If

        If tvwReg.SelectedNode.Parent Is Nothing Then
            MsgBox("Cannot add key on the top level key", MsgBoxStyle.Critical)
            Exit Sub
        End If

        isCutTree = False

        MyParentNode = tvwReg.SelectedNode
        ' The name is checked against the selected node's children, not against the subkeys stored
        ' in the registry.
        keyname = RetrieveNewKeyName(1)

        ' On a hive node the subkey is the hive's marker, such as "\HKCU": open the hive itself.
        If StrComp(RegFind.HKey, Mid(RegFind.SubKey, 2), CompareMethod.Text) = 0 Then RegFind.SubKey = ""
        ' Mid drops the first character, so with HKey "HKCU" a SubKey of "\HKCU" was emptied
        ' above, while "\HKCU\Software" is kept. The emptied SubKey stays in RegFind for later
        ' readers such as RemoveKey. The True argument opens the key for writing, which
        ' CreateSubKey needs.
        Select Case RegFind.HKey
            Case "HKCR"
                hivekey = Registry.ClassesRoot.OpenSubKey(RegFind.SubKey, True)
            Case "HKCU"
                hivekey = Registry.CurrentUser.OpenSubKey(RegFind.SubKey, True)
            Case "HKLM"
                hivekey = Registry.LocalMachine.OpenSubKey(RegFind.SubKey, True)
            Case "HKU"
                hivekey = Registry.Users.OpenSubKey(RegFind.SubKey, True)

        End Select
        If hivekey IsNot Nothing Then
            'Add New Key to the registry
            Dim mynewkey As RegistryKey = hivekey.CreateSubKey(keyname)
            ' Pending window messages are processed before both keys are closed.
            Application.DoEvents()

            ' Close the openned key.
            hivekey.Close()
            hivekey.Dispose()
            hivekey = Nothing

            mynewkey.Close()
            mynewkey.Dispose()
            mynewkey = Nothing

        Else
            ' No key was created, so no node is added for it.
            Exit Sub
        End If

        ' Add the new sub node
        MyNewNode = MyParentNode.Nodes.Add(keyname)
        ' The Tag follows the same parent-path-plus-name rule as AddNodes, so later expansion and
        ' deletion can resolve it. Image 1 differs from the 2 that AddNodes gives.
        MyNewNode.Tag = (CStr(MyParentNode.Tag) + "\") & keyname
        MyNewNode.ImageIndex = 1

        ' Make the new key selected
        tvwReg.SelectedNode = MyNewNode

        ' RenameKey runs with the new node already selected.
        RenameKey()

    End Sub

    ''' <summary>
    ''' Shows popupMnu at the point where the mouse was released, in the tree's client coordinates,
    ''' whichever button was released.
    ''' </summary>
    Private Sub tvwReg_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs)

        Dim p As New System.Drawing.Point
        p.X = eventArgs.X
        p.Y = eventArgs.Y

        popupMnu.Show(tvwReg, p)

    End Sub

    Private Sub CopyKeyName()

        Dim tempNode As TreeNode
        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If
        tempNode = tvwReg.SelectedNode
        ' The full path held in Tag is copied, not the node's displayed text.
        OpenNETCF.Windows.Forms.Clipboard.SetText(CStr(tempNode.Tag))

    End Sub

    Private Sub mnuConCopy_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuConCopy.Click

        CopyKeyName()

    End Sub

    Private Sub mnuConRefresh_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuConRefresh.Click
        RefreshTree()
    End Sub

    ''' <summary>
    ''' Reloads the whole tree, then either restores the last key through LoadPrevSettings or
    ''' imports the pending ImportFile.
    ''' </summary>
    Private Sub RefreshTree()


        FirstTime = True
        LastPathLoaded = False

        Cursor.Current = Cursors.WaitCursor
        lblWait.Visible = True
        ' DoEvents lets the wait label and cursor show before LoadAllRegistry blocks the form.
        Application.DoEvents()
        lvwReg.Items.Clear()
        LoadAllRegistry()
        lblWait.Visible = False
        Cursor.Current = Cursors.Default

        ' An empty ImportFile means there is no pending import, so the previous settings are
        ' restored.
        If ImportFile = "" Then
            LoadPrevSettings()
        Else
            ImportRegistry(ImportFile)
            ' The file given at start is offered once; later refreshes restore the last key.
            ImportFile = ""
        End If

        LastPathLoaded = True

    End Sub

    ''' <summary>
    ''' Blocked in the demo build like the other write actions; otherwise the export is passed to
    ''' ExportRegistry.
    ''' </summary>
    Private Sub mnuConExport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuConExport.Click
        ' Do nothing if this is the demo version
        If PopupDemoMessage(False) Then Exit Sub

        ExportRegistry()

    End Sub

    ''' <summary>
    ''' Opens the shared editor for a new String value under the selected key, with an empty name
    ''' and empty data. The top node is refused.
    ''' </summary>
    Private Sub mnuEditString_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditString.Click
        ' Do nothing if this is the demo version
        If PopupDemoMessage(False) Then Exit Sub

        If tvwReg Is Nothing Then
            Exit Sub
        End If

        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If

        If tvwReg.SelectedNode.Parent Is Nothing Then
            MsgBox("Cannot add key to top level key", MsgBoxStyle.Critical)
            Exit Sub
        End If

        If modMain.frmRegEdit Is Nothing Then
            modMain.frmRegEdit = New frmRegEdit
        End If

        modMain.frmRegEdit.KeyName = tvwReg.SelectedNode.Text
        modMain.frmRegEdit.RegPath = CStr(tvwReg.SelectedNode.Tag)
        modMain.frmRegEdit.ValueName = ""
        modMain.frmRegEdit.ValueData = ""
        modMain.frmRegEdit.ValueType = RegistryValueKind.String

        modMain.frmRegEdit.LoadData()

        modMain.frmRegEdit.Show()


    End Sub

    ''' <summary>
    ''' Same as mnuEditString_Click, but the new value's kind is Binary.
    ''' </summary>
    Private Sub mnuEditBinary_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditBinary.Click
        ' Do nothing if this is the demo version
        If PopupDemoMessage(False) Then Exit Sub

        If tvwReg Is Nothing Then
            Exit Sub
        End If

        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If

        If tvwReg.SelectedNode.Parent Is Nothing Then
            MsgBox("Cannot add key to top level key", MsgBoxStyle.Critical)
            Exit Sub
        End If

        If modMain.frmRegEdit Is Nothing Then
            modMain.frmRegEdit = New frmRegEdit
        End If

        modMain.frmRegEdit.KeyName = tvwReg.SelectedNode.Text
        modMain.frmRegEdit.RegPath = CStr(tvwReg.SelectedNode.Tag)
        modMain.frmRegEdit.ValueName = ""
        modMain.frmRegEdit.ValueData = ""
        modMain.frmRegEdit.ValueType = RegistryValueKind.Binary

        modMain.frmRegEdit.LoadData()

        modMain.frmRegEdit.Show()

    End Sub

    ''' <summary>
    ''' Same as mnuEditString_Click, but the new value's kind is DWord.
    ''' </summary>
    Private Sub mnuEditDWord_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditDWord.Click
        ' Do nothing if this is the demo version
        If PopupDemoMessage(False) Then Exit Sub

        If tvwReg Is Nothing Then
            Exit Sub
        End If

        If tvwReg.SelectedNode Is Nothing Then
            Exit Sub
        End If


        If tvwReg.SelectedNode.Parent Is Nothing Then
            MsgBox("Cannot add key to top level key", MsgBoxStyle.Critical)
            Exit Sub
        End If

        If modMain.frmRegEdit Is Nothing Then
            modMain.frmRegEdit = New frmRegEdit
        End If

        modMain.frmRegEdit.KeyName = tvwReg.SelectedNode.Text
        modMain.frmRegEdit.RegPath = CStr(tvwReg.SelectedNode.Tag)
        modMain.frmRegEdit.ValueName = ""
        modMain.frmRegEdit.ValueData = ""
        modMain.frmRegEdit.ValueType = RegistryValueKind.DWord

        modMain.frmRegEdit.LoadData()

        modMain.frmRegEdit.Show()

    End Sub

End Class
