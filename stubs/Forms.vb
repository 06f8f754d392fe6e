' Stand-in for the Smart Device Framework's Clipboard and Process: each call is handed on to
' System.Windows.Forms.Clipboard and System.Diagnostics.Process.
Namespace Windows.Forms
    Public Class Clipboard
        Public Shared Sub SetText(ByVal text As String)
            Global.System.Windows.Forms.Clipboard.SetText(text)
        End Sub

        Public Shared Function GetText() As String
            Return Global.System.Windows.Forms.Clipboard.GetText()
        End Function
    End Class
End Namespace

Namespace Diagnostics
    Public Class Process
        Public Shared Function Start(ByVal fileName As String, ByVal arguments As String) As Global.System.Diagnostics.Process
            Return Global.System.Diagnostics.Process.Start(fileName, arguments)
        End Function
    End Class
End Namespace
