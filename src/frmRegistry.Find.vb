Option Strict Off
Option Explicit On

Imports System
Imports OpenNETCF.Win32
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Partial Public Class frmRegistry
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Scratch path for subkey-name matches. Every call, nested ones included, overwrites it, so it
    ''' only holds meaning right after it is assigned.
    ''' </summary>
    Private tmpFind As String

#Region " Find Functions "

    ''' <summary>
    ''' Depth-first search of one hive from SubKey down, driven by the shared RegFind state. Returns
    ''' True once a match has paused the search, either here or in a nested call. Otherwise it
    ''' returns False, including when the key cannot be opened. An empty or "\" HKey sweeps HKCR,
    ''' HKCU and HKLM in that order.
    ''' </summary>
    Private Function StartFind(ByVal HKey As String, ByVal SubKey As String) As Boolean
        Dim rkey As RegistryKey
        Dim values() As String
        Dim subkeys() As String
        Dim x As Integer

        ' HKey is compared exactly as written, so a name such as "hklm" matches no case, rkey
        ' stays Nothing and the call returns False.
        Select Case HKey
            Case "", "\"
                ' Each hive is tried only while the previous one returned False, so a pause in
                ' HKCR keeps HKCU and HKLM from being searched.
                If StartFind("HKCR", "") = False Then
                    If StartFind("HKCU", "") = False Then
                        StartFind("HKLM", "")
                    End If
                End If

                If RegFind.Pause Then
                    Return True
                End If

                ' Leaving here returns the Boolean default, False.
                Exit Function
            Case "HKCR"
                ' Mid drops the first character, so a SubKey such as "\HKCR" names the hive
                ' itself. The root is opened and SubKey cleared so the paths built below do not
                ' repeat the hive name.
                If StrComp("HKCR", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                    rkey = Registry.ClassesRoot.OpenSubKey("")
                    SubKey = ""
                Else
                    rkey = Registry.ClassesRoot.OpenSubKey(SubKey)
                End If
            Case "HKCU"
                If StrComp("HKCU", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                    rkey = Registry.CurrentUser.OpenSubKey("")
                    SubKey = ""
                Else
                    rkey = Registry.CurrentUser.OpenSubKey(SubKey)
                End If
            Case "HKLM"
                If StrComp("HKLM", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                    rkey = Registry.LocalMachine.OpenSubKey("")
                    SubKey = ""
                Else
                    rkey = Registry.LocalMachine.OpenSubKey(SubKey)
                End If
            ' HKU is searched only when named explicitly; the empty-HKey sweep above does not
            ' include it.
            Case "HKU"
                If StrComp("HKU", Mid(SubKey, 2), CompareMethod.Text) = 0 Then
                    rkey = Registry.Users.OpenSubKey("")
                    SubKey = ""
                Else
                    rkey = Registry.Users.OpenSubKey(SubKey)
                End If
        End Select

        ' Reached when the key could not be opened or HKey named none of the four hives. The
        ' result is then False.
        If rkey Is Nothing Then Exit Function

        ' A non-empty LastHit means the search is being resumed. Matches are skipped until the
        ' previous hit is reached again, which sets PassLastHit so that later matches count. With
        ' no LastHit, the Else branch below stops at the very first match.
        If RegFind.LastHit <> "" Then
            values = rkey.GetValueNames
            ' Value names of a key are checked before any of its subkeys. GetUpperBound is -1 for
            ' an empty array, so a key with no values skips the loop.
            For x = 0 To values.GetUpperBound(0)
                ' This branch compares each value name with RegFind.Value. The FindValue branch
                ' below compares the value's contents after Convert.ToString.
                If RegFind.FindData Then
                    If RegFind.MatchString Then
                        ' CaseSensitive only chooses CompareMethod.Binary over CompareMethod.Text
                        ' for the search term. The LastHit path and name comparisons stay
                        ' case-insensitive either way.
                        If RegFind.CaseSensitive Then
                            '   if this value is the data we are searching for
                            If StrComp(values(x), RegFind.Value, CompareMethod.Binary) = 0 Then
                                '   check to see if this was our last hit if so restart search from here
                                If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    If StrComp(RegFind.LastHitName, values(x), CompareMethod.Text) = 0 Then
                                        ' The previous hit was this very value name in this key,
                                        ' so matches after it are new.
                                        RegFind.PassLastHit = True
                                    Else
                                        RegFind.FindType = "DATA"
                                        RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                        RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                        RegFind.LastHitName = values(x)
                                        ' GoTo leaves the loop and all nested Ifs at once.
                                        ' FoundOne closes the key, sets the result and pauses.
                                        GoTo FoundOne
                                    End If
                                ElseIf RegFind.PassLastHit Then
                                    '   this is a hit so tag it and exit
                                    RegFind.FindType = "DATA"
                                    RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                    RegFind.LastHitName = values(x)
                                    GoTo FoundOne
                                End If
                            End If
                        Else
                            If StrComp(values(x), RegFind.Value, CompareMethod.Text) = 0 Then
                                '   check to see if this was our last hit if so restart search from here
                                If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    If StrComp(RegFind.LastHitName, values(x), CompareMethod.Text) = 0 Then
                                        RegFind.PassLastHit = True
                                    Else
                                        RegFind.FindType = "DATA"
                                        RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                        RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                        RegFind.LastHitName = values(x)
                                        GoTo FoundOne
                                    End If
                                ElseIf RegFind.PassLastHit Then
                                    '   this is a hit so tag it and exit
                                    RegFind.FindType = "DATA"
                                    RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                    RegFind.LastHitName = values(x)
                                    GoTo FoundOne
                                End If
                            End If
                        End If
                    Else
                        ' Partial matching uses InStr, which returns 1 or more when RegFind.Value
                        ' appears anywhere in the name.
                        If RegFind.CaseSensitive Then
                            '   if this value is the data we are searching for
                            If InStr(values(x), RegFind.Value, CompareMethod.Binary) > 0 Then
                                '   check to see if this was our last hit if so restart search from here
                                If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    If StrComp(RegFind.LastHitName, values(x), CompareMethod.Text) = 0 Then
                                        RegFind.PassLastHit = True
                                    Else
                                        RegFind.FindType = "DATA"
                                        RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                        RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                        RegFind.LastHitName = values(x)
                                        GoTo FoundOne
                                    End If
                                ElseIf RegFind.PassLastHit Then
                                    '   this is a hit so tag it and exit
                                    RegFind.FindType = "DATA"
                                    RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                    RegFind.LastHitName = values(x)
                                    GoTo FoundOne
                                End If
                            End If
                        Else
                            If InStr(values(x), RegFind.Value, CompareMethod.Text) > 0 Then
                                '   check to see if this was our last hit if so restart search from here
                                If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    If StrComp(RegFind.LastHitName, values(x), CompareMethod.Text) = 0 Then
                                        RegFind.PassLastHit = True
                                    ElseIf RegFind.PassLastHit Then
                                        '   this is a hit so tag it and exit
                                        RegFind.FindType = "DATA"
                                        RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                        RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                        RegFind.LastHitName = values(x)
                                        GoTo FoundOne
                                    End If
                                ElseIf RegFind.PassLastHit Then
                                    '   this is a hit so tag it and exit
                                    RegFind.FindType = "DATA"
                                    RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                    RegFind.LastHitName = values(x)
                                    GoTo FoundOne
                                End If
                            End If
                        End If
                    End If
                End If

                If RegFind.FindValue Then
                    If RegFind.MatchString Then
                        If RegFind.CaseSensitive Then
                            Try
                                ' In the last hit's key the match is passed or, after it, a new
                                ' hit; in any other key it is a hit once the last hit is passed.
                                ' A failure in GetValue or the conversion is logged, and the loop
                                ' moves on to the next value.
                                If StrComp(Convert.ToString(rkey.GetValue(values(x))), RegFind.Value, CompareMethod.Binary) = 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 AndAlso _
                                    StrComp(RegFind.LastHitName, Convert.ToString(rkey.GetValue(values(x))), CompareMethod.Text) = 0 Then
                                        RegFind.PassLastHit = True
                                    ElseIf RegFind.PassLastHit Then
                                        '   this is a hit so tag it and exit
                                        RegFind.FindType = "VALUE"
                                        RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                        RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                        ' LastHitName holds the converted contents here, not a
                                        ' value name, so the next resume compares contents.
                                        RegFind.LastHitName = Convert.ToString(rkey.GetValue(values(x)))
                                        GoTo FoundOne
                                    End If
                                End If
                            Catch ex As Exception
                                ErrLog("Find Matching Value", ex.Message)
                            End Try
                        Else
                            Try
                                If StrComp(Convert.ToString(rkey.GetValue(values(x))), RegFind.Value, CompareMethod.Text) = 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 AndAlso _
                                    StrComp(RegFind.LastHitName, Convert.ToString(rkey.GetValue(values(x))), CompareMethod.Text) = 0 Then
                                        RegFind.PassLastHit = True
                                    ElseIf RegFind.PassLastHit Then
                                        '   this is a hit so tag it and exit
                                        RegFind.FindType = "VALUE"
                                        RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                        RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                        RegFind.LastHitName = Convert.ToString(rkey.GetValue(values(x)))
                                        GoTo FoundOne
                                    End If
                                End If
                            Catch ex As Exception
                                ErrLog("Find Matching Value", ex.Message)
                            End Try
                        End If
                    Else
                        If RegFind.CaseSensitive Then
                            Try
                                If InStr(Convert.ToString(rkey.GetValue(values(x))), RegFind.Value, CompareMethod.Binary) > 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 AndAlso _
                                    StrComp(RegFind.LastHitName, Convert.ToString(rkey.GetValue(values(x))), CompareMethod.Text) = 0 Then
                                        RegFind.PassLastHit = True
                                    ElseIf RegFind.PassLastHit Then
                                        '   this is a hit so tag it and exit
                                        RegFind.FindType = "VALUE"
                                        RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                        RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                        RegFind.LastHitName = Convert.ToString(rkey.GetValue(values(x)))
                                        GoTo FoundOne
                                    End If
                                End If
                            Catch ex As Exception
                                ErrLog("Find Matching Value", ex.Message)
                            End Try
                        Else
                            Try
                                If InStr(Convert.ToString(rkey.GetValue(values(x))), RegFind.Value, CompareMethod.Text) > 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 AndAlso _
                                    StrComp(RegFind.LastHitName, Convert.ToString(rkey.GetValue(values(x))), CompareMethod.Text) = 0 Then
                                        RegFind.PassLastHit = True
                                    ElseIf RegFind.PassLastHit Then
                                        '   this is a hit so tag it and exit
                                        RegFind.FindType = "VALUE"
                                        RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                        RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                        RegFind.LastHitName = Convert.ToString(rkey.GetValue(values(x)))
                                        GoTo FoundOne
                                    End If
                                End If
                            Catch ex As Exception
                                ErrLog("Find Matching Value", ex.Message)
                            End Try
                        End If
                    End If

                End If
            Next x

            ' Subkey names are fetched only after every value has been checked, so a value hit in
            ' this key always comes before any hit in its subkeys.
            subkeys = rkey.GetSubKeyNames
            For x = 0 To subkeys.GetUpperBound(0)
                If RegFind.FindKey Then
                    If RegFind.MatchString Then
                        If RegFind.CaseSensitive Then
                            If StrComp(subkeys(x), RegFind.Value, CompareMethod.Binary) = 0 Then
                                '   check to see if we have a match based on last hit
                                If SubKey = "" Then
                                    ' Example: HKey "HKLM", SubKey "Software" and name "Foo" give
                                    ' "\HKLM\Software\Foo". At the hive root, the empty SubKey is
                                    ' left out to give "\HKLM\Foo". This is the same form LastHit
                                    ' is compared in.
                                    tmpFind = "\" & HKey & "\" & subkeys(x)
                                Else
                                    tmpFind = "\" & HKey & "\" & SubKey & "\" & subkeys(x)
                                End If
                                ' Reaching the previously found key marks it as passed. Any other
                                ' path carrying the same name counts as a new hit once it is passed.
                                If StrComp(RegFind.LastHit, tmpFind, CompareMethod.Text) = 0 Then
                                    RegFind.PassLastHit = True
                                ElseIf RegFind.PassLastHit Then
                                    RegFind.FindType = "KEY"
                                    ' At the hive root SubKey is empty, so this yields a leading
                                    ' separator, for example "\Foo".
                                    RegFind.SubKey = SubKey & "\" & subkeys(x)
                                    RegFind.HKey = HKey
                                    RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the subkey was found
                                    RegFind.FoundHKey = HKey  '    set the hk that the subkey was found on
                                    GoTo FoundOne
                                End If
                            End If
                        Else
                            If StrComp(subkeys(x), RegFind.Value, CompareMethod.Text) = 0 Then
                                '   check to see if we have a match based on last hit
                                If SubKey = "" Then
                                    tmpFind = "\" & HKey & "\" & subkeys(x)
                                Else
                                    tmpFind = "\" & HKey & "\" & SubKey & "\" & subkeys(x)
                                End If
                                If StrComp(RegFind.LastHit, tmpFind, CompareMethod.Text) = 0 Then
                                    RegFind.PassLastHit = True
                                ElseIf RegFind.PassLastHit Then
                                    '  this is a hit so tag it and exit
                                    RegFind.FindType = "KEY"
                                    RegFind.SubKey = SubKey & "\" & subkeys(x)
                                    RegFind.HKey = HKey
                                    RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                    GoTo FoundOne
                                End If
                            End If
                        End If
                    Else
                        If RegFind.CaseSensitive Then
                            If InStr(subkeys(x), RegFind.Value, CompareMethod.Binary) > 0 Then
                                If SubKey = "" Then
                                    tmpFind = "\" & HKey & "\" & subkeys(x)
                                Else
                                    tmpFind = "\" & HKey & "\" & SubKey & "\" & subkeys(x)
                                End If
                                If StrComp(RegFind.LastHit, tmpFind, CompareMethod.Text) = 0 Then
                                    RegFind.PassLastHit = True
                                ElseIf RegFind.PassLastHit Then
                                    RegFind.FindType = "KEY"
                                    RegFind.SubKey = SubKey & "\" & subkeys(x)
                                    RegFind.HKey = HKey
                                    RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the subkey was found
                                    RegFind.FoundHKey = HKey  '    set the hk that the subkey was found on
                                    GoTo FoundOne
                                End If
                            End If
                        Else
                            If InStr(subkeys(x), RegFind.Value, CompareMethod.Text) > 0 Then
                                If SubKey = "" Then
                                    tmpFind = "\" & HKey & "\" & subkeys(x)
                                Else
                                    tmpFind = "\" & HKey & "\" & SubKey & "\" & subkeys(x)
                                End If
                                If StrComp(RegFind.LastHit, tmpFind, CompareMethod.Text) = 0 Then
                                    RegFind.PassLastHit = True
                                ElseIf RegFind.PassLastHit Then
                                    '  this is a hit so tag it and exit
                                    RegFind.FindType = "KEY"
                                    RegFind.SubKey = SubKey & "\" & subkeys(x)
                                    RegFind.HKey = HKey
                                    RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                    GoTo FoundOne
                                End If
                            End If
                        End If
                        ' Runs for every subkey visited in a partial key search, so these fields
                        ' follow the current position even when nothing matched.
                        RegFind.SubKey = SubKey & "\" & subkeys(x)
                        RegFind.HKey = HKey
                        RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the subkey was found
                        RegFind.FoundHKey = HKey  '    set the hk that the subkey was found on
                    End If
                End If

                ' The recursion happens right after the name test, so a subkey's whole tree is
                ' searched before its next sibling is looked at.
                If SubKey = "" Then
                    StartFind(HKey, subkeys(x))
                    ' A nested call that paused has already run FoundOne. Leaving the loop lets
                    ' this frame close its key and return True as well.
                    If RegFind.Pause Then Exit For
                Else
                    StartFind(HKey, SubKey & "\" & subkeys(x))
                    If RegFind.Pause Then Exit For
                End If
            Next x
        Else
            ' Fresh search: there is no LastHit to skip past, so the first matching value name or
            ' contents stops the search.
            values = rkey.GetValueNames
            For x = 0 To values.GetUpperBound(0)
                If RegFind.FindData Then
                    If RegFind.MatchString Then
                        If RegFind.CaseSensitive Then
                            '   if this value is the data we are searching for
                            If StrComp(values(x), RegFind.Value, CompareMethod.Binary) = 0 Then
                                RegFind.FindType = "DATA"
                                RegFind.FoundSubKey = SubKey   '   set the subkey where the data was found
                                RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                RegFind.LastHitName = values(x)
                                GoTo FoundOne
                            End If
                        Else
                            If StrComp(values(x), RegFind.Value, CompareMethod.Text) = 0 Then
                                RegFind.FindType = "DATA"
                                RegFind.FoundSubKey = SubKey   '   set the subkey where the data was found
                                RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                RegFind.LastHitName = values(x)
                                GoTo FoundOne
                            End If
                        End If
                    Else
                        If RegFind.CaseSensitive Then
                            '   if this value is the data we are searching for
                            If InStr(values(x), RegFind.Value, CompareMethod.Binary) > 0 Then
                                RegFind.FindType = "DATA"
                                RegFind.FoundSubKey = SubKey   '   set the subkey where the data was found
                                RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                RegFind.LastHitName = values(x)
                                GoTo FoundOne
                            End If
                        Else
                            If InStr(values(x), RegFind.Value, CompareMethod.Text) > 0 Then
                                RegFind.FindType = "DATA"
                                RegFind.FoundSubKey = SubKey   '   set the subkey where the data was found
                                RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                RegFind.LastHitName = values(x)
                                GoTo FoundOne
                            End If
                        End If
                    End If
                End If

                If RegFind.FindValue Then
                    If RegFind.MatchString Then
                        If RegFind.CaseSensitive Then
                            Try
                                '   if this value is the data we are searching for
                                If StrComp(Convert.ToString(rkey.GetValue(values(x))), RegFind.Value, CompareMethod.Binary) = 0 Then
                                    RegFind.FindType = "VALUE"
                                    RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                    RegFind.LastHitName = Convert.ToString(rkey.GetValue(values(x)))
                                    GoTo FoundOne
                                End If
                            Catch ex As Exception
                                ErrLog("Find Matching Value", ex.Message)
                            End Try
                        Else
                            Try
                                '   if this value is the data we are searching for
                                If StrComp(Convert.ToString(rkey.GetValue(values(x))), RegFind.Value, CompareMethod.Text) = 0 Then
                                    RegFind.FindType = "VALUE"
                                    RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                    RegFind.LastHitName = Convert.ToString(rkey.GetValue(values(x)))
                                    GoTo FoundOne
                                End If
                            Catch ex As Exception
                                ErrLog("Find Matching Value", ex.Message)
                            End Try
                        End If
                    Else
                        If RegFind.CaseSensitive Then
                            Try
                                If InStr(Convert.ToString(rkey.GetValue(values(x))), RegFind.Value, CompareMethod.Binary) > 0 Then
                                    RegFind.FindType = "VALUE"
                                    RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                    RegFind.LastHitName = Convert.ToString(rkey.GetValue(values(x)))
                                    GoTo FoundOne
                                End If
                            Catch ex As Exception
                                ErrLog("Find Matching Value", ex.Message)
                            End Try
                        Else
                            Try
                                If InStr(Convert.ToString(rkey.GetValue(values(x))), RegFind.Value, CompareMethod.Text) > 0 Then
                                    ' A match inside the key recorded as LastHit is treated as
                                    ' already seen. Only matches in other keys stop the search
                                    ' here.
                                    If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                                        '   check to see if the last hit is the same as this one if not then restart search here
                                        RegFind.PassLastHit = True
                                    Else
                                        '   this is a hit so tag it and exit
                                        RegFind.FindType = "VALUE"
                                        RegFind.FoundSubKey = SubKey    '   set the subkey where the data was found
                                        RegFind.FoundHKey = HKey        '   set the hk that the data was found on 
                                        ' LastHitName receives the contents, matching the form
                                        ' used by the resumed FindValue branch.
                                        RegFind.LastHitName = Convert.ToString(rkey.GetValue(values(x)))
                                        GoTo FoundOne
                                    End If
                                End If
                            Catch ex As Exception
                                ErrLog("Find Matching Value", ex.Message)
                            End Try
                        End If
                    End If
                End If
            Next x

            subkeys = rkey.GetSubKeyNames
            For x = 0 To subkeys.GetUpperBound(0)
                If RegFind.FindKey Then
                    If RegFind.MatchString Then
                        If RegFind.CaseSensitive Then
                            If StrComp(subkeys(x), RegFind.Value, CompareMethod.Binary) = 0 Then
                                '   check to see if we have a match based on last hit
                                If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                                    RegFind.PassLastHit = True
                                Else
                                    '  this is a hit so tag it and exit
                                    RegFind.FindType = "KEY"
                                    RegFind.SubKey = SubKey & "\" & subkeys(x)
                                    RegFind.HKey = HKey
                                    RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                    GoTo FoundOne
                                End If
                            End If
                        Else
                            If StrComp(subkeys(x), RegFind.Value, CompareMethod.Text) = 0 Then
                                '   check to see if we have a match based on last hit
                                If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                                    RegFind.PassLastHit = True
                                Else
                                    '  this is a hit so tag it and exit
                                    RegFind.FindType = "KEY"
                                    RegFind.SubKey = SubKey & "\" & subkeys(x)
                                    RegFind.HKey = HKey
                                    RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                    GoTo FoundOne
                                End If
                            End If
                        End If
                    Else
                        If RegFind.CaseSensitive Then
                            If InStr(subkeys(x), RegFind.Value, CompareMethod.Binary) > 0 Then
                                If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    RegFind.PassLastHit = True
                                Else
                                    '   this is a hit so tag it and exit
                                    RegFind.FindType = "KEY"
                                    RegFind.SubKey = SubKey & "\" & subkeys(x)
                                    RegFind.HKey = HKey
                                    RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                    GoTo FoundOne
                                End If
                            End If
                        Else
                            If InStr(subkeys(x), RegFind.Value, CompareMethod.Text) > 0 Then
                                If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                                    '   check to see if the last hit is the same as this one if not then restart search here
                                    RegFind.PassLastHit = True
                                Else
                                    '   this is a hit so tag it and exit
                                    RegFind.FindType = "KEY"
                                    RegFind.SubKey = SubKey & "\" & subkeys(x)
                                    RegFind.HKey = HKey
                                    RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the data was found
                                    RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                                    GoTo FoundOne
                                End If
                            End If
                        End If
                        ' In a fresh partial key search, the position fields are updated for each
                        ' visited subkey, except inside the key recorded as LastHit.
                        If StrComp(RegFind.LastHit, "\" & HKey & "\" & SubKey, CompareMethod.Text) = 0 Then
                            RegFind.PassLastHit = True
                        Else
                            RegFind.SubKey = SubKey & "\" & subkeys(x)
                            RegFind.HKey = HKey
                            RegFind.FoundSubKey = SubKey & "\" & subkeys(x)  '   set the subkey where the data was found
                            RegFind.FoundHKey = HKey  '    set the hk that the data was found on
                        End If
                    End If
                End If

                If SubKey = "" Then
                    StartFind(HKey, subkeys(x))
                    If RegFind.Pause Then Exit For
                Else
                    StartFind(HKey, SubKey & "\" & subkeys(x))
                    If RegFind.Pause Then Exit For
                End If
            Next x
        End If
        ' Normal exit after both loops, or after a nested call paused. The key is closed here
        ' because FoundOne is not reached on this path.
        If Not rkey Is Nothing Then
            rkey.Close()
            rkey.Dispose()
            rkey = Nothing
        End If
        ' The result follows Pause, so a match found deeper in the tree still reports True to the
        ' caller.
        If RegFind.Pause Then
            Return True
        Else
            Return False
        End If

FoundOne:
        ' Assigning to the function name sets the return value, which End Function then returns.
        StartFind = True
        If Not rkey Is Nothing Then
            rkey.Close()
            rkey.Dispose()
            rkey = Nothing
        End If
        ' PauseFind is called only when Pause is not already set. The calling frames check
        ' RegFind.Pause after each nested call and stop their loops once it is set, so they unwind
        ' without passing through FoundOne.
        If Not RegFind.Pause Then
            PauseFind()
        End If

    End Function
#End Region

End Class
