Imports Microsoft.Win32

Public Class ValueEditorTests
    <Fact>
    Public Sub EditMenuMakesEachKindThroughEditor()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\New")
                Open(frm, "HKEY_CURRENT_USER", "software", "new")
                ' Each row holds the menu item, the value name, the typed data, the text the list
                ' should then show, and the kind name. For example, DWord 26 is listed as "26
                ' (0X0000001A)" because 0x1A is 26, Binary data gains a trailing space, and every
                ' MultiString line ends in vbCrLf.
                For Each made In {({frm.mnuEditString, "S", "text", "text", "String"}),
                                  ({frm.mnuEditBinary, "B", "0A FF", "0A FF ", "Binary"}),
                                  ({frm.mnuEditDWord, "D", "26", "26 (0X0000001A)", "DWord"}),
                                  ({frm.mnuEditMultiString, "M", "a" & vbCrLf & "b", "a" & vbCrLf & "b" & vbCrLf, "MultiString"}),
                                  ({frm.mnuEditExpString, "E", "%A%\x", "%A%\x", "ExpandString"})}
                    ' The row array mixes menu items and strings, so its elements are Object and
                    ' the menu item must be cast back before it can be clicked.
                    DirectCast(made(0), MenuItem).PerformClick()
                    modMain.frmRegEdit.txtName.Text = made(1)
                    modMain.frmRegEdit.txtData.Text = made(2)
                    modMain.frmRegEdit.btnOK.PerformClick()
                    ' The editor hides only after it accepts the input, so a visible editor here
                    ' would mean the value was refused.
                    Assert.False(modMain.frmRegEdit.Visible)
                    Assert.Equal({made(1), made(3), made(4)}, Row(frm, made(1)))
                    ' The kind is read back from the registry, not from the list, and the enum's
                    ' ToString gives the same names as the last column of the row.
                    Assert.Equal(made(4), Registry.CurrentUser.OpenSubKey("Software\New").GetValueKind(made(1)).ToString())
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub ModifyValueRewritesDWordAndMultiString()
        Run(Sub(frm)
                Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Mod")
                ' The key is seeded directly with a DWord of 255 and a two-line multi-string, so
                ' the editor has to load values that it did not write itself.
                key.SetValue("D", 255, RegistryValueKind.DWord)
                key.SetValue("M", New String() {"a", "b"}, RegistryValueKind.MultiString)
                Open(frm, "HKEY_CURRENT_USER", "software", "mod")
                Pick(frm, "D")
                frm.mnuItmModify.PerformClick()
                ' A DWord opens in the editor as plain decimal text, without the hex part that the
                ' list shows.
                Assert.Equal("255", modMain.frmRegEdit.txtData.Text)
                ' A negative number must pass the editor's check and be stored as the Int32 -1, as
                ' the read-back further down shows.
                modMain.frmRegEdit.txtData.Text = "-1"
                modMain.frmRegEdit.btnOK.PerformClick()
                Pick(frm, "M")
                frm.mnuItmModify.PerformClick()
                ' The lines are split on a bare vbLf, not only on vbCrLf, so three strings are
                ' expected back.
                modMain.frmRegEdit.txtData.Text = "x" & vbLf & "y" & vbLf & "z"
                modMain.frmRegEdit.btnOK.PerformClick()
                ' The key is opened again so the asserts see what the form wrote to the registry,
                ' not the handle that was used for seeding.
                key = Registry.CurrentUser.OpenSubKey("Software\Mod")
                Assert.Equal(-1, key.GetValue("D"))
                Assert.Equal(New String() {"x", "y", "z"}, key.GetValue("M"))
            End Sub)
    End Sub

    <Fact>
    Public Sub EmptyNameOrTextDWordIsRefusedAndCancelWritesNothing()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Refuse")
                Open(frm, "HKEY_CURRENT_USER", "software", "refuse")
                frm.mnuEditDWord.PerformClick()
                modMain.frmRegEdit.txtData.Text = "5"
                ' OK is pressed with data but no name, so the name check must run and refuse this
                ' first.
                modMain.frmRegEdit.btnOK.PerformClick()
                Assert.Equal("Please enter a value name.", Shown.Last())
                modMain.frmRegEdit.txtName.Text = "D"
                modMain.frmRegEdit.txtData.Text = "abc"
                ' A name is given this time, so only the non-numeric DWord text can cause the
                ' refusal.
                modMain.frmRegEdit.btnOK.PerformClick()
                Assert.Equal("Please enter a decimal number.", Shown.Last())
                ' A refused entry keeps the editor open, so the user can correct it or cancel.
                Assert.True(modMain.frmRegEdit.Visible)
                modMain.frmRegEdit.btnCancel.PerformClick()
                ' After the two refusals and Cancel, the key must still hold no values.
                Assert.Empty(Registry.CurrentUser.OpenSubKey("Software\Refuse").GetValueNames())
            End Sub)
    End Sub
End Class

