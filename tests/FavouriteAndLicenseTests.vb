Imports Microsoft.Win32
Imports System.Reflection

Public Class FavouriteTests
    ' The Fav. menu as it opens: its favourites follow the four fixed items.
    Private Shared Function FavMenu(ByVal frm As frmRegistry) As List(Of MenuItem)
        ' OnPopup is protected, so it is invoked by reflection to fill the menu as though it had
        ' been opened.
        GetType(MenuItem).GetMethod("OnPopup", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm.mnuFav, {EventArgs.Empty})
        Return frm.mnuFav.MenuItems.Cast(Of MenuItem).Skip(4).ToList()
    End Function

    <Fact>
    Public Sub AddedFavouritesAreListedAndOpenTheirKey()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Favs\Alpha")
                Registry.CurrentUser.CreateSubKey("Software\Favs\Beta")
                Open(frm, "HKEY_CURRENT_USER", "software", "favs", "alpha")
                ' The two favourites are added two ways, from the menu and from the key's context
                ' menu.
                frm.mnuFavAdd.PerformClick()
                Open(frm, "HKEY_CURRENT_USER", "software", "favs", "beta")
                frm.mnuConFav.PerformClick()
                ' The favourite is stored under the key's name, with the key's full tree path as
                ' its data.
                Assert.Equal("\HKCU\software\favs\alpha", GetSelectedFav("alpha"))
                Dim items As List(Of MenuItem) = FavMenu(frm)
                ' The test orders the names itself, so the menu's own order is not part of what it
                ' checks.
                Assert.Equal({"alpha", "beta"}, items.Select(Function(i) i.Text).OrderBy(Function(t) t))
                items.First(Function(i) i.Text = "alpha").PerformClick()
                Assert.Equal("\HKCU\software\favs\alpha", frm.tvwReg.SelectedNode.Tag)
                ' The menu is rebuilt before the second click, so a refilled menu must still open
                ' its key.
                FavMenu(frm).First(Function(i) i.Text = "beta").PerformClick()
                Assert.Equal("\HKCU\software\favs\beta", frm.tvwReg.SelectedNode.Tag)
            End Sub)
    End Sub

    <Fact>
    Public Sub ManageFavouritesOpensOneAndDeletesAnother()
        Run(Sub(frm)
                Registry.CurrentUser.CreateSubKey("Software\Favs\Alpha")
                ' Favourites are seeded as name/path values under LocalMachine, and beta's path
                ' leads to no key, which the dialog must still list.
                Registry.LocalMachine.CreateSubKey(REGPATH & "\Favourites").SetValue("alpha", "\HKCU\software\favs\alpha")
                Registry.LocalMachine.CreateSubKey(REGPATH & "\Favourites").SetValue("beta", "\HKCU\software\favs\beta")
                frm.mnuFavShow.PerformClick()
                Dim fav As frmFav = modMain.frmFav
                Assert.Equal({"alpha", "beta"}, fav.lstFav.Items.Cast(Of String).OrderBy(Function(t) t))

                fav.lstFav.SelectedItem = "alpha"
                fav.btnOpen.PerformClick()
                ' Opening a favourite hides the dialog and selects that key in the tree.
                Assert.False(fav.Visible)
                Assert.Equal("\HKCU\software\favs\alpha", frm.tvwReg.SelectedNode.Tag)
                frm.mnuFavShow.PerformClick()
                fav.lstFav.SelectedItem = "beta"
                fav.btnDelete.PerformClick()
                Assert.Equal({"alpha"}, fav.lstFav.Items.Cast(Of String))
                ' A deletion updates both the dialog list and the refilled Fav. menu.
                Assert.Equal({"alpha"}, FavMenu(frm).Select(Function(i) i.Text))
            End Sub)
    End Sub
End Class

