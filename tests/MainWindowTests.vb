Imports Microsoft.Win32

''' <summary>
''' Checks the window as a fresh start leaves it: the notice, the hive nodes, the .reg association,
''' and the key reopened on the next start.
''' </summary>
Public Class MainWindowTests
    <Fact>
    Public Sub StartShowsNoticeHivesAssociationThenReopensLastKey()
        Run(Sub(frm)
                ' Fresh wipes the registry and zeroes RunningDays, so the first box is the
                ' evaluation notice of a new install.
                Assert.Contains("Expired in 7 day(s).", Shown(0))
                ' Under the root node come exactly three hives, in this order.
                Assert.Equal({"HKEY_CLASSES_ROOT", "HKEY_CURRENT_USER", "HKEY_LOCAL_MACHINE"}, frm.tvwReg.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                Assert.Equal("regfile", Registry.ClassesRoot.OpenSubKey(".reg").GetValue(""))
                ' The open command quotes the program path and passes the file as "%1".
                Assert.EndsWith("Registry Editor.exe"" ""%1""", Registry.ClassesRoot.OpenSubKey("regfile\Shell\Open\Command").GetValue(""))
                Registry.CurrentUser.CreateSubKey("Software\Last").SetValue("v", "1")
                ' The key is written after start, so only expanding its parents makes it
                ' selectable; this is the selection the restart below expects back.
                Open(frm, "HKEY_CURRENT_USER", "software", "last")
            End Sub)
        ' Restart skips the wipe, so the program starts over the registry left above and reselects
        ' the last key, listing its value.
        Restart(Sub(frm)
                    Assert.Equal("\HKCU\software\last", frm.tvwReg.SelectedNode.Tag)
                    Assert.Equal("v", frm.lvwReg.Items(0).Text)
                End Sub)
    End Sub

    <Fact>
    Public Sub BrowseReadsSubkeysOnExpandAndListsValues()
        Run(Sub(frm)
                Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Browse")
                key.SetValue("Text", "hello")
                ' A DWord row shows the decimal then the hex in parentheses, as 255 gives 255
                ' (0X000000FF).
                key.SetValue("Number", 255, RegistryValueKind.DWord)
                key.SetValue("Bytes", New Byte() {10, 255}, RegistryValueKind.Binary)
                key.SetValue("Lines", New String() {"a", "b"}, RegistryValueKind.MultiString)
                key.SetValue("Path", "%HOME%\x", RegistryValueKind.ExpandString)
                key.CreateSubKey("Child")
                ' Expanding software reads its subkeys then, so browse, written after start,
                ' appears in lower case.
                Dim node As TreeNode = Open(frm, "HKEY_CURRENT_USER", "software")
                Assert.Contains("browse", node.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                node = Open(frm, "HKEY_CURRENT_USER", "software", "browse")
                Assert.Equal("\HKCU\software\browse", frm.StatBar.Text)
                Assert.Equal("child", node.Nodes(0).Text)
                Assert.Equal({"Text", "hello", "String"}, Row(frm, "Text"))
                Assert.Equal({"Number", "255 (0X000000FF)", "DWord"}, Row(frm, "Number"))
                ' Binary data shows each byte as two hex digits followed by a space: 10 and 255
                ' give 0A FF.
                Assert.Equal({"Bytes", "0A FF ", "Binary"}, Row(frm, "Bytes"))
                ' Each multi-string entry is followed by CR LF, the last one too.
                Assert.Equal({"Lines", "a" & vbCrLf & "b" & vbCrLf, "MultiString"}, Row(frm, "Lines"))
                ' The expand string is shown as stored, with %HOME% not replaced.
                Assert.Equal({"Path", "%HOME%\x", "ExpandString"}, Row(frm, "Path"))
                key.DeleteSubKey("Child")
                ' Child was deleted from the registry after its node appeared; expanding it reads
                ' no subkeys, so no nodes appear under it.
                Assert.Empty(Open(frm, "HKEY_CURRENT_USER", "software", "browse", "child").Nodes)
            End Sub)
    End Sub
End Class

''' <summary>
''' Key menu actions on the tree's selected key; MakeTree and CheckTree are shared with the import
''' and export tests.
''' </summary>
Public Class KeyMenuTests
    <Fact>
    Public Sub DeleteRemovesKeyAndAllBelowAfterYes()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Gone\Below").SetValue("v", "1")
                Open(frm, "HKEY_CURRENT_USER", "software", "gone")
                ' No cancels the delete; the second click has no reply queued, so the harness
                ' presses the box's first button, which removes the key with Below.
                Replies.Enqueue("No")
                frm.mnuConDelete.PerformClick()
                Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\Gone\Below"))
                frm.mnuConDelete.PerformClick()
                Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Gone"))
                ' The node goes from the tree as well as from the registry.
                Assert.DoesNotContain("gone", Open(frm, "HKEY_CURRENT_USER", "software").Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            End Sub)
    End Sub

    <Fact>
    Public Sub DeleteRefusesHiveNode()
        Run(Sub(frm)
                Open(frm, "HKEY_CURRENT_USER")
                frm.mnuConDelete.PerformClick()
                Assert.Equal("Cannot remove top level key", Shown.Last())
                ' software\bw survives a wipe and start, so its presence shows the refused delete
                ' touched nothing.
                Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\bw"))
            End Sub)
    End Sub

    <Fact>
    Public Sub CopyKeyNamePutsPathOnClipboard()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Named")
                Open(frm, "HKEY_CURRENT_USER", "software", "named")
                frm.mnuConCopy.PerformClick()
                ' The clipboard gets the node's Tag form: short hive name, lower-case path.
                Assert.Equal("\HKCU\software\named", Clipboard.GetText())
            End Sub)
    End Sub

    <Fact>
    Public Sub CopyThenPasteCopiesWholeTree()
        Run(Sub(frm)
                MakeTree("Software\Src")
                Registry.CurrentUser.CreateSubKey("Software\Dst")
                Open(frm, "HKEY_CURRENT_USER", "software", "src")
                frm.mnuConCopyTree.PerformClick()
                Open(frm, "HKEY_CURRENT_USER", "software", "dst")
                ' Paste puts the copied key under the selected one as Src with all its values and
                ' Child, and the copy leaves the source whole.
                frm.mnuConPaste.PerformClick()
                CheckTree("Software\Dst\Src")
                CheckTree("Software\Src")
            End Sub)
    End Sub

    <Fact>
    Public Sub CutThenPasteMovesWholeTree()
        Run(Sub(frm)
                MakeTree("Software\Src")
                Registry.CurrentUser.CreateSubKey("Software\Dst")
                Open(frm, "HKEY_CURRENT_USER", "software", "src")
                frm.mnuConCutTree.PerformClick()
                Open(frm, "HKEY_CURRENT_USER", "software", "dst")
                frm.mnuConPaste.PerformClick()
                CheckTree("Software\Dst\Src")
                Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Src"))
                ' After a cut-paste the selection stays on the target key.
                Assert.Equal("\HKCU\software\dst", frm.tvwReg.SelectedNode.Tag)
                Open(frm, "HKEY_CURRENT_USER", "software", "dst", "src")
                frm.mnuConCutTree.PerformClick()
                Open(frm, "HKEY_CURRENT_USER", "software", "dst")
                ' Src already exists under Dst from the first paste, so this paste asks to
                ' overwrite; Yes replaces it and the tree still reads back whole.
                Replies.Enqueue("Yes")
                frm.mnuConPaste.PerformClick()
                Assert.Equal("Key already exists. Overwrite?", Shown.Last())
                CheckTree("Software\Dst\Src")
            End Sub)
    End Sub

    ' A key with a value of each kind, its multi-string beyond ASCII, and a subkey with a value of its own.
    Friend Shared Sub MakeTree(ByVal path As String)
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(path)
        key.SetValue("Text", "hello")
        key.SetValue("Number", 26, RegistryValueKind.DWord)
        key.SetValue("Bytes", New Byte() {10, 255}, RegistryValueKind.Binary)
        ' Characters beyond ASCII check that copying, pasting, export and import keep the
        ' multi-string's text.
        key.SetValue("Lines", New String() {"Plzeň", "čaj €5"}, RegistryValueKind.MultiString)
        key.SetValue("Path", "%HOME%\x", RegistryValueKind.ExpandString)
        key.CreateSubKey("Child").SetValue("Inner", "deep")
    End Sub

    ''' <summary>
    ''' Reads back each value MakeTree wrote and the Path kind; a missing key surfaces as an
    ''' exception on the first read.
    ''' </summary>
    Friend Shared Sub CheckTree(ByVal path As String)
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(path)
        Assert.Equal("hello", key.GetValue("Text"))
        Assert.Equal(26, key.GetValue("Number"))
        Assert.Equal(New Byte() {10, 255}, key.GetValue("Bytes"))
        Assert.Equal(New String() {"Plzeň", "čaj €5"}, key.GetValue("Lines"))
        Assert.Equal("%HOME%\x", key.GetValue("Path", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames))
        Assert.Equal(RegistryValueKind.ExpandString, key.GetValueKind("Path"))
        Assert.Equal("deep", key.OpenSubKey("Child").GetValue("Inner"))
    End Sub
End Class

''' <summary>
''' Value menu actions act on the row Pick focused in the selected key.
''' </summary>
Public Class ValueMenuTests
    <Fact>
    Public Sub DeleteRemovesFocusedValueAfterYes()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Vals").SetValue("Old", "1")
                Open(frm, "HKEY_CURRENT_USER", "software", "vals")
                Pick(frm, "Old")
                ' No reply is queued, so any confirmation gets its first button; the row leaves
                ' the list with the value.
                frm.mnuItmDelete.PerformClick()
                Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Vals").GetValue("Old"))
                Assert.Null(Row(frm, "Old"))
            End Sub)
    End Sub

    <Fact>
    Public Sub CopyThenPasteWritesValueInAnotherKey()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\A").SetValue("Lines", New String() {"x", "čaj €5"}, RegistryValueKind.MultiString)
                Registry.CurrentUser.CreateSubKey("Software\B")
                Open(frm, "HKEY_CURRENT_USER", "software", "a")
                Pick(frm, "Lines")
                frm.mnuItmCopy.PerformClick()
                Open(frm, "HKEY_CURRENT_USER", "software", "b")
                frm.mnuItmPaste.PerformClick()
                Assert.Equal(New String() {"x", "čaj €5"}, Registry.CurrentUser.OpenSubKey("Software\B").GetValue("Lines"))
                ' Copy leaves the source value where it was.
                Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\A").GetValue("Lines"))
                ' The pasted value shows at once in the list of B, with each entry followed by CR
                ' LF.
                Assert.Equal({"Lines", "x" & vbCrLf & "čaj €5" & vbCrLf, "MultiString"}, Row(frm, "Lines"))
            End Sub)
    End Sub

    <Fact>
    Public Sub CutThenPasteMovesValueAndRefusesSameKey()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\A").SetValue("Number", 7, RegistryValueKind.DWord)
                Registry.CurrentUser.CreateSubKey("Software\B")
                Open(frm, "HKEY_CURRENT_USER", "software", "a")
                Pick(frm, "Number")
                frm.mnuItmCut.PerformClick()
                ' Pasting a cut value into its own key is refused, and the value stays for the
                ' paste into B, which moves it.
                frm.mnuItmPaste.PerformClick()
                Assert.Equal("Cannot cut-paste same location.", Shown.Last())
                Open(frm, "HKEY_CURRENT_USER", "software", "b")
                frm.mnuItmPaste.PerformClick()
                Assert.Equal(7, Registry.CurrentUser.OpenSubKey("Software\B").GetValue("Number"))
                Assert.Null(Registry.CurrentUser.OpenSubKey("Software\A").GetValue("Number"))
            End Sub)
    End Sub
End Class

Public Class ViewAndRefreshTests
    <Fact>
    Public Sub ViewMenuShowsValuesKeysBothAndStatus()
        Run(Sub(frm)
                frm.mnuViewValues.PerformClick()
                Assert.True(frm.lvwReg.Visible)
                Assert.False(frm.tvwReg.Visible)
                frm.mnuViewKeys.PerformClick()
                Assert.True(frm.tvwReg.Visible)
                Assert.False(frm.lvwReg.Visible)
                ' Keys again while keys are already shown keeps the tree and the tick; the view
                ' items select rather than toggle, while Status below does toggle.
                frm.mnuViewKeys.PerformClick()
                Assert.True(frm.tvwReg.Visible And frm.mnuViewKeys.Checked)
                frm.mnuViewBoth.PerformClick()
                Assert.True(frm.tvwReg.Visible And frm.lvwReg.Visible)
                Assert.Equal(146, frm.lvwReg.Top)
                frm.mnuViewBoth.PerformClick()
                Assert.True(frm.tvwReg.Visible And frm.lvwReg.Visible And frm.mnuViewBoth.Checked)
                frm.mnuViewStatus.PerformClick()
                Assert.False(frm.StatBar.Visible)
                frm.mnuViewStatus.PerformClick()
                Assert.True(frm.StatBar.Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub RefreshReadsKeysAndValuesAddedMeanwhile()
        Run(Sub(frm)
                Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Fresh")
                Open(frm, "HKEY_CURRENT_USER", "software", "fresh")
                key.SetValue("Late", "1")
                ' Item refresh rereads the selected key's values.
                frm.mnuItmRefresh.PerformClick()
                Assert.NotNull(Row(frm, "Late"))
                key.CreateSubKey("Sub")
                ' Tool refresh rebuilds the tree yet keeps the selection on fresh.
                frm.mnuToolRefresh.PerformClick()
                Assert.Equal("\HKCU\software\fresh", frm.tvwReg.SelectedNode.Tag)
                Assert.Equal("sub", Open(frm, "HKEY_CURRENT_USER", "software", "fresh").Nodes(0).Text)
                key.CreateSubKey("Other")
                ' The key menu's refresh rereads the selected key's subkeys, showing Other beside
                ' Sub.
                frm.mnuConRefresh.PerformClick()
                Assert.Equal(2, Open(frm, "HKEY_CURRENT_USER", "software", "fresh").Nodes.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub ExitAsksQuitAndNoKeepsWindow()
        Run(Sub(frm)
                Replies.Enqueue("No")
                ' No keeps the window open; Yes closes it, leaving the form disposed.
                frm.mnuFileExit.PerformClick()
                Assert.Equal("Quit application?", Shown.Last())
                Assert.True(frm.Visible)
                Replies.Enqueue("Yes")
                frm.mnuFileExit.PerformClick()
                Assert.True(frm.IsDisposed)
            End Sub)
    End Sub
End Class
