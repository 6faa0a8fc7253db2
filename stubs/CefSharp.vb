' Stand-in for CefSharp (Chromium in a WinForms control), which needs Windows binaries and can't
' be had here. No page is rendered: WebView shows as text the HTML it is given.
Namespace CefSharp
    Public Class BrowserSettings
    End Class
End Namespace

Namespace CefSharp.WinForms
    Public Class WebView
        Inherits TextBox
        Implements System.ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Private ReadOnly jsObjects As New Collections.Generic.Dictionary(Of String, Object)

        Public Sub New(ByVal address As String, ByVal settings As BrowserSettings)
            Multiline = True
            [ReadOnly] = True
            ScrollBars = System.Windows.Forms.ScrollBars.Both
            If address <> "" Then Load(address)
        End Sub

        Public Sub Load(ByVal url As String)
            Text = If(File.Exists(url), File.ReadAllText(url), "")
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Address"))
        End Sub

        Public Sub LoadHtml(ByVal html As String)
            Text = html
        End Sub

        ''' <summary>Kept for the page's script; this stand-in runs no script.</summary>
        Public Sub RegisterJsObject(ByVal name As String, ByVal objectToBind As Object)
            jsObjects(name) = objectToBind
        End Sub
    End Class
End Namespace