Public Class AboutAndRegistrationTests
    <Fact>
    Public Sub AboutShowsNameAndVersion()
        Run(Sub(frm)
                frm.mnuToolAbout.PerformClick()
                Assert.Equal("Version 1.3", modMain.frmAbout.lblVersion.Text)
                Assert.Equal(frm.Text, modMain.frmAbout.lblName.Text)
                modMain.frmAbout.btnOK.PerformClick()
                Assert.False(modMain.frmAbout.Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub WrongOrEmptyCodeIsRefusedAndNothingStored()
        Run(Sub(frm)
                frm.mnuReg.PerformClick()
                Dim license As frmLicense = modMain.frmLicense
                ' A fresh install starts with seven days of evaluation left and an empty code box.
                Assert.Equal("Evaluation: 7 day(s) left", license.lblStatus.Text)
                Assert.Equal("", license.txtCode.Text)
                ' A wrong code and an empty code get the same refusal.
                For Each code As String In {"not-a-code", ""}
                    license.txtCode.Text = code
                    license.btnRegister.PerformClick()
                    Assert.Equal("Invalid registration code.", Shown.Last())
                Next
                ' A refused code writes no License value, and the program stays in demo mode.
                Assert.Null(Registry.LocalMachine.OpenSubKey(REGPATH).GetValue("License"))
                Assert.True(IsDemo)
            End Sub)
    End Sub

    <Fact>
    Public Sub EvaluationWarnsAfterTwelveHoursOfMinuteTicks()
        Run(Sub(frm)
                ' OnTick is protected, so it is invoked by reflection, and 720 ticks stand for 12
                ' hours at one tick a minute.
                Dim tick As MethodInfo = GetType(Timer).GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Instance)
                For minute As Integer = 1 To 720
                    tick.Invoke(frm.tmrCheck, {EventArgs.Empty})
                Next
                ' The single message is the one shown at start, so none of the first 720 ticks
                ' warns.
                Assert.Equal(1, Shown.Count)
                ' The 721st tick gives the warning, stops the timer and closes the form without
                ' asking whether to quit.
                tick.Invoke(frm.tmrCheck, {EventArgs.Empty})
                Assert.StartsWith("Evaluation copy only allows program to run 12 hours continuously.", Shown.Last())
                Assert.False(frm.tmrCheck.Enabled)
                Assert.True(frm.IsDisposed)
                Assert.DoesNotContain("Quit application?", Shown)
            End Sub)
    End Sub

    ' Sets the install and the last run back by days, written as the program writes them.
    Private Shared Sub InstalledDaysAgo(ByVal days As Integer)
        Run(Sub(frm)
                For Each stored As String In {"Inst", "LR"}
                    ' Both the install date and the last-run date are moved back, so the day count
                    ' cannot come from the last run alone.
                    Registry.CurrentUser.OpenSubKey(DEMO_REG_PATH, True).SetValue(stored, Format(Now.AddDays(-days), "yyyyMdd"))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub EvaluationCountsDaysFromInstallToToday()
        InstalledDaysAgo(3)
        ' Of the seven days, three are used, so 7 - 3 = 4 are left.
        Restart(Sub(frm) Assert.Contains("Expired in 4 day(s).", Shown(0)))
    End Sub

    <Fact>
    Public Sub ExpiredEvaluationRefusesEdits()
        ' Eight days is past the seven allowed, so the evaluation has already expired at start.
        InstalledDaysAgo(8)
        Restart(Sub(frm)
                    Assert.StartsWith("Evaluation copy of Registry Editor already expired.", Shown(0))
                    Open(frm, "HKEY_CURRENT_USER", "software")
                    ' An expired copy refuses a new key and shows the expiry message again.
                    frm.mnuEditKey.PerformClick()
                    Assert.StartsWith("Evaluation copy of Registry Editor already expired.", Shown.Last())
                    Assert.Null(Registry.CurrentUser.OpenSubKey("Software\NewKey1"))
                    frm.mnuReg.PerformClick()
                    Assert.Equal("Evaluation expired", modMain.frmLicense.lblStatus.Text)
                End Sub)
    End Sub
End Class
