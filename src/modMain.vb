Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices
Imports OpenNETCF.Win32
Imports System.Text

''' <summary>
''' Holds the application's startup, its shared forms and search state, the trial and licence
''' checks, the .reg file association and small registry helpers. Main sets AppPath, rewrites the
''' .reg association, decides IsDemo and IsDemoExpired from the stored licence and trial dates,
''' records this run, keeps a single command-line argument in ImportFile and runs frmRegistry. The
''' trial state (IsDemo, IsDemoExpired, RunningDays) must be set by CheckRegistrationCode before
''' PopupDemoMessage reads it. RegFind is shared with frmRegistry: OpenKey fills its found tag and
''' raises isFind around the call to SelectFoundKey.
''' </summary>
Module modMain
    ''' <summary>
    ''' Windows CE input-panel call from coredll; pass SIPF_ON to show the soft keyboard and
    ''' SIPF_OFF to hide it.
    ''' </summary>
    Declare Function SipShowIM Lib "coredll.dll" (ByVal dwFlag As Integer) As Integer
    'add cedes define
    Public Const VERSION = "1.3"

    Public Const SIPF_OFF = &H0
    Public Const SIPF_ON = &H1

    'to be compatible with RegEditCE
    Public Const REGPATH = "SOFTWARE\QuavoVex\RegistryEditor"
    ''' <summary>
    ''' Key under HKEY_CURRENT_USER where the trial keeps its "Inst" (first run), "LR" (last run)
    ''' and "Version" values.
    ''' </summary>
    Public Const DEMO_REG_PATH = "SOFTWARE\bw"

    Public Const DemoMessage = "You are currently running evaluation copy of QuavoVex's Registry Editor." & vbCrLf & _
                                    vbCrLf & _
                                    "If you find this program useful, please support us by purchasing it."
    Public IsLicensed As Boolean
    Public AppPath As String
    ''' <summary>
    ''' Length of the trial in days; DemoExpired compares RunningDays against it and
    ''' PopupDemoMessage subtracts RunningDays from it.
    ''' </summary>
    Public TotalDays As Long = 7
    ''' <summary>
    ''' These form references stay Nothing until other code assigns them, which is why CloseForms
    ''' checks each before closing.
    ''' </summary>
    Public frmRegEdit As frmRegEdit
    Public frmFind As frmFind
    Public frmFav As frmFav
    Public frmAbout As frmAbout
    Public frmLicense As frmLicense
    '------------------------------------------------
    Public frmRegistry As New frmRegistry
    Public frmEdit As New frmEdit
    'old
    Public Structure RegValueStructure
        Dim Name As String
        Dim Data As String
        Dim DataType As RegistryValueKind
    End Structure

    Public Structure FindStructure
        Dim Value As String
        Dim FindKey As Boolean
        Dim FindValue As Boolean
        Dim FindData As Boolean
        Dim MatchString As Boolean
        Dim CaseSensitive As Boolean
        Dim HKey As String
        Dim SubKey As String
        Dim Pause As Boolean
        Dim SelectedValue As String
        Dim FoundHKey As String
        Dim FoundSubKey As String
        Dim FoundDataName As String
        Dim FoundType As RegistryValueKind
        Dim FoundTag As String
        Dim LastPath As String
        Dim FindType As String
        Dim isFind As Boolean
        Dim PassLastHit As Boolean
        Dim PassLastHitName As Boolean
        Dim PassLastHitValue As Boolean
        Dim LastHitType As String
        Dim LastHit As String
        Dim LastHitName As String
        Dim LastHitValue As String
        Dim LastHKey As String
    End Structure

    Public Structure RegModifyValue
        Dim Name As String
        Dim Value As String
        Dim Base As String
    End Structure

    Public RegTmpValue As RegValueStructure
    ''' <summary>
    ''' Shared search state between the find code and the main form; OpenKey writes FoundTag and
    ''' isFind here.
    ''' </summary>
    Public RegFind As FindStructure
    Public RegModify As RegModifyValue
    Private LogPath As String = "\RegEdit.log"
    '------------------------------------------------

    Public Const R4Header = "REGEDIT4"
    ''' <summary>
    ''' First line of a .reg file in the newer format; R4Header is the older one.
    ''' </summary>
    Public Const R5Header = "Windows Registry Editor Version 5.00"
    ''' <summary>
    ''' In .reg text "@" names a key's default value.
    ''' </summary>
    Public Const DefaultName = "@"
    Public Const DefaultDword = "dword:"
    Public Const DefaultHex = "hex:"
    ''' <summary>
    ''' Binary values are written with the same "hex:" prefix as DefaultHex.
    ''' </summary>
    Public Const DefaultBinary = "hex:"

    Public RunningDays As Long
    Public IsDemo As Boolean
    Public IsDemoExpired As Boolean
    Public ImportFile As String

    Sub main(ByVal commandLineArgs() As String)
        'set app path
        AppPath = AppLocation()

        ' Set the default .reg file association.
        SetFileAssociation()
        ' Check License
        CheckRegistrationCode()

        ' Runs after CheckRegistrationCode so DemoExpired sees the previous run's "LR" before it
        ' is overwritten with today.
        Call SetLastRun()
        ImportFile = ""
        ' UBound is 0 only when exactly one argument was given; with none it is -1, and with two
        ' or more all are ignored and ImportFile stays empty.
        If UBound(commandLineArgs) = 0 Then
            ImportFile = commandLineArgs(0)
        End If
        Application.Run(frmRegistry)
    End Sub

    Public Sub CheckRegistrationCode()
        If IsRegKeyOK(GetOwnerName(), LoadLicense()) Then
            IsDemo = False
        Else
            IsDemo = True
            ' RunningDays is only set inside DemoExpired, so it keeps 0 for licensed copies.
            If (DemoExpired()) Then IsDemoExpired = True
        End If

    End Sub

    Private Function DemoExpired() As Boolean
        Dim LastRun As String
        Dim Instalation As String

        Dim objReg As Registry = New Registry()
        ' Opens the key for writing; if it is missing both values stay Nothing and StoredDate
        ' falls back to today.
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(DEMO_REG_PATH, True)
        If key Is Nothing = False Then
            Instalation = key.GetValue("Inst")
            LastRun = key.GetValue("LR")
        End If

        If Instalation Is Nothing Then
            Call SetLastRun()
        End If
        If LastRun Is Nothing Then
            Call SetLastRun()
        End If

        ' A last run stored later than today ends the trial whatever the day count, since the
        ' clock must have been set back.
        If StoredDate(LastRun) > Today Then
            DemoExpired = True
        Else
            DemoExpired = False
        End If

        If DemoExpired = False Then
            ' Days since the first run; for example a first run eight days ago gives 8, which
            ' exceeds TotalDays of 7 and expires the trial, while seven days ago still passes.
            RunningDays = DateDiff(DateInterval.Day, StoredDate(Instalation), Today)
            If RunningDays > TotalDays Or RunningDays < 0 Then
                DemoExpired = True
            Else
                DemoExpired = False
            End If
        End If

        If key Is Nothing = False Then
            key.Close()
            key.Dispose()
            key = Nothing
        End If
        objReg = Nothing
    End Function

    ' The dates are stored as Format(Now, "yyyyMdd"): seven digits have a one-digit month, eight a
    ' two-digit one. A date not stored yet is the one SetLastRun has just written, today.
    Private Function StoredDate(ByVal Value As String) As Date
        If Value Is Nothing Then Return Today
        ' Len minus 6 takes the characters between the four-digit year and the two-digit day, so
        ' one character when the stored text has seven and two when it has eight.
        Return DateSerial(Left(Value, 4), Mid(Value, 5, Len(Value) - 6), Right(Value, 2))
    End Function

    Private Sub SetLastRun()
        Dim objReg As Registry = New Registry()
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(DEMO_REG_PATH, True)
        If key Is Nothing = False Then
            ' "LR" is overwritten on every call, while "Inst" and "Version" below are written only
            ' when absent, so the install date keeps the first run.
            key.SetValue("LR", Format(Now(), "yyyyMdd"))
        End If
        key = Registry.CurrentUser.OpenSubKey(DEMO_REG_PATH, True)
        If key Is Nothing = False Then
            If key.GetValue("Inst") Is Nothing Then key.SetValue("Inst", Format(Now(), "yyyyMdd"))
            If key.GetValue("Version") Is Nothing Then key.SetValue("Version", VERSION)
        End If
        If key Is Nothing = False Then
            key.Close()
            key.Dispose()
            key = Nothing
        End If
        objReg = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only when the trial has expired; otherwise it returns False, including for
    ''' licensed copies.
    ''' </summary>
    Public Function PopupDemoMessage(Optional ByVal FirstTime As Boolean = False) As Boolean
        Dim Minutes As Long

        'Exit If not Demo
        If IsDemo = False Then Exit Function

        'GetDaysLeft
        Minutes = TotalDays - RunningDays

        'Check if IsDemoExpired
        If IsDemoExpired = True Then
            MsgBox("Evaluation copy of Registry Editor already expired." & vbCrLf & _
                   "Please email Support@QuavoVex.com for instruction on purchasing licensed copy.", MsgBoxStyle.Information)
            PopupDemoMessage = True
            Exit Function
        End If

        'Popup Message
        If FirstTime = True Then
            If IsDemo = True Then MsgBox(DemoMessage & vbCrLf & vbCrLf & "Expired in " & Minutes & " day(s).", MsgBoxStyle.Exclamation)
            Exit Function
        Else
            If IsDemo = True And Minutes < 4 Then MsgBox(DemoMessage & vbCrLf & vbCrLf & "Expired in " & Minutes & " day(s).", MsgBoxStyle.Exclamation)
            Exit Function
        End If


    End Function

    'OLD
    Public Function HexToDec(ByVal value As String) As String
        'Convert Hex to Dec 
        Try
            ' The Int32 result is returned as its decimal text, so "1b" gives "27"; any text that
            ' isn't valid hex gives "".
            HexToDec = Convert.ToInt32(value, 16)
        Catch ex As Exception
            HexToDec = ""
        End Try
    End Function

    Public Function ErrLog(ByVal Section As String, ByVal Msg As String) As Object

        ' Appends to RegEdit.log in the program folder, creating the file if needed, and returns
        ' Nothing.
        Dim Sw As New IO.StreamWriter(AppPath & LogPath, True)

        With Sw
            .WriteLine(Now() & "::" & Section & "::" & Msg)
        End With

        Sw.Close()
        Sw = Nothing

    End Function

    Public Sub CloseForms()
        ' Rewrites the .reg association on exit as well as at startup.
        SetFileAssociation()
        If frmRegistry Is Nothing = False Then frmRegistry.Close()
        If frmRegEdit Is Nothing = False Then frmRegEdit.Close()
        If frmFind Is Nothing = False Then frmFind.Close()
        If frmAbout Is Nothing = False Then frmAbout.Close()
        If frmEdit Is Nothing = False Then frmEdit.Close()
        If frmFav Is Nothing = False Then frmFav.Close()
        If frmLicense Is Nothing = False Then frmLicense.Close()
    End Sub

    Public Sub SetFileAssociation()
        Dim key As RegistryKey

        ' Points the .reg extension at the "regfile" class, whose icon and open command are
        ' written below.
        key = Registry.ClassesRoot.CreateSubKey(".reg")
        key.SetValue("", "regfile")
        key.Close()

        key = Registry.ClassesRoot.OpenSubKey("regfile")
        If key Is Nothing = True Then
            key = Registry.ClassesRoot.CreateSubKey("regfile")
        End If
        key.Close()
        key = Registry.ClassesRoot.CreateSubKey("regfile\DefaultIcon")
        key.SetValue("", AppPath & "\Registry Editor.exe,""0""")
        key.Close()

        ' Creates the Shell\Open level and closes it at once; only its Command subkey gets a
        ' value.
        Registry.ClassesRoot.CreateSubKey("regfile\Shell\Open").Close()
        key = Registry.ClassesRoot.CreateSubKey("regfile\Shell\Open\Command")
        ' The file's path is quoted, so a path with spaces stays one argument.
        key.SetValue("", """" & AppPath & "\Registry Editor.exe"" ""%1""")

        If key Is Nothing = False Then
            key.Close()
            key.Dispose()
            key = Nothing
        End If
    End Sub
    Public Function SimpleStringToByteArray(ByVal s As String) As Byte()
        Dim Temp() As String = Split(s, " ", -1, CompareMethod.Binary)
        Dim n As Int32
        Dim sb() As Byte
        ' The loop stops one short of the last token, so "0a 1b " splits into "0a", "1b" and ""
        ' and gives two bytes; a single token with no space leaves the loop unrun and returns
        ' Nothing.
        For n = 0 To Temp.GetUpperBound(0) - 1
            ReDim Preserve sb(n)
            ' The decimal text from HexToDec is converted to Byte on assignment.
            sb(n) = HexToDec(Temp(n))
        Next
        Return sb
    End Function
    Public Function StringToByteArray(ByVal s As String) As Byte()
        Dim enc As UnicodeEncoding = New UnicodeEncoding()
        Return enc.GetBytes(s)
    End Function

    Public Function LoadLicense() As String
        Dim reg As Registry
        Dim key As RegistryKey

        reg = New Registry

        key = Registry.LocalMachine.OpenSubKey(REGPATH, True)
        If key Is Nothing = False Then
            ' GetValue gives Nothing when the key exists but has no "License" value; only a
            ' missing key gives "".
            LoadLicense = key.GetValue("License")
        Else
            LoadLicense = ""
        End If

        If key Is Nothing = False Then
            key.Close()
            key.Dispose()
            key = Nothing
        End If
        reg = Nothing
    End Function

    Public Function TrimHKey(ByVal Tag As String) As String
        Dim Idx As Integer
        Dim SubKey As String

        ' The search starts at position 2 because tags begin with a backslash; for
        ' "\HKEY_CURRENT_USER\Software" Idx is 19 and the result is Mid(Tag, 2, 17),
        ' "HKEY_CURRENT_USER".
        Idx = InStr(2, Tag, "\")
        SubKey = GetSubKey(Tag)

        ' With no second backslash Idx is 0, GetSubKey returns the whole tag, the lengths match,
        ' and "\HKEY_LOCAL_MACHINE" becomes "HKEY_LOCAL_MACHINE".
        If Len(Tag) - Len(SubKey) = 0 Then
            TrimHKey = Mid(Tag, 2)
        Else
            TrimHKey = Mid(Tag, 2, Idx - 2)
        End If
    End Function

    Public Function AppLocation() As String
        AppLocation = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

    Public Function GetSubKey(ByVal Tag As String) As String
        Dim Idx As Integer
        Dim strSub As String

        Idx = InStr(2, Tag, "\")
        ' With no second backslash Idx is 0 and Mid(Tag, 1) returns the whole tag rather than an
        ' empty string.
        strSub = Mid(Tag, Idx + 1)
        GetSubKey = strSub
    End Function

    Public Function IsRegKeyOK(ByVal Name As String, ByVal Code As String) As Boolean
        Dim strCode As String
        Dim Secure As String = "i0=143*k+c6*+"
        Dim tagNum As Long

        ' Adds up the character codes of the owner name; an empty name leaves tagNum at 0.
        For i As Integer = 0 To Name.Length - 1
            tagNum = tagNum + Asc(Mid(Name, (i + 1), 1))
        Next

        ' A multiplier and an offset are taken from characters of Secure and converted to numbers,
        ' then applied to the sum.
        tagNum = (tagNum * Mid(Secure, 11, 1) + Mid(Secure, 4, 3))
        ' Pads to at least five digits; a larger result keeps all its digits.
        strCode = Format(tagNum, "00000")

        ' The licence text is compared without regard to case.
        If StrComp(strCode, Code, CompareMethod.Text) = 0 Then
            IsRegKeyOK = True
        Else
            IsRegKeyOK = False
        End If


        'MS Version
        If Not IsRegKeyOK = True Then
            ' If the computed code does not match, one fixed code is also accepted.
            If StrComp("YOUR_MASTER_CODE", Code, CompareMethod.Text) = 0 Then
                IsRegKeyOK = True
            Else
                IsRegKeyOK = False
            End If
        End If
    End Function

    Public Function GetOwnerName() As String
        Dim OwnerInfo As String
        Dim tmpAry() As Byte

        Try
            Dim objReg As Registry = New Registry()
            ' The owner name is stored as a binary value under the control panel's Owner key.
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("\CONTROLPANEL\Owner", False)
            If key Is Nothing = True Then
                OwnerInfo = ""
            Else
                tmpAry = key.GetValue("Owner")
                ' Reads the first 72 bytes as UTF-16, that is 36 characters, then trims trailing
                ' backslashes; the Trim below removes the spaces.
                OwnerInfo = Encoding.Unicode.GetString(tmpAry, 0, 72).TrimEnd("\")
            End If
            If key Is Nothing = False Then
                key.Close()
                key.Dispose()
            End If
            objReg = Nothing
        Catch e As Exception
        End Try

        ' If any read failed the exception is swallowed and OwnerInfo is still Nothing, which Trim
        ' turns into "".
        GetOwnerName = Trim(OwnerInfo)
    End Function

    Public Function GetSelectedFav(ByVal FavName As String) As String
        Dim key As RegistryKey

        key = Registry.LocalMachine.OpenSubKey("SOFTWARE\QuavoVex\RegistryEditor\Favourites", True)

        If key Is Nothing = True Then
            ' Leaves the result as Nothing, not "", when the Favourites key doesn't exist.
            Exit Function
        End If

        If key.GetValue(FavName) Is Nothing Then
            GetSelectedFav = ""
        Else
            GetSelectedFav = key.GetValue(FavName)
        End If

        If key Is Nothing = False Then
            key.Close()
            key.Dispose()
            key = Nothing
        End If

    End Function
    Public Sub OpenKey(ByVal Tag As String)
        RegFind.FoundTag = Tag
        RegFind.isFind = True
        ' Selecting the root node first gives SelectFoundKey a fixed starting point for walking to
        ' FoundTag.
        frmRegistry.tvwReg.SelectedNode = frmRegistry.tvwReg.Nodes.Item(0)
        Dim node As TreeNode = frmRegistry.tvwReg.Nodes.Item(0)
        If frmFav Is Nothing = False Then frmFav.Hide()
        Call frmRegistry.SelectFoundKey()
        ' isFind is True only while SelectFoundKey runs and is cleared right after it returns.
        RegFind.isFind = False
    End Sub
End Module
