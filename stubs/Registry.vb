' Stand-in for the Smart Device Framework's OpenNETCF.Win32 registry classes, written from the
' program's calls. The work is handed on to Microsoft.Win32.Registry as Mono serves it (a file
' store under $HOME/.mono/registry and $MONO_REGISTRY_PATH), with the device's behaviour the
' callers rely on: a key that can't be opened gives Nothing, a leading "\" starts at the hive,
' every key takes writes, and a failed DeleteValue throws WinAPIException.
Namespace Win32

    Public Enum RegistryValueKind
        None = -1
        Unknown = 0
        [String] = 1
        ExpandString = 2
        Binary = 3
        DWord = 4
        MultiString = 7
    End Enum

    Public Class WinAPIException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class Registry
        Public Shared ReadOnly Property ClassesRoot As RegistryKey
            Get
                Return New RegistryKey(Microsoft.Win32.Registry.ClassesRoot, "", Microsoft.Win32.Registry.ClassesRoot)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentUser As RegistryKey
            Get
                Return New RegistryKey(Microsoft.Win32.Registry.CurrentUser, "", Microsoft.Win32.Registry.CurrentUser)
            End Get
        End Property

        Public Shared ReadOnly Property LocalMachine As RegistryKey
            Get
                Return New RegistryKey(Microsoft.Win32.Registry.LocalMachine, "", Microsoft.Win32.Registry.LocalMachine)
            End Get
        End Property

        Public Shared ReadOnly Property Users As RegistryKey
            Get
                Return New RegistryKey(Microsoft.Win32.Registry.Users, "", Microsoft.Win32.Registry.Users)
            End Get
        End Property
    End Class

    Public Class RegistryKey
        Implements IDisposable

        Private ReadOnly hive As Microsoft.Win32.RegistryKey
        Private ReadOnly path As String
        Private key As Microsoft.Win32.RegistryKey

        Friend Sub New(ByVal hive As Microsoft.Win32.RegistryKey, ByVal path As String, ByVal key As Microsoft.Win32.RegistryKey)
            Me.hive = hive
            Me.path = path
            Me.key = key
        End Sub

        ' The path of name below the hive: a leading "\" starts at the hive itself.
        Private Function FullName(ByVal name As String) As String
            If name.StartsWith("\") Then Return name.TrimStart("\"c)
            If path = "" Then Return name
            If name = "" Then Return path
            Return path & "\" & name
        End Function

        ' Keys are opened writable underneath, as the device let any key take writes.
        Public Function OpenSubKey(ByVal name As String, Optional ByVal writable As Boolean = False) As RegistryKey
            Dim full As String = FullName(name)
            Try
                If full = "" Then Return New RegistryKey(hive, "", hive)
                Dim found As Microsoft.Win32.RegistryKey = hive.OpenSubKey(full, True)
                If found Is Nothing Then Return Nothing
                Return New RegistryKey(hive, full, found)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function CreateSubKey(ByVal name As String, Optional ByVal writable As Boolean = True) As RegistryKey
            Dim full As String = FullName(name)
            If full = "" Then Return New RegistryKey(hive, "", hive)
            Return New RegistryKey(hive, full, hive.CreateSubKey(full))
        End Function

        ' Expandable strings come back as stored: the device has no environment to expand them.
        Public Function GetValue(ByVal name As String) As Object
            Return key.GetValue(name, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
        End Function

        ' Unknown keeps the value's own kind; a DWord given as text is stored as the number.
        Public Sub SetValue(ByVal name As String, ByVal value As Object, Optional ByVal kind As RegistryValueKind = RegistryValueKind.Unknown)
            Select Case kind
                Case RegistryValueKind.Unknown, RegistryValueKind.None
                    key.SetValue(name, value)
                Case RegistryValueKind.DWord
                    key.SetValue(name, Convert.ToInt32(value), Microsoft.Win32.RegistryValueKind.DWord)
                Case Else
                    key.SetValue(name, value, CType(kind, Microsoft.Win32.RegistryValueKind))
            End Select
        End Sub

        Public Function GetValueKind(ByVal name As String) As RegistryValueKind
            Dim kind As Microsoft.Win32.RegistryValueKind = key.GetValueKind(name)
            Select Case kind
                Case Microsoft.Win32.RegistryValueKind.String, Microsoft.Win32.RegistryValueKind.ExpandString, _
                     Microsoft.Win32.RegistryValueKind.Binary, Microsoft.Win32.RegistryValueKind.DWord, _
                     Microsoft.Win32.RegistryValueKind.MultiString
                    Return CType(kind, RegistryValueKind)
            End Select
            Return RegistryValueKind.Unknown
        End Function

        Public Function GetValueNames() As String()
            Return key.GetValueNames()
        End Function

        Public Function GetSubKeyNames() As String()
            Return key.GetSubKeyNames()
        End Function

        Public ReadOnly Property SubKeyCount As Integer
            Get
                Return key.SubKeyCount
            End Get
        End Property

        Public Sub DeleteSubKey(ByVal name As String)
            hive.DeleteSubKey(FullName(name))
        End Sub

        Public Sub DeleteSubKeyTree(ByVal name As String)
            hive.DeleteSubKeyTree(FullName(name))
        End Sub

        Public Sub DeleteValue(ByVal name As String)
            Try
                key.DeleteValue(name)
            Catch ex As Exception
                Throw New WinAPIException(ex.Message)
            End Try
        End Sub

        ' Mono's Close of one handle leaves every other handle to the same key unusable ("marked
        ' for deletion"); the device's did not, so closing here only writes the key out. A key may
        ' be closed more than once.
        Public Sub Close()
            key.Flush()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
