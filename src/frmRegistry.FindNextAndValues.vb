' HANDLES THE FIND-NEXT STEP OF THE REGISTRY SEARCH AND THE VALUE EDITS ON THE FORM: DELETE, COPY,
' CUT, PASTE AND RENAME. FINDNEXT RESUMES STARTFIND FROM THE SELECTED TREE NODE OR FROM THE KEY OF
' THE LAST HIT, THEN HIGHLIGHTS THE MATCHING ROW IN THE VALUE LIST. PAUSEFIND STOPS THE SEARCH ON
' A HIT AND RECORDS WHERE TO RESUME, AND FINDNODE WALKS THE TREE TO SELECT THE NODE WHOSE TAG
' MATCHES THE HIT. COPYDETAIL READS THE FOCUSED VALUE INTO THE SHARED REGTMPVALUE RECORD AS TEXT,
' AND PASTEDETAIL AND RENAMEDATANAME WRITE THAT RECORD BACK WITH THE KIND READ AT COPY TIME. COPY,
' PASTE AND RENAME OPEN THE KEY NAMED BY REGFIND.HKEY AND REGFIND.SUBKEY, SO THOSE MUST DESCRIBE
' THE SELECTED KEY BEFORE THEY RUN.
Imports VB = Microsoft.VisualBasic
Imports OpenNETCF.Win32

