Option Explicit On
Imports System.Runtime.InteropServices
Public Class MyResources
    Public Shared Function GetResStream(ByVal RootNamespace As String, ByVal ImageFile As String) As System.IO.Stream
        Dim assembly As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim strm As System.IO.Stream
        strm = assembly.GetManifestResourceStream(RootNamespace & "." & ImageFile)
        GetResStream = strm
    End Function
    Public Shared Function GetResIcon(ByVal RootNamespace As String, ByVal ImageFile As String) As System.Drawing.Icon
        'Load image from embedded icon resc file (need to click resx file from projects root named "RegEntry.resx" and add your icons from your project
        ' To set your icons as embedded resource either right click on the "RegEntry.resx" or icon resc file and in "Properties" toolbox window set
        'set "Build Action" to "embedded resource".
        Dim assembly As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim strm As System.IO.Stream
        strm = assembly.GetManifestResourceStream(RootNamespace & "." & ImageFile)
        GetResIcon = New System.Drawing.Icon(strm)
        strm.Close()
    End Function
End Class
