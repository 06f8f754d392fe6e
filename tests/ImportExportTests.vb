Imports Microsoft.Win32

''' <summary>
''' Round-trips .reg files through the import, export and backup menus; each file dialog takes its
''' path from Replies.
''' </summary>
Public Class ImportExportTests
    ''' <summary>
    ''' Appends .reg to a fresh temp name, so the file written is separate from the one
    ''' GetTempFileName creates.
    ''' </summary>
    Private Shared Function RegFile(ByVal ParamArray lines() As String) As String
        Dim file As String = Path.GetTempFileName() & ".reg"
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    <Fact>
    Public Sub ImportReadsEachKindAndDefault()
        Dim file As String = RegFile("REGEDIT4", "", "[HKCU\Software\Kinds]", "@=""main""", """Text""=""hello""",
                                     """Number""=dword:0000001a", """Bytes""=hex(3):0A FF ",
                                     """Lines""=hex(7):61 00 0D 00 0A 00 62 00 0D 00 0A 00 ",
                                     """Path""=hex(2):25 00 41 00 25 00 """, """Plain""=U:""61 00 62 00 """, "", "[HKCU\Software\Kinds\Child]", """Inner""=""deep""")
        Run(Sub(frm)
                Replies.Enqueue(file)
                frm.mnuToolImport.PerformClick()
                Assert.Equal("Import done!", Shown.Last())
                Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Kinds")
                ' The @ line is stored as a value literally named Default, not as the key's
                ' unnamed value.
                Assert.Equal("main", key.GetValue("Default"))
                Assert.Equal("hello", key.GetValue("Text"))
                Assert.Equal(26, key.GetValue("Number"))
                Assert.Equal(New Byte() {10, 255}, key.GetValue("Bytes"))
                Assert.Equal(New String() {"a", "b"}, key.GetValue("Lines"))
                Assert.Equal(RegistryValueKind.ExpandString, key.GetValueKind("Path"))
                ' Reading with DoNotExpandEnvironmentNames returns the stored text, so %A% proves
                ' the hex(2) line kept its unexpanded form.
                Assert.Equal("%A%", key.GetValue("Path", Nothing, RegistryValueOptions.DoNotExpandEnvironmentNames))
                Assert.Equal("ab", key.GetValue("Plain"))
                Assert.Equal("deep", key.OpenSubKey("Child").GetValue("Inner"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ExportThenImportBringsKeyTreeBack()
        Dim file As String = Path.GetTempFileName() & ".reg"
        Run(Sub(frm)
                KeyMenuTests.MakeTree("Software\Tree")
                Open(frm, "HKEY_CURRENT_USER", "software", "tree")
                Replies.Enqueue(file)
                frm.mnuConExport.PerformClick()
                Assert.Equal("Export done!", Shown.Last())
                ' No reply is queued, so the delete box's first button removes the tree before it
                ' is imported again.
                frm.mnuConDelete.PerformClick()
                Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Tree"))
                Replies.Enqueue(file)
                frm.mnuToolImport.PerformClick()
                KeyMenuTests.CheckTree("Software\Tree")
            End Sub)
        ' The file is read after Run returns; section names come out lower-cased and the expand
        ' string as hex(2) bytes.
        Assert.Contains("[HKCU\software\tree\child]", IO.File.ReadAllLines(file))
        Assert.Contains("""Path""=hex(2):25 00 48 00 4F 00 4D 00 45 00 25 00 5C 00 78 00 ", IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub BackupHoldsEveryHive()
        Dim file As String = Path.GetTempFileName() & ".reg"
        Run(Sub(frm)
                Registry.LocalMachine.CreateSubKey("Software\Machine").SetValue("m", "1")
                Replies.Enqueue(file)
                frm.mnuToolBackup.PerformClick()
                Assert.Equal("Backup done!", Shown.Last())
            End Sub)
        Dim lines() As String = IO.File.ReadAllLines(file)
        Assert.Equal("REGEDIT4", lines(0))
        ' The .reg section comes from the association written at start, and software\bw is a key
        ' present under HKCU after every fresh start.
        For Each section As String In {"[HKCR]", "[HKCR\.reg]", "[HKCU]", "[HKCU\software\bw]", "[HKLM]", "[HKLM\software\machine]"}
            Assert.Contains(section, lines)
        Next
        Assert.Contains("""m""=""1""", lines)
    End Sub

    <Fact>
    Public Sub StartWithFileAsksThenImports()
        Dim file As String = RegFile("REGEDIT4", "[HKCU\Software\Given]", """v""=""1""")
        Run(Sub(frm)
                ' Shown(0) is the start notice, so the import question for the file given as an
                ' argument comes second; with no reply its first button runs the import.
                Assert.Equal("Do you want to import registry from " & file & "?", Shown(1))
                Assert.Equal("1", Registry.CurrentUser.OpenSubKey("Software\Given").GetValue("v"))
                Dim asked As Integer = Shown.Count
                Open(frm, "HKEY_CURRENT_USER", "software", "given")
                frm.mnuToolRefresh.PerformClick()
                ' An unchanged count shows the refresh did not ask about the file again.
                Assert.Equal(asked, Shown.Count)
                Assert.Equal("\HKCU\software\given", frm.tvwReg.SelectedNode.Tag)
            End Sub, file)
    End Sub

    <Fact>
    Public Sub ValueBeforeAnyKeyIsLoggedAndImportGoesOn()
        Dim file As String = RegFile("REGEDIT4", """Orphan""=""x""", "[HKCU\Software\After]", """v""=""1""")
        Run(Sub(frm)
                Replies.Enqueue(file)
                frm.mnuToolImport.PerformClick()
                Assert.Equal("1", Registry.CurrentUser.OpenSubKey("Software\After").GetValue("v"))
                ' The orphan value is reported in RegEdit.log under AppPath while the key after it
                ' is still written.
                Assert.Contains("::ImportRegistry::", IO.File.ReadAllText(AppPath & "\RegEdit.log"))
            End Sub)
    End Sub
End Class
