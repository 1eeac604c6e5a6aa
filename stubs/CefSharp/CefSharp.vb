' A stand-in for the CefSharp browser, which no registry here serves and which is not rebuilt:
' only the members jalvedor calls. The browser loads nothing; it shows the address it holds as
' text, so what the program loads can be seen.
Namespace CefSharp
    Public Class CefSettings
        Public Property Locale As String
    End Class

    Public NotInheritable Class Cef
        Public Shared Function Initialize(settings As CefSettings, checkFiles As Boolean, ownHandler As Boolean) As Boolean
            Return True
        End Function
    End Class

    Public Class Frame
        Public Property Url As String
    End Class
End Namespace

Namespace CefSharp.WinForms
    Public Class ChromiumWebBrowser
        Inherits System.Windows.Forms.Label
        Private ReadOnly mainFrame As New Frame

        Public Sub New(address As String)
            Load(address)
        End Sub

        Public Sub Load(url As String)
            mainFrame.Url = url
            Text = url
        End Sub

        Public Function GetMainFrame() As Frame
            Return mainFrame
        End Function
    End Class
End Namespace
