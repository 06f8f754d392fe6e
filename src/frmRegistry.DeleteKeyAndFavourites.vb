' Deletes registry keys selected in the tree, rebuilds the favourites menu, and handles closing
' and the evaluation time limit for this form. RemoveSubKey takes the hive and path from RegFind
' and deletes the key in the registry first; only after that succeeds does it prune tvwReg. Each
' time mnuFav opens, LoadFav rebuilds the menu from the value names of a favourites key and routes
' every added item to MenuClickHandler. tmrCheck counts ticks in Lapse, and past the limit it
' closes the forms without the quit prompt in frmRegistry_Closing.
Partial Public Class frmRegistry
    Inherits System.Windows.Forms.Form

    Friend WithEvents mnuFav As System.Windows.Forms.MenuItem
    Friend WithEvents tmrCheck As System.Windows.Forms.Timer

    ''' <summary>
    ''' Number of tmrCheck ticks since the form was created; nothing shown here ever resets it.
    ''' </summary>
    Dim Lapse As Long

    Private Sub RemoveSubKey()
        Dim rReg As OpenNETCF.Win32.RegistryKey
        Dim HiveName As String, SubKey As String
        Dim nNode As TreeNode
        Dim VNAMES() As String, SNAMES() As String

        If tvwReg.SelectedNode Is Nothing Then Exit Sub

        ' Only nodes with a grandparent may be deleted, so the root and its direct children are
        ' refused.
        If tvwReg.SelectedNode.Parent IsNot Nothing Then
            If tvwReg.SelectedNode.Parent.Parent Is Nothing Then
                MsgBox("Cannot remove top level key", MsgBoxStyle.Critical)
                Exit Sub
            End If
        Else
            MsgBox("Cannot remove top level key", MsgBoxStyle.Critical)
            Exit Sub
        End If

        If MsgBox("Are you sure you want to delete all SUBKEYS on selected key?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation) = MsgBoxResult.No Then Exit Sub

        nNode = tvwReg.SelectedNode
        HiveName = RegFind.HKey
        SubKey = RegFind.SubKey

        Try
            ' A hive string other than these three matches no case, so nothing is deleted and the
            ' tree is left as it is.
            Select Case HiveName
                Case "HKCR"
                    rReg = OpenNETCF.Win32.Registry.ClassesRoot.OpenSubKey(SubKey)
                    ' A path that no longer opens is skipped, which leaves SNAMES as Nothing, so
                    ' the tree is not touched.
                    If rReg IsNot Nothing Then
                        SNAMES = rReg.GetSubKeyNames
                        VNAMES = rReg.GetValueNames
                        ' The key is read and closed before deletion, so this method holds no open
                        ' handle on the key it deletes.
                        rReg.Close()
                        rReg.Dispose()
                        rReg = Nothing

                        Application.DoEvents()
                        ' An empty array has upper bound -1, so DeleteSubKey is used only when
                        ' there are no subkeys and no values. For example, a key with 0 subkeys
                        ' and 2 values goes to DeleteSubKeyTree.
                        If SNAMES.GetUpperBound(0) = -1 And VNAMES.GetUpperBound(0) = -1 Then
                            OpenNETCF.Win32.Registry.ClassesRoot.DeleteSubKey(SubKey)
                        Else
                            OpenNETCF.Win32.Registry.ClassesRoot.DeleteSubKeyTree(SubKey)
                        End If
                    End If
                Case "HKCU"
                    rReg = OpenNETCF.Win32.Registry.CurrentUser.OpenSubKey(SubKey)
                    If rReg IsNot Nothing Then
                        SNAMES = rReg.GetSubKeyNames
                        VNAMES = rReg.GetValueNames
                        rReg.Close()
                        rReg.Dispose()
                        rReg = Nothing

                        Application.DoEvents()
                        If SNAMES.GetUpperBound(0) = -1 And VNAMES.GetUpperBound(0) = -1 Then
                            OpenNETCF.Win32.Registry.CurrentUser.DeleteSubKey(SubKey)
                        Else
                            OpenNETCF.Win32.Registry.CurrentUser.DeleteSubKeyTree(SubKey)
                        End If
                    End If
                Case "HKLM"
                    rReg = OpenNETCF.Win32.Registry.LocalMachine.OpenSubKey(SubKey)
                    If rReg IsNot Nothing Then
                        SNAMES = rReg.GetSubKeyNames
                        VNAMES = rReg.GetValueNames
                        rReg.Close()
                        rReg.Dispose()
                        rReg = Nothing

                        Application.DoEvents()
                        If SNAMES.GetUpperBound(0) = -1 And VNAMES.GetUpperBound(0) = -1 Then
                            OpenNETCF.Win32.Registry.LocalMachine.DeleteSubKey(SubKey)
                        Else
                            OpenNETCF.Win32.Registry.LocalMachine.DeleteSubKeyTree(SubKey)
                        End If
                    End If
            End Select
            ' SNAMES is read only from a key that was opened and deleted.
            If SNAMES Is Nothing Then Exit Sub

            If nNode.Parent Is Nothing Then
                tvwReg.Nodes.Clear()
            Else
                ' When the parent's Tag is "\", the node stays in the tree and only its children
                ' are cleared; otherwise the node itself is removed.
                If nNode.Parent.Tag = "\" Then
                    nNode.Nodes.Clear()
                Else
                    nNode.Remove()
                End If
            End If

            If rReg IsNot Nothing Then
                rReg.Close()
                rReg.Dispose()
                rReg = Nothing
            End If

        Catch ex As Exception
            ' An exception skips every tree change above, so the tree still shows the key whenever
            ' its deletion failed.
            ErrLog("RemoveKey", ex.Message)
            MsgBox(ex.Message)
        End Try
    End Sub

    Sub LoadFav()
        Dim oEvent As New EventHandler(AddressOf MenuClickHandler)
        Dim i As Integer
        Dim nItem As MenuItem
        Dim VNames() As String
        Dim tmpReg As OpenNETCF.Win32.RegistryKey

        ' If the favourites key is missing, the method exits before clearing, so the menu keeps
        ' its previous items.
        tmpReg = OpenNETCF.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\QuavoVex\RegistryEditor\Favourites", True)
        If tmpReg Is Nothing Then Exit Sub

        VNames = tmpReg.GetValueNames
        'clear all naodes before doig again
        For i = 4 To mnuFav.MenuItems.Count - 1
            mnuFav.MenuItems.RemoveAt(4)
        Next
        For i = 0 To VNames.GetUpperBound(0)
            ' At most ten favourites are listed. For example, with 15 values, indices 0 to 9 are
            ' added, and at i = 10 a "...more" entry is appended and the loop stops.
            If i > 9 Then
                nItem = New MenuItem
                nItem.Text = "...more"
                mnuFav.MenuItems.Add(nItem)
                Exit For
            End If
            nItem = New MenuItem
            nItem.Text = VNames(i)
            mnuFav.MenuItems.Add(nItem)
        Next

        ' Handlers are attached only to the items just created from index 4 on, so the fixed
        ' entries keep their own handlers and no item gets two.
        For i = 4 To mnuFav.MenuItems.Count - 1
            nItem = mnuFav.MenuItems(i)
            AddHandler nItem.Click, oEvent
        Next

        If tmpReg IsNot Nothing Then
            tmpReg.Close()
            tmpReg.Dispose()
            tmpReg = Nothing
        End If
    End Sub

    Private Sub MenuClickHandler(ByVal sender As Object, ByVal e As EventArgs)
        ' We get the index of the menu entry selected from the sender
        ' parameter and then use that to determine which item was selected
        ' from the menu.

        Dim mi As MenuItem = DirectCast(sender, MenuItem)
        Dim MyKey As String

        ' Every "&" is stripped before matching, so a favourite whose name contains "&" is looked
        ' up without it.
        MyKey = mi.Text.Replace("&", "")
        Select Case MyKey
            Case "...more"
                ManageFavourites()
            Case Else
                OpenKey(GetSelectedFav(MyKey))
        End Select

    End Sub

    Private Sub frmRegistry_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Answering No sets Cancel, which keeps the form open.
        If MsgBox("Quit application?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation) = MsgBoxResult.Yes Then
            ' The evaluation message comes before CloseForms closes this window: after that, Mono
            ' never shows it and the program hangs.
            PopupDemoMessage(False)
            CloseForms()
            e.Cancel = False
        Else
            e.Cancel = True
        End If
    End Sub

    Private Sub mnuFav_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFav.Popup
        LoadFav()
    End Sub

    Private Sub tmrCheck_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrCheck.Tick
        'check lapse for demo version only
        'trial copy timeout if 12 hours
        If IsDemo = False Then tmrCheck.Enabled = False
        Lapse += 1
        ' The 721st tick triggers the close.
        If Lapse > 720 Then
            tmrCheck.Enabled = False
            MsgBox("Evaluation copy only allows program to run 12 hours continuously." & vbCrLf _
                & "Click OK to close program.", MsgBoxStyle.Critical)
            ' The program closes without asking "Quit application?" again.
            RemoveHandler MyBase.Closing, AddressOf frmRegistry_Closing
            CloseForms()
            Exit Sub
        End If
    End Sub

    'help
    Private Sub ToolBar1_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs)
        ' The clicked button is not inspected, so any toolbar button opens the help page at the
        ' "Main" anchor.
        OpenNETCF.Diagnostics.Process.Start("peghelp.exe", "RegEdit.htm#Main")
    End Sub

    Private Sub mnuConCutTree_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuConCutTree.Click
        ' The cut is skipped when PopupDemoMessage returns True, unlike on closing, where its
        ' result is ignored.
        If PopupDemoMessage(False) Then Exit Sub
        CutTree()
    End Sub

End Class