Partial Public Class frmRegistry
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' SET BY A CUT, CLEARED BY A COPY OR RENAME, AND CHECKED AND RESET BY PASTEDETAIL, WHICH IS
    ''' WHERE THE CUT SOURCE IS REALLY DELETED.
    ''' </summary>
    Dim isCutDetail As Boolean
    ''' <summary>
    ''' NAME OF THE COPIED VALUE, KEPT APART FROM REGTMPVALUE SO THE CUT SOURCE CAN STILL BE DELETED
    ''' AFTER THE PASTE HAS WRITTEN THE COPY.
    ''' </summary>
    Dim CopyDetailName As String
    ''' <summary>
    ''' TREE TAG OF THE KEY THE VALUE WAS COPIED FROM; PASTE COMPARES IT WITH THE TARGET AND DELETES
    ''' FROM IT AFTER A CUT.
    ''' </summary>
    Dim CopyDetailTag As String

    Private Sub PauseFind()
        RegFind.Pause = True
        ' DOUBLE BACKSLASHES ARE COLLAPSED BOTH BEFORE AND AFTER JOINING, SO AN EMPTY OR
        ' SLASH-ENDED PART CANNOT LEAVE "\\" IN THE TAG THAT FINDNODE COMPARES AGAINST NODE TAGS.
        RegFind.FoundSubKey = Replace(RegFind.FoundSubKey, "\\", "\")
        ' EXAMPLE: FOUNDHKEY "HKLM" AND FOUNDSUBKEY "Software\\X" GIVE SUBKEY "Software\X" AND TAG
        ' "\HKLM\Software\X".
        RegFind.FoundTag = "\" & RegFind.FoundHKey & "\" & RegFind.FoundSubKey
        RegFind.FoundTag = Replace(RegFind.FoundTag, "\\", "\")
        ' FINDNEXT TREATS A NON-EMPTY LASTHIT AS A HIT INSIDE A KEY AND RESUMES FROM LASTHKEY
        ' INSTEAD OF FROM THE SELECTED NODE.
        RegFind.LastHit = RegFind.FoundTag       'SET UP SO WE CAN START AGAIN FROM HERE
        RegFind.LastHKey = RegFind.FoundSubKey   'SET UP SO WE CAN START AGAIN FROM HERE
        SelectFoundKey()
    End Sub

    ''' <summary>
    ''' RETURNS THE FIRST CHILD OF NODE WHOSE TEXT EQUALS KEY, IGNORING CASE, AFTER EXPANDING IT;
    ''' RETURNS NOTHING WHEN NO CHILD MATCHES OR NODE HAS NO CHILDREN.
    ''' </summary>
    Private Function ExpandNode(ByVal Node As System.Windows.Forms.TreeNode, ByVal Key As String) As System.Windows.Forms.TreeNode
        Dim lp As Integer
        Dim tmpNode As System.Windows.Forms.TreeNode

        For lp = 0 To Node.Nodes.Count - 1
            If StrComp(Node.Nodes.Item(lp).Text, Key, CompareMethod.Text) = 0 Then
                tmpNode = Node.Nodes.Item(lp)
                tmpNode.Expand()        ' EXPENDING EVENT IS FIRED
                ' DOEVENTS LETS THE HANDLERS QUEUED BY THE EXPAND RUN BEFORE THE CALLER LOOKS AT
                ' THE NEW CHILD NODES.
                Application.DoEvents()  ' ALLOW EXPEND EVENT TO COMPLETE
                Exit For
            End If
        Next lp
        ExpandNode = tmpNode
    End Function

    ''' <summary>
    ''' DEPTH-FIRST WALK UNDER NODE FOR THE NODE WHOSE TAG EQUALS REGFIND.FOUNDTAG EXACTLY, AS BUILT
    ''' BY PAUSEFIND. THE RECURSIVE CALL RETURNS NOTHING, SO A MATCH FOUND DEEPER DOES NOT END THE
    ''' LOOP AT THE LEVEL ABOVE.
    ''' </summary>
    Sub FindNode(ByVal node As System.Windows.Forms.TreeNode, Optional ByVal Key As String = "")
        Dim tmpNode As System.Windows.Forms.TreeNode
        Dim NodeExists As Boolean
        Dim lp As Integer
        Dim lp2 As Integer
        Dim c As Integer

        ' CHECK IF TAG MATCHES THE ONE FOUND IN REGFIND
        For lp = 0 To node.Nodes.Count - 1
            If CType(node.Nodes.Item(lp).Tag, String) = RegFind.FoundTag Then
                ' EACH ANCESTOR IS EXPANDED FIRST SO THE SELECTED NODE IS VISIBLE; LOADKEYDETAILS
                ' THEN FILLS THE VALUE LIST THAT THE LOOP BELOW SEARCHES.
                ExpandSelectedTree(node.Nodes.Item(lp))
                tvwReg.SelectedNode = node.Nodes.Item(lp)
                tvwReg.Refresh()
                LoadKeyDetails()

                ' CHECK EACH OF THE ITEMS IN LISTVIEW TO SEE IF DATA NAME IS THERE
                If RegFind.FoundDataName <> "" Then     ' WE MUST HIGHLIGHT VALUE NAME
                    ' LP2 COUNTS FROM 1, SO THE LIST INDEX IS LP2 - 1. THE NAME MATCH IGNORES CASE
                    ' AND THE LOOP KEEPS GOING AFTER A MATCH.
                    For lp2 = 1 To lvwReg.Items.Count
                        If StrComp(RegFind.FoundDataName, lvwReg.Items.Item(lp2 - 1).Text, CompareMethod.Text) = 0 Then
                            lvwReg.Items.Item(lp2 - 1).Focused = True
                        End If
                    Next lp2

                End If
                Exit For
            Else
                ' ONLY NON-MATCHING CHILDREN ARE SEARCHED INTO; THE CHILDREN OF A MATCHING NODE
                ' ARE NOT VISITED.
                FindNode(node.Nodes.Item(lp))
            End If
        Next lp
    End Sub

    Private Sub ExpandSelectedTree(ByVal node As System.Windows.Forms.TreeNode)
        ' RECURSES UP THROUGH PARENT UNTIL THE ROOT, EXPANDING THE NODE ITSELF AND EVERY ANCESTOR.
        node.Expand()
        If Not node.Parent Is Nothing Then
            ExpandSelectedTree(node.Parent)
        End If
    End Sub

    Sub FindNext()
        Dim hitfound As Boolean
        Dim Node As System.Windows.Forms.TreeNode
        Dim SubKey As String
        Dim lp As Integer
        Dim FromKey As String

        ' EVERY PATH BELOW READS THE SELECTED NODE'S TAG, SO NOTHING IS DONE WITHOUT A SELECTION.
        If tvwReg.SelectedNode Is Nothing Then Exit Sub

        ' CHECK IF LAST HIT TYPE WAS A KEY (OR DATA WAS FOUND IN KEY)
        If RegFind.LastHit = "" Then
            ' NO PENDING HIT INSIDE A KEY: THE SEARCH STARTS FROM THE SELECTED NODE, WITH ITS TAG
            ' SPLIT BY TRIMHKEY AND GETSUBKEY.
            Node = tvwReg.SelectedNode
            SubKey = TrimHKey(CType(Node.Tag, String))
            FromKey = GetSubKey(CType(Node.Tag, String))
        Else            ' FIND WAS DONE IN THE VALUE CONTENT WINDOW
            ' LASTHKEY WAS SET BY PAUSEFIND TO THE SUBKEY OF THE HIT, SO THE SEARCH RESUMES AT
            ' THAT KEY WITH NO FROMKEY.
            SubKey = RegFind.LastHKey
            FromKey = ""
        End If

        ' WHEN THE TWO PARTS COMPARE EQUAL, IGNORING CASE, FROMKEY IS DROPPED AND STARTFIND
        ' RECEIVES ONLY SUBKEY.
        If StrComp(SubKey, FromKey, CompareMethod.Text) = 0 Then        ' BOTH SAME - IE KEY THAT CONTAINED THE VALUE
            FromKey = ""
        End If

        ' PAUSE IS EXPECTED TO BE SET TRUE DURING THE SEARCH, AS PAUSEFIND DOES ON A HIT; IT IS
        ' READ AFTERWARDS TO TELL A HIT FROM A FULL PASS WITH NONE.
        RegFind.Pause = False                   ' ASSUME SEARCH IS UNPAUSED
        RegFind.PassLastHit = False
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        If RegFind.LastHit = "" Then                ' IE KEY NAME WAS LAST HIT IN TREE
            ' STARTFIND RETURNS TRUE ON A HIT. ON FALSE THE USER MAY RESTART FROM THE TOP, WITH
            ' LASTHIT CLEARED SO THE RESTART DOES NOT RESUME INSIDE A KEY.
            If Not StartFind(SubKey, FromKey) Then
                If MsgBox("Finished searching through the registry." & vbNewLine & vbNewLine & "Do you want to start searching again from beginning?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    hitfound = False
                    RegFind.LastHit = ""
                    ' THE UNTIL TEST RUNS STARTFIND BEFORE EACH PASS, SO THE PROMPT INSIDE SHOWS
                    ' ONLY AFTER A FULL SEARCH WITHOUT A HIT. HITFOUND IS SET ONLY BY A NO ANSWER,
                    ' SO IT ENDS THE LOOP WITHOUT A HIT.
                    Do Until hitfound = True OrElse (StartFind("", "") = True)    ' RETURN TRUE IF HIT FOUND
                        If MsgBox("Finished searching through the registry." & vbNewLine & vbNewLine & "Do you want to start searching again from beginning?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            hitfound = True
                        End If
                    Loop
                End If
            End If
        Else            ' IE KEY VALUE CONTENT WAS LAST HIT
            ' SAME RESTART LOGIC AS ABOVE, BUT THE FIRST CALL ALSO PASSES EMPTY KEYS BECAUSE THE
            ' RESUME POINT COMES FROM REGFIND, NOT FROM THE TREE.
            If Not StartFind("", "") Then
                If MsgBox("Finished searching through the registry." & vbNewLine & vbNewLine & "Do you want to start searching again from beginning?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    hitfound = False
                    RegFind.LastHit = ""
                    Do Until hitfound = True OrElse (StartFind("", "") = True)    ' RETURN TRUE IF HIT FOUND
                        If MsgBox("Finished searching through the registry." & vbNewLine & vbNewLine & "Do you want to start searching again from beginning?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            hitfound = True
                        End If
                    Loop
                End If
            End If
        End If

        ' A SEARCH WITH NO HIT PUTS REGFIND BACK ON THE SELECTED KEY, AS SELECTING IT DOES.
        If Not RegFind.Pause Then
            ' SPLITS THE SELECTED NODE'S TAG THE SAME WAY AS THE START OF A SEARCH, SO A LATER
            ' COPY, PASTE OR DELETE USES THE SELECTED KEY.
            RegFind.HKey = TrimHKey(CStr(tvwReg.SelectedNode.Tag))
            RegFind.SubKey = GetSubKey(CStr(tvwReg.SelectedNode.Tag))
            RegFind.FoundTag = CStr(tvwReg.SelectedNode.Tag)
        End If

        ' FINDTYPE PICKS THE COLUMN TO HIGHLIGHT: THE NAME FOR DATA AND SUBITEMS(1) FOR VALUE. WITH
        ' MATCHSTRING THE WHOLE TEXT IS COMPARED; A PART SEARCH OF VALUE DATA LOOKS FOR THE TEXT IN IT.
        ' CASESENSITIVE CHANGES ONLY THE COMPARE METHOD.
        Select Case RegFind.FindType
            Case "KEY"
                ' A KEY HIT IS SHOWN BY THE TREE SELECTION ALONE, SO NO LIST ROW IS MARKED.
                RegFind.LastHitType = "KEY"
            Case "DATA"
                RegFind.LastHitType = "DATA"
                ' ALL FOUR BRANCHES NEED THE WHOLE NAME TO EQUAL LASTHITNAME; ONLY CASE
                ' SENSITIVITY CHANGES. EXAMPLE: "Path" AGAINST "PATH" FAILS WITH BINARY COMPARE
                ' AND MATCHES WITH TEXT COMPARE. ONLY THE FIRST MATCHING ROW IS SELECTED.
                For lp = 0 To lvwReg.Items.Count - 1
                    If RegFind.FindData Then
                        If RegFind.MatchString Then
                            If RegFind.CaseSensitive Then
                                If StrComp(RegFind.LastHitName, lvwReg.Items.Item(lp).Text, CompareMethod.Binary) = 0 Then
                                    lvwReg.Items.Item(lp).Focused = True
                                    lvwReg.Items.Item(lp).Selected = True
                                    Exit For
                                End If
                            Else
                                If StrComp(RegFind.LastHitName, lvwReg.Items.Item(lp).Text, CompareMethod.Text) = 0 Then
                                    lvwReg.Items.Item(lp).Focused = True
                                    lvwReg.Items.Item(lp).Selected = True
                                    Exit For
                                End If
                            End If
                        Else
                            If RegFind.CaseSensitive Then
                                If StrComp(RegFind.LastHitName, lvwReg.Items.Item(lp).Text, CompareMethod.Binary) = 0 Then
                                    lvwReg.Items.Item(lp).Focused = True
                                    lvwReg.Items.Item(lp).Selected = True
                                    Exit For
                                End If
                            Else        ' NOT MATCH STRING, NOT CASE SENSITIVE, JUST LOOK FOR PART
                                If StrComp(RegFind.LastHitName, lvwReg.Items.Item(lp).Text, CompareMethod.Text) = 0 Then
                                    lvwReg.Items.Item(lp).Focused = True
                                    lvwReg.Items.Item(lp).Selected = True
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next lp

            Case "VALUE"
                RegFind.LastHitType = "VALUE"
                ' LASTHITVALUE KEEPS THE SEARCHED TEXT. SUBITEMS(1) IS THE DATA COLUMN, SO EVERY
                ' ROW MUST HAVE AT LEAST TWO COLUMNS.
                RegFind.LastHitValue = RegFind.Value
                For lp = 0 To lvwReg.Items.Count - 1
                    If RegFind.FindValue Then
                        If RegFind.MatchString Then
                            If RegFind.CaseSensitive Then
                                If StrComp(RegFind.Value, lvwReg.Items.Item(lp).SubItems(1).Text, CompareMethod.Binary) = 0 Then
                                    lvwReg.Items.Item(lp).Focused = True
                                    lvwReg.Items.Item(lp).Selected = True
                                    Exit For
                                End If
                            Else
                                If StrComp(RegFind.Value, lvwReg.Items.Item(lp).SubItems(1).Text, CompareMethod.Text) = 0 Then
                                    lvwReg.Items.Item(lp).Focused = True
                                    lvwReg.Items.Item(lp).Selected = True
                                    Exit For
                                End If
                            End If
                        Else
                            If RegFind.CaseSensitive Then
                                ' INSTR RETURNS THE 1-BASED POSITION OR 0. EXAMPLE: "dll" IN
                                ' "C:\x.DLL" GIVES 6 WITH TEXT COMPARE AND 0 WITH BINARY COMPARE.
                                If InStr(lvwReg.Items.Item(lp).SubItems(1).Text, RegFind.Value, CompareMethod.Binary) > 0 Then
                                    lvwReg.Items.Item(lp).Focused = True
                                    lvwReg.Items.Item(lp).Selected = True
                                    Exit For
                                End If
                            Else
                                If InStr(lvwReg.Items.Item(lp).SubItems(1).Text, RegFind.Value, CompareMethod.Text) > 0 Then
                                    lvwReg.Items.Item(lp).Focused = True
                                    lvwReg.Items.Item(lp).Selected = True
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Next lp
        End Select
        Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub mnuItmModify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuItmModify.Click
        EditDetails()
    End Sub

    Private Sub mnuItmDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuItmDelete.Click
        ' WHEN POPUPDEMOMESSAGE RETURNS TRUE THE DELETE IS SKIPPED.
        If PopupDemoMessage(False) Then
            Exit Sub
        End If

        If lvwReg.FocusedItem Is Nothing Then Exit Sub
        If MsgBox("Delete selected value?", MsgBoxStyle.YesNo + MsgBoxStyle.Exclamation) = MsgBoxResult.No Then Exit Sub
        ' THE KEY PATH IS REGFIND.FOUNDTAG, WHICH FINDNEXT RESETS TO THE SELECTED NODE'S TAG WHEN
        ' A SEARCH ENDS WITHOUT A HIT. REFRESHNODE THEN RELOADS THE LIST.
        DeleteDetail(RegFind.FoundTag, lvwReg.FocusedItem.Text)
        RefreshNode()
    End Sub

    Private Sub ClearCopyDetail()
        ' AN EMPTY NAME MAKES PASTEDETAIL WRITE NOTHING, SO THIS ENDS ANY PENDING PASTE.
        RegTmpValue.Data = ""
        RegTmpValue.Name = ""
        RegTmpValue.DataType = RegistryValueKind.String
    End Sub

    ''' <summary>
    ''' NEEDS A FOCUSED LIST ITEM AND A SELECTED TREE NODE, BOTH READ WITHOUT CHECKS. THE LIST TEXT
    ''' IS STORED FIRST AND IS REPLACED BY A FRESH READ FROM THE REGISTRY ONLY IF THE KEY OPENS.
    ''' </summary>
    Private Sub CopyDetail()
        Dim BData() As Byte
        Dim SMSData() As String
        Dim StrData As String
        Dim RegK As RegistryKey
        Dim DWordValue As Integer
        Dim idx As Integer

        ' A COPY STARTED AFTER A CUT TURNS THE PENDING CUT INTO A PLAIN COPY, SO THE NEXT PASTE
        ' WILL NOT DELETE THE SOURCE.
        isCutDetail = False     ' IF USING COPY THEN RESET ANY CUT ETC

        With RegTmpValue
            .Name = lvwReg.FocusedItem.Text
            .Data = lvwReg.FocusedItem.SubItems(1).Text
        End With
        CopyDetailTag = tvwReg.SelectedNode.Tag
        CopyDetailName = lvwReg.FocusedItem.Text    ' NEED TO ALSO STORE FOR DELETE IF USED CUT + PASTE

        ' LOAD KEY AND CHECK ITS DATATYPE AND STORE IN REGTMPVALUE
        Select Case RegFind.HKey
            ' ONLY THESE FOUR ROOT NAMES ARE OPENED; ANY OTHER LEAVES REGK AS NOTHING, SO DATA
            ' STAYS AS THE LIST TEXT AND DATATYPE KEEPS ITS EARLIER VALUE.
            Case "HKCR"
                RegK = Registry.ClassesRoot.OpenSubKey(RegFind.SubKey)
            Case "HKCU"
                RegK = Registry.CurrentUser.OpenSubKey(RegFind.SubKey)
            Case "HKLM"
                RegK = Registry.LocalMachine.OpenSubKey(RegFind.SubKey)
            Case "HKU"
                RegK = Registry.Users.OpenSubKey(RegFind.SubKey)
        End Select

        If Not RegK Is Nothing Then
            RegTmpValue.DataType = RegK.GetValueKind(RegTmpValue.Name)
            ' THE KIND IS MATCHED BY ITS UPPERCASE ENUM NAME; A KIND NOT LISTED LEAVES STRDATA AS
            ' NOTHING, WHICH IS THEN STORED AS DATA.
            Select Case RegTmpValue.DataType.ToString.ToUpper
                Case "BINARY"
                    BData = CType(RegK.GetValue(RegTmpValue.Name), Byte())
                    StrData = ByteArrayToString(BData)
                Case "DWORD"
                    DWordValue = CType(RegK.GetValue(RegTmpValue.Name), Integer)
                    ' A DWORD IS KEPT AS EIGHT HEX DIGITS, WHICH PASTE TURNS BACK WITH HEXTODEC.
                    ' EXAMPLE: 255 GIVES "000000FF" AND -1 GIVES "FFFFFFFF".
                    StrData = DWordValue.ToString("X8")
                Case "EXPANDSTRING"
                    StrData = CType(RegK.GetValue(RegTmpValue.Name), String)
                Case "MULTISTRING"
                    SMSData = CType(RegK.GetValue(RegTmpValue.Name), String())
                    StrData = ""
                    ' EACH STRING IS FOLLOWED BY VBCRLF, SO {"a","b"} BECOMES "a" CRLF "b" CRLF,
                    ' INCLUDING A TRAILING ONE.
                    For idx = 0 To SMSData.GetUpperBound(0)
                        StrData = StrData & SMSData(idx) & vbCrLf
                    Next idx
                    ' THE JOINED TEXT IS PASSED THROUGH STRINGTOBYTEARRAY AND BYTEARRAYTOSTRING SO
                    ' IT IS STORED IN THE SAME FORM AS BINARY DATA; PASTE READS IT BACK WITH
                    ' SIMPLESTRINGTOBYTEARRAY AND SIMPLEBYTEARRAYTOMS.
                    BData = StringToByteArray(StrData)
                    StrData = ByteArrayToString(BData)
                Case "STRING"
                    StrData = CType(RegK.GetValue(RegTmpValue.Name), String)
                Case "UNKNOWN"
                    StrData = CType(RegK.GetValue(RegTmpValue.Name), String)
            End Select
            RegTmpValue.Data = StrData
            RegK.Close()
            RegK.Dispose()
        End If

    End Sub

    Private Sub mnuItmCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuItmCopy.Click
        If PopupDemoMessage(False) Then
            Exit Sub
        End If

        ' COPYDETAIL READS THE FOCUSED ITEM WITHOUT CHECKING IT, SO AN EMPTY LIST OR NO FOCUS ENDS
        ' HERE.
        If lvwReg.Items.Count = 0 Then Exit Sub
        If lvwReg.FocusedItem Is Nothing Then Exit Sub
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        CopyDetail()
        Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub mnuItmPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuItmPaste.Click
        If PopupDemoMessage(False) Then
            Exit Sub
        End If

        ' PASTEDETAIL ALREADY REFRESHES AFTER A WRITE; THIS SECOND REFRESH ALSO RUNS AFTER A CUT
        ' DELETE OR AN ABORTED PASTE.
        PasteDetail()
        RefreshNode()
    End Sub

    Private Sub DeleteDetail(ByVal Keys As String, ByVal Name As String)
        Dim StrKeys As String
        Dim SubKey As String
        Dim RegK As RegistryKey

        If PopupDemoMessage(False) Then
            Exit Sub
        End If

        ' KEYS IS A TREE TAG; TRIMHKEY GIVES THE ROOT NAME MATCHED BELOW AND GETSUBKEY THE PATH
        ' OPENED UNDER IT FOR WRITING. AN EMPTY TAG DELETES NOTHING.
        If Keys = "" Then Exit Sub
        StrKeys = TrimHKey(Keys)
        SubKey = GetSubKey(Keys)
        ' ONLY WINAPIEXCEPTION IS CAUGHT AND LOGGED; ANY OTHER EXCEPTION FROM DELETEVALUE GOES TO
        ' THE CALLER. A ROOT OR KEY THAT DOES NOT OPEN IS SKIPPED WITHOUT A MESSAGE.
        Try
            Select Case StrKeys
                Case "HKCR"
                    RegK = Registry.ClassesRoot.OpenSubKey(SubKey, True)
                    If Not RegK Is Nothing Then
                        RegK.DeleteValue(Name)
                    End If
                Case "HKCU"
                    RegK = Registry.CurrentUser.OpenSubKey(SubKey, True)
                    If Not RegK Is Nothing Then
                        RegK.DeleteValue(Name)
                    End If
                Case "HKLM"
                    RegK = Registry.LocalMachine.OpenSubKey(SubKey, True)
                    If Not RegK Is Nothing Then
                        RegK.DeleteValue(Name)
                    End If
                Case "HKU"
                    RegK = Registry.Users.OpenSubKey(SubKey, True)
                    If Not RegK Is Nothing Then
                        RegK.DeleteValue(Name)
                    End If
            End Select
            If Not RegK Is Nothing Then
                RegK.Close()
                RegK.Dispose()
                RegK = Nothing
            End If
        Catch ex As WinAPIException
            If Not RegK Is Nothing Then RegK.Close()
            ErrLog("DeleteDetail", ex.Message)
            MsgBox("Error deleting value.")
        End Try
    End Sub

    Private Sub mnuItmCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuItmCut.Click
        ' CUT DELETES NOTHING NOW: COPYDETAIL STORES THE VALUE AND CLEARS THE FLAG, SO THE FLAG
        ' MUST BE SET AFTER IT.
        If lvwReg.Items.Count = 0 Then Exit Sub
        If lvwReg.FocusedItem Is Nothing Then Exit Sub
        CopyDetail()
        isCutDetail = True       ' CHECK FOR THIS IN PASTE
        ' DELETE DETAILS ON PASTE AS REQUIRED
    End Sub

    Private Sub CutTree()
        ' THE NODE MUST HAVE BOTH A PARENT AND A GRANDPARENT; A ROOT NODE OR A DIRECT CHILD OF A
        ' ROOT GETS THE SAME REFUSAL.
        If tvwReg.SelectedNode Is Nothing Then Exit Sub
        If Not tvwReg.SelectedNode.Parent Is Nothing Then       ' CANNOT REMOVE TOP LEVEL
            If tvwReg.SelectedNode.Parent.Parent Is Nothing Then
                MsgBox("Cannot remove top level key", MsgBoxStyle.Critical)
                Exit Sub
            End If
        Else
            MsgBox("Cannot remove top level key", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' THE CUT FLAG IS SET ONLY AFTER INITIALIZECOPYTREE HAS RUN.
        InitializeCopyTree()

        ' SET TYPE OF CUT
        isCutTree = True        ' WE CUT TREE - INITIALIZECOPYTREE
    End Sub

    Private Sub PasteDetail()
        Dim RegK As RegistryKey
        Dim BData() As Byte
        Dim val As String
        Dim idx As Integer
        Dim SMSData() As String

        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        ' CUTTING AND PASTING INTO THE SAME KEY WOULD WRITE THE VALUE AND THEN DELETE IT BY THE
        ' SAME NAME, SO THAT CASE STOPS HERE. THE TAG IS READ ONLY WHEN A CUT IS PENDING.
        If isCutDetail = True AndAlso StrComp(CopyDetailTag, tvwReg.SelectedNode.Tag, CompareMethod.Text) = 0 Then
            MsgBox("Cannot cut-paste same location.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            Cursor.Current = System.Windows.Forms.Cursors.Default
            Exit Sub
        End If

        ' THE TARGET IS THE KEY IN REGFIND, OPENED FOR WRITING; ANY OTHER ROOT NAME LEAVES REGK AS
        ' NOTHING AND NOTHING IS WRITTEN.
        Select Case RegFind.HKey
            Case "HKCR"
                RegK = Registry.ClassesRoot.OpenSubKey(RegFind.SubKey, True)
            Case "HKCU"
                RegK = Registry.CurrentUser.OpenSubKey(RegFind.SubKey, True)
            Case "HKLM"
                RegK = Registry.LocalMachine.OpenSubKey(RegFind.SubKey, True)
            Case "HKU"
                RegK = Registry.Users.OpenSubKey(RegFind.SubKey, True)
        End Select

        If Not RegK Is Nothing Then

            ' AN EMPTY OR MISSING NAME MEANS NOTHING WAS COPIED, OR CLEARCOPYDETAIL HAS RUN.
            If Not RegTmpValue.Name Is Nothing AndAlso RegTmpValue.Name <> "" Then      ' WE CAN CONTINUE, THERE SHOULD BE A VALUE HELD IN RECORD

                ' A SAME-NAMED ROW, IGNORING CASE, ASKS FOR CONFIRMATION; NO CLOSES THE KEY AND
                ' LEAVES BOTH THE TARGET AND ANY CUT SOURCE AS THEY ARE.
                For idx = 0 To lvwReg.Items.Count - 1
                    If StrComp(lvwReg.Items(idx).Text, RegTmpValue.Name, CompareMethod.Text) = 0 Then       ' ONLY COPY IF THERE IS NO CONFLICT
                        If MsgBox("Do you want to replace " & RegTmpValue.Name & " with new value?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            RegK.Close()
                            RegK.Dispose()
                            RegK = Nothing
                            Cursor.Current = System.Windows.Forms.Cursors.Default
                            Exit Sub
                        End If
                    End If
                Next idx

                ' EACH KIND UNDOES THE TEXT FORM MADE BY COPYDETAIL: HEX BACK TO A DWORD,
                ' CRLF-SEPARATED TEXT BACK TO A STRING ARRAY, BYTE TEXT BACK TO BYTES.
                val = RegTmpValue.DataType.ToString.ToUpper
                Select Case val
                    Case "BINARY"
                        BData = SimpleStringToByteArray(RegTmpValue.Data)
                        RegK.SetValue(RegTmpValue.Name, BData, RegistryValueKind.Binary)
                    Case "DWORD"
                        RegK.SetValue(RegTmpValue.Name, HexToDec(RegTmpValue.Data), RegistryValueKind.DWord)
                    Case "STRING"
                        ' NO KIND IS PASSED HERE, SO THE LIBRARY PICKS IT FROM THE STRING
                        ' ARGUMENT.
                        RegK.SetValue(RegTmpValue.Name, RegTmpValue.Data)
                    Case "MULTISTRING"
                        BData = SimpleStringToByteArray(RegTmpValue.Data)
                        SMSData = SimpleByteArrayToMS(BData)
                        RegK.SetValue(RegTmpValue.Name, SMSData, RegistryValueKind.MultiString)
                    Case "EXPANDSTRING"
                        RegK.SetValue(RegTmpValue.Name, RegTmpValue.Data, RegistryValueKind.ExpandString)
                    Case "UNKNOWN"
                        RegK.SetValue(RegTmpValue.Name, RegTmpValue.Data, RegistryValueKind.Unknown)
                End Select

                RefreshNode()
            End If

        End If

        If Not RegK Is Nothing Then
            RegK.Close()
            RegK.Dispose()
            RegK = Nothing
        End If

        ' AFTER A CUT THE SOURCE IS DELETED USING THE TAG AND NAME SAVED AT CUT TIME; RESETTING
        ' THE FLAG MAKES A SECOND PASTE OF THE SAME DATA A PLAIN COPY.
        If isCutDetail = True Then
            DeleteDetail(CopyDetailTag, CopyDetailName)
            isCutDetail = False     ' NOW RESET TO FALSE
        End If
        Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub tvwReg_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim MouseXpos As System.Drawing.Point
        MouseXpos.X = e.X
        MouseXpos.Y = e.Y
    End Sub

    Private Sub DeletePreviousCopiedDetail()
        Dim RegK As RegistryKey

        ' DELETES COPYDETAILNAME FROM THE KEY IN REGFIND, NOT FROM COPYDETAILTAG, SO REGFIND MUST
        ' STILL DESCRIBE THE SOURCE KEY WHEN THIS RUNS.
        If lvwReg.FocusedItem Is Nothing Then Exit Sub

        Try
            ' WINAPIEXCEPTION IS LOGGED AND SHOWN; UNLIKE DELETEDETAIL, THE KEY IS NOT CLOSED IN
            ' THE CATCH.
            Select Case RegFind.HKey
                Case "HKCR"
                    RegK = Registry.ClassesRoot.OpenSubKey(RegFind.SubKey, True)
                    If Not RegK Is Nothing Then
                        RegK.DeleteValue(CopyDetailName)
                    End If
                Case "HKCU"
                    RegK = Registry.CurrentUser.OpenSubKey(RegFind.SubKey, True)
                    If Not RegK Is Nothing Then
                        RegK.DeleteValue(CopyDetailName)
                    End If
                Case "HKLM"
                    RegK = Registry.LocalMachine.OpenSubKey(RegFind.SubKey, True)
                    If Not RegK Is Nothing Then
                        RegK.DeleteValue(CopyDetailName)
                    End If
                Case "HKU"
                    RegK = Registry.Users.OpenSubKey(RegFind.SubKey, True)
                    If Not RegK Is Nothing Then
                        RegK.DeleteValue(CopyDetailName)
                    End If
            End Select
            If Not RegK Is Nothing Then
                RegK.Close()
                RegK.Dispose()
                RegK = Nothing
            End If
        Catch ex As WinAPIException
            ErrLog("DeleteDetail", ex.Message)
            MsgBox("Error deleting value.")
        End Try

    End Sub

    Private Sub RenameDataName()
        Dim RegK As RegistryKey
        Dim val As String
        Dim idx As Integer
        Dim BData() As Byte
        Dim SMSData() As String

        ' COPYDETAIL ALSO CLEARS ANY PENDING CUT, AND CLEARCOPYDETAIL AT THE END EMPTIES
        ' REGTMPVALUE, SO A RENAME DROPS ANY EARLIER COPY.
        CopyDetail()                        ' WE STORE THE VALUE TEMPORARILY IN REGTMPVALUE

        ' THEN WE CHANGE IT HERE AS A RENAME
        RegModify.Name = "Value Name"
        ' THE EDIT DIALOG STARTS WITH THE CURRENT NAME IN REGMODIFY.VALUE; WHATEVER VALUE HOLDS
        ' WHEN THE DIALOG CLOSES IS USED AS THE NEW NAME.
        RegModify.Value = lvwReg.FocusedItem.Text
        CopyDetailName = lvwReg.FocusedItem.Text    ' NEED TO ALSO STORE FOR DELETE IF USED CUT + PASTE

        ' LOAD FRMEDIT IS MODAL SO WE DROP DOWN THE SCREEN

        modMain.frmEdit.Top = CInt((Me.Height / 2) - modMain.frmEdit.Height)
        ' TOP IS HALF THE FORM HEIGHT MINUS THE DIALOG HEIGHT: A 320-HIGH FORM AND A 100-HIGH
        ' DIALOG GIVE TOP 60. SHOWDIALOG BLOCKS UNTIL THE DIALOG CLOSES.
        modMain.frmEdit.ShowDialog()

        ' WHEN WRITING VALUE WE DELETE THE VALUE WITH THE OLD NAME


        ' THEN WE ADD THE NEW VALUE (DATA IS STILL STORE IN REGTMPVALUE)
        Select Case RegFind.HKey
            ' THE KEY IS OPENED FOR WRITING FROM REGFIND, THE SAME KEY COPYDETAIL READ THE VALUE
            ' FROM.
            Case "HKCR"
                RegK = Registry.ClassesRoot.OpenSubKey(RegFind.SubKey, True)
            Case "HKCU"
                RegK = Registry.CurrentUser.OpenSubKey(RegFind.SubKey, True)
            Case "HKLM"
                RegK = Registry.LocalMachine.OpenSubKey(RegFind.SubKey, True)
            Case "HKU"
                RegK = Registry.Users.OpenSubKey(RegFind.SubKey, True)
        End Select

        If Not RegK Is Nothing Then
            ' THE OLD NAME IS DELETED BEFORE THE DATA IS WRITTEN UNDER THE NEW NAME; IF THE NAME
            ' IS UNCHANGED THE VALUE IS SIMPLY WRITTEN BACK WITH THE SAME DATA.
            RegK.DeleteValue(RegTmpValue.Name)      ' DELETE OLD NAMED VALUE

            ' THE WRITE USES THE SAME KIND-BY-KIND CONVERSIONS AS PASTEDETAIL, BUT UNDER
            ' REGMODIFY.VALUE INSTEAD OF THE OLD NAME.
            If Not RegTmpValue.Name Is Nothing AndAlso RegTmpValue.Name <> "" Then

                val = RegTmpValue.DataType.ToString.ToUpper
                Select Case val
                    Case "BINARY"
                        BData = SimpleStringToByteArray(RegTmpValue.Data)
                        RegK.SetValue(RegModify.Value, BData, RegistryValueKind.Binary)
                    Case "DWORD"
                        RegK.SetValue(RegModify.Value, HexToDec(RegTmpValue.Data), RegistryValueKind.DWord)
                    Case "STRING"
                        RegK.SetValue(RegModify.Value, RegTmpValue.Data)
                    Case "MULTISTRING"
                        BData = SimpleStringToByteArray(RegTmpValue.Data)
                        SMSData = SimpleByteArrayToMS(BData)
                        RegK.SetValue(RegModify.Value, SMSData, RegistryValueKind.MultiString)
                    Case "EXPANDSTRING"
                        RegK.SetValue(RegModify.Value, RegTmpValue.Data, RegistryValueKind.ExpandString)
                    Case "UNKNOWN"
                        RegK.SetValue(RegModify.Value, RegTmpValue.Data, RegistryValueKind.Unknown)
                End Select

                RefreshNode()

            End If

        End If
        If Not RegK Is Nothing Then
            RegK.Close()
            RegK.Dispose()
            RegK = Nothing
        End If

        ' CLEARING THE RECORD MEANS A LATER PASTE HAS NOTHING TO WRITE UNTIL A NEW COPY OR CUT.
        ClearCopyDetail()
    End Sub
End Class
