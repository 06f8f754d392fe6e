Imports Microsoft.Win32

Public Class MainWindowTests
    <Fact>
    Public Sub StartShowsNoticeHivesAssociationThenReopensLastKey()
        Run(Sub(frm)
                Assert.Contains("Expired in 7 day(s).", Shown(0))
                Assert.Equal({"HKEY_CLASSES_ROOT", "HKEY_CURRENT_USER", "HKEY_LOCAL_MACHINE"}, frm.tvwReg.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                Assert.Equal("regfile", Registry.ClassesRoot.OpenSubKey(".reg").GetValue(""))
                Registry.CurrentUser.CreateSubKey("Software\Last").SetValue("v", "1")
                Open(frm, "HKEY_CURRENT_USER", "software", "last")
            End Sub)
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
                key.SetValue("Number", 255, RegistryValueKind.DWord)
                key.SetValue("Bytes", New Byte() {10, 255}, RegistryValueKind.Binary)
                key.SetValue("Lines", New String() {"a", "b"}, RegistryValueKind.MultiString)
                key.SetValue("Path", "%HOME%\x", RegistryValueKind.ExpandString)
                key.CreateSubKey("Child")
                Dim node As TreeNode = Open(frm, "HKEY_CURRENT_USER", "software")
                Assert.Contains("browse", node.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                node = Open(frm, "HKEY_CURRENT_USER", "software", "browse")
                Assert.Equal("\HKCU\software\browse", frm.StatBar.Text)
                Assert.Equal("child", node.Nodes(0).Text)
                Assert.Equal({"Text", "hello", "String"}, Row(frm, "Text"))
                Assert.Equal({"Number", "255 (0X000000FF)", "DWord"}, Row(frm, "Number"))
                Assert.Equal({"Bytes", "0A FF ", "Binary"}, Row(frm, "Bytes"))
                Assert.Equal({"Lines", "a" & vbCrLf & "b" & vbCrLf, "MultiString"}, Row(frm, "Lines"))
                Assert.Equal({"Path", "%HOME%\x", "ExpandString"}, Row(frm, "Path"))
            End Sub)
    End Sub
End Class
