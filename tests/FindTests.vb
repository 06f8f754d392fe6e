Imports Microsoft.Win32

''' <summary>
''' Drives the search dialog through the program's menus, with registry keys written directly
''' beforehand; each check reads the selected tree node's Tag, which holds the lower-cased key path
''' under a short hive name, and the selected value row.
''' </summary>
Public Class FindTests
    ' Find New on the selected key, looking where the flags say.
    Private Shared Sub Find(ByVal frm As frmRegistry, ByVal text As String, ByVal keys As Boolean, ByVal names As Boolean, ByVal data As Boolean,
                            Optional ByVal whole As Boolean = False, Optional ByVal matchCase As Boolean = False)
        ' Fresh leaves modMain.frmFind as Nothing, so the New Search click has to come first for
        ' the With block below to reach a dialog.
        frm.mnuSearchNew.PerformClick()
        With modMain.frmFind
            .txtFind.Text = text
            .chkKey.Checked = keys
            ' The names flag goes to chkData and the data flag to chkValue; callers pass the flags
            ' as keys, names, data in that order.
            .chkData.Checked = names
            .chkValue.Checked = data
            .chkMatch.Checked = whole
            .chkCase.Checked = matchCase
            ' The click runs the whole search before returning; a message box it raises is
            ' answered by the harness timer from Replies, so tests queue their reply before
            ' calling Find.
            .btnFind.PerformClick()
        End With
    End Sub

    ''' <summary>
    ''' Single throws unless exactly one row is selected, so this also checks that a hit selected
    ''' one value.
    ''' </summary>
    Private Shared Function Highlighted(ByVal frm As frmRegistry) As String
        Return frm.lvwReg.Items.Cast(Of ListViewItem).Single(Function(i) i.Selected).Text
    End Function

    <Fact>
    Public Sub FindsKeyByPartOfItsName()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Look\Deep\AlphaKey")
                Open(frm, "HKEY_CURRENT_USER", "software", "look")
                ' "phak" lies inside "AlphaKey", two levels below the start key, so a part match
                ' is enough and the walk goes down through deep.
                Find(frm, "phak", True, False, False)
                Assert.False(modMain.frmFind.Visible)
                Assert.Equal("\HKCU\software\look\deep\alphakey", frm.tvwReg.SelectedNode.Tag)
            End Sub)
    End Sub

    <Fact>
    Public Sub FindsValueByNameAndByData()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Look\One").SetValue("NeedleName", "x")
                Dim two As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\Look\Two")
                two.SetValue("Other", "y")
                two.SetValue("Plain", "hay-needle-stack")
                Open(frm, "HKEY_CURRENT_USER", "software", "look")
                ' Only names are searched, with case ignored by default: "needlen" matches
                ' NeedleName in One, while the data in Two never counts.
                Find(frm, "needlen", False, True, False)
                Assert.Equal("\HKCU\software\look\one", frm.tvwReg.SelectedNode.Tag)
                Assert.Equal("NeedleName", Highlighted(frm))
                Open(frm, "HKEY_CURRENT_USER", "software", "look")
                ' Only data is searched now: "needle-" lies inside hay-needle-stack, and
                ' NeedleName in One has no hyphen, so One is passed by.
                Find(frm, "needle-", False, False, True)
                Assert.Equal("\HKCU\software\look\two", frm.tvwReg.SelectedNode.Tag)
                Assert.Equal("Plain", Highlighted(frm))
            End Sub)
    End Sub

    <Fact>
    Public Sub FindNextMovesToSecondHitThenOffersRestart()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Look\HitOne")
                Registry.CurrentUser.CreateSubKey("Software\Look\HitTwo")
                Open(frm, "HKEY_CURRENT_USER", "software", "look")
                Find(frm, "hit", True, False, False)
                Assert.Equal("\HKCU\software\look\hitone", frm.tvwReg.SelectedNode.Tag)
                frm.mnuSearchNext.PerformClick()
                Assert.Equal("\HKCU\software\look\hittwo", frm.tvwReg.SelectedNode.Tag)
                ' After HitTwo no hit is left, so the next click shows the Finished box; answering
                ' No leaves the selection on the last hit.
                Replies.Enqueue("No")
                frm.mnuSearchNext.PerformClick()
                Assert.StartsWith("Finished searching through the registry.", Shown.Last())
                Assert.Equal("\HKCU\software\look\hittwo", frm.tvwReg.SelectedNode.Tag)
            End Sub)
    End Sub

    <Fact>
    Public Sub WholeTextAndMatchCaseRejectNearMisses()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Look\AlphaKey").SetValue("CaseName", "x")
                ' Each row holds text, keys, names, whole and case: "alpha" is only part of
                ' alphakey, and "casename" differs in case from CaseName.
                For Each nearMiss In {({"alpha", True, False, True, False}), ({"casename", False, True, False, True})}
                    Open(frm, "HKEY_CURRENT_USER", "software", "look")
                    Replies.Enqueue("No")
                    Find(frm, nearMiss(0), nearMiss(1), nearMiss(2), False, nearMiss(3), nearMiss(4))
                    Assert.StartsWith("Finished searching through the registry.", Shown.Last())
                    Assert.Equal("\HKCU\software\look", frm.tvwReg.SelectedNode.Tag)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub EmptyTextOrNowhereToLookIsRefused()
        Run(Sub(frm)
                ' Empty text is refused before the places are checked; with no place ticked the
                ' dialog stays open for another try.
                Find(frm, "", True, True, True)
                Assert.Equal("Please enter the text to find.", Shown.Last())
                Find(frm, "x", False, False, False)
                Assert.Equal("Please choose where to look.", Shown.Last())
                Assert.True(modMain.frmFind.Visible)
            End Sub)
    End Sub

    ' Each option takes its own branch of the resumed search; every one must reach each hit in turn.
    Private Shared ReadOnly Options()() As Boolean = {({False, False}), ({True, False}), ({False, True}), ({True, True})}

    <Fact>
    Public Sub FindNextReachesValueDataInAnotherKey()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Acme\Tools").SetValue("Memo", "needle")
                Registry.LocalMachine.CreateSubKey("Software\Zeta\Gizmo").SetValue("Shade", "needle")
                frm.mnuToolRefresh.PerformClick()
                ' "needle" is the whole data, in the same case, in both keys, so every option pair
                ' must land on the same two hits.
                For Each opt In Options
                    Open(frm, "HKEY_CURRENT_USER", "software", "acme")
                    Find(frm, "needle", False, False, True, opt(0), opt(1))
                    Assert.Equal("\HKCU\software\acme\tools", frm.tvwReg.SelectedNode.Tag)
                    frm.mnuSearchNext.PerformClick()
                    Assert.Equal("\HKLM\software\zeta\gizmo", frm.tvwReg.SelectedNode.Tag)
                    Assert.Equal("Shade", Highlighted(frm))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub FindNextWalksKeyHitsInEveryHiveWithWholeOrCase()
        Run(Sub(frm)
                For Each hive As RegistryKey In {Registry.ClassesRoot, Registry.CurrentUser, Registry.LocalMachine}
                    hive.CreateSubKey("Software\Gizmo")
                Next
                frm.mnuToolRefresh.PerformClick()
                ' Skip(1) drops the pair with both options off, leaving whole text, match case and
                ' both; Open with no names selects the root node above all three hives.
                For Each opt In Options.Skip(1)
                    Open(frm)
                    Find(frm, "gizmo", True, False, False, opt(0), opt(1))
                    For Each hit As String In {"\HKCR\software\gizmo", "\HKCU\software\gizmo", "\HKLM\software\gizmo"}
                        Assert.Equal(hit, frm.tvwReg.SelectedNode.Tag)
                        ' A No is queued before each Next, but only the box after the last hit
                        ' takes one; Shown is cleared each time so Single proves no earlier Next
                        ' raised a box.
                        Shown.Clear()
                        Replies.Enqueue("No")
                        frm.mnuSearchNext.PerformClick()
                    Next
                    Assert.StartsWith("Finished searching through the registry.", Shown.Single())
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub SearchWithNoHitLeavesKeyMenuOnSelectedKey()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Acme\Tools")
                Registry.CurrentUser.CreateSubKey("Software\Acme\Gizmo")
                Open(frm, "HKEY_CURRENT_USER", "software", "acme")
                Replies.Enqueue("No")
                Find(frm, "nomatchxyz", True, False, False)
                Assert.Equal("\HKCU\software\acme", frm.StatBar.Text)
                ' No reply is queued, so the harness presses the delete box's first button; the
                ' Null check shows the failed search left the key menu acting on acme itself.
                frm.mnuConDelete.PerformClick()
                Assert.Null(Registry.CurrentUser.OpenSubKey("Software\Acme"))
            End Sub)
    End Sub
End Class