Public Class NameDialogTests
    <Fact>
    Public Sub NewKeyUnderHiveAndSubkeyKeepsOfferedOrTypedName()
        Run(Sub(frm)
                Open(frm, "HKEY_CURRENT_USER")
                ' The queued reply becomes the name that the new-key prompt receives.
                Replies.Enqueue("NewKey1")
                frm.mnuEditKey.PerformClick()
                ' A key created directly under the hive gets a tag with no middle path.
                Assert.Equal("\HKCU\NewKey1", frm.tvwReg.SelectedNode.Tag)
                Open(frm, "HKEY_CURRENT_USER", "software")
                Replies.Enqueue("Typed")
                frm.mnuEditKey.PerformClick()
                ' Right after creation the status bar keeps the name as typed.
                Assert.Equal("\HKCU\software\Typed", frm.StatBar.Text)
                frm.mnuToolRefresh.PerformClick()
                ' After a refresh, the node tag takes the lower-case form that the tree lists.
                Assert.Equal("\HKCU\software\typed", frm.tvwReg.SelectedNode.Tag)
                Assert.NotNull(Registry.CurrentUser.OpenSubKey("NewKey1"))
                Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\Typed"))
                ' This checks that the new key was made under the selected node and not under the
                ' key that was selected earlier.
                Assert.Null(Registry.CurrentUser.OpenSubKey("Software\NewKey1"))
                Assert.Equal("typed", Open(frm, "HKEY_CURRENT_USER", "software", "typed").Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub RenameKeyMovesValuesAndSubkeys()
        Run(Sub(frm)
                KeyMenuTests.MakeTree("Software\Before")
                Registry.CurrentUser.CreateSubKey("Software\Before\Child\Deep")
                Open(frm, "HKEY_CURRENT_USER", "software", "before")
                Replies.Enqueue("After")
                frm.mnuConRename.PerformClick()
                Assert.Equal("Key Name", RegModify.Name)
                ' The values and subkeys built under the old name must all come through under the
                ' new name, and the old key must be gone.
                KeyMenuTests.CheckTree("Software\After")
                Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Before"))
                Assert.Equal("\HKCU\software\After", frm.tvwReg.SelectedNode.Tag)
                Assert.Equal("\HKCU\software\After", frm.StatBar.Text)
                Pick(frm, "Text")
                Replies.Enqueue("Moved")
                frm.mnuItmRename.PerformClick()
                ' Renaming a value right after renaming its key must act on the moved key, and the
                ' data must stay "hello".
                Assert.Equal("hello", Registry.CurrentUser.OpenSubKey("Software\After").GetValue("Moved"))
                Open(frm, "HKEY_CURRENT_USER", "software", "after", "child")
                ' The renamed key keeps its typed case in the path while the child, reached
                ' through the tree, is lower case.
                Assert.Equal("\HKCU\software\After\child", frm.StatBar.Text)
                Pick(frm, "Inner")
                Replies.Enqueue("Kept")
                frm.mnuItmRename.PerformClick()
                Assert.Equal("deep", Registry.CurrentUser.OpenSubKey("Software\After\Child").GetValue("Kept"))
                Open(frm, "HKEY_CURRENT_USER", "software", "after", "child", "deep")
                Replies.Enqueue("Leaf")
                frm.mnuEditKey.PerformClick()
                ' The new key lands at the deepest level of a tree that was just moved.
                Assert.NotNull(Registry.CurrentUser.OpenSubKey("Software\After\Child\Deep\Leaf"))
            End Sub)
        ' After a restart, the last selected key is selected again, in its lower-case form.
        Restart(Sub(frm) Assert.Equal("\HKCU\software\after\child\deep\leaf", frm.tvwReg.SelectedNode.Tag))
    End Sub

    <Fact>
    Public Sub RenameValueKeepsDataAndKind()
        Run(Sub(frm)
                ' An ExpandString is used so the test can check that a rename keeps the kind as
                ' well as the text.
                Registry.CurrentUser.CreateSubKey("Software\Vals").SetValue("Old", "%A%", RegistryValueKind.ExpandString)
                Open(frm, "HKEY_CURRENT_USER", "software", "vals")
                Pick(frm, "Old")
                Replies.Enqueue("New")
                frm.mnuItmRename.PerformClick()
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Vals")
                Assert.Equal({"New"}, key.GetValueNames())
                Assert.Equal(RegistryValueKind.ExpandString, key.GetValueKind("New"))
                ' The list shows the renamed value unexpanded, with its kind kept.
                Assert.Equal({"New", "%A%", "ExpandString"}, Row(frm, "New"))
            End Sub)
    End Sub

    <Fact>
    Public Sub CancelAndEmptyNameChangeNothing()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Same").SetValue("V", 3, RegistryValueKind.DWord)
                Open(frm, "HKEY_CURRENT_USER", "software", "same")
                ' The replies are used in order: the empty name is refused with a message, and the
                ' prompt then takes "Cancel".
                Replies.Enqueue("")
                Replies.Enqueue("Cancel")
                frm.mnuConRename.PerformClick()
                Assert.Equal("Please enter a name.", Shown.Last())
                Pick(frm, "V")
                Replies.Enqueue("Cancel")
                frm.mnuItmRename.PerformClick()
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Same")
                Assert.Equal({"V"}, key.GetValueNames())
                Assert.Equal(3, key.GetValue("V"))
                ' A cancelled rename leaves the same key selected.
                Assert.Equal("\HKCU\software\same", frm.tvwReg.SelectedNode.Tag)
            End Sub)
    End Sub
End Class
