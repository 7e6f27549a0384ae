' Hosts an embedded chat page in a modal dialog and keeps the browser on one host. ShowMe builds,
' optionally titles and shows the form, then the Load handler initializes WebView2, installs the
' navigation filter and opens the chat address. The filter cancels any navigation that is not an
' absolute URI on the allowed host.
Imports Microsoft.Web.WebView2.Core

Public Class V_AIChat
    Public Delegate Sub CoreWebView2NavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)

    Public Shared Sub ShowMe(Title As String)
        ' Using disposes the form once ShowDialog returns.
        Using X = New V_AIChat
            If Not String.IsNullOrWhiteSpace(Title) Then
                X.Text = Title
            End If
            X.TopMost = False
            X.ShowDialog()
        End Using
    End Sub

    Private Sub CoreWebView2_NavigationStarting(sender As Object, e As CoreWebView2NavigationStartingEventArgs)
        ' Restrict navigation to specific domain
        Dim allowedDomain As String = "us-east-1.quicksight.aws.amazon.com"
        Dim navUri As Uri = Nothing
        ' OrElse skips the host check when parsing fails; the host must match exactly, so other
        ' subdomains are cancelled too.
        If Not Uri.TryCreate(e.Uri, UriKind.Absolute, navUri) OrElse
           Not String.Equals(navUri.Host, allowedDomain, StringComparison.OrdinalIgnoreCase) Then
            e.Cancel = True
            MessageBox.Show("Navigation to external sites is restricted.")
        End If
    End Sub

    Private Async Sub V_AIChat_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If String.IsNullOrWhiteSpace(Me.Text) Then
            Me.Text = "Chat with Draretra  -   (Use Control +  or Control - to zoom on the chat window)"
        End If

        ' CoreWebView2 can only be used after this completes.
        Await WebView21.EnsureCoreWebView2Async()
        ' Attached before Navigate so the first load is filtered too; the chat URL's host passes.
        AddHandler WebView21.CoreWebView2.NavigationStarting, AddressOf CoreWebView2_NavigationStarting

        Dim chatUrl As String =
            "https://us-east-1.quicksight.aws.amazon.com/sn/account/<ACCOUNT_NAME>/embed/share/accounts/<ACCOUNT_ID>/chatagents/<CHAT_AGENT_ID>"

        WebView21.CoreWebView2.Navigate(chatUrl)
        WebView21.Dock = DockStyle.Fill
        WebView21.CoreWebView2.Settings.AreDevToolsEnabled = False
        WebView21.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
    End Sub
End Class
