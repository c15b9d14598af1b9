''' <summary>
''' Sign-in window: shows Facebook's dialog and takes the token from the redirect that ends it.
''' Cancelled stays True unless a token arrives.
''' </summary>
Public Class frmFacebookBrowser
    Public Cancelled As Boolean = True
    Public OAuthCode As String = ""
    ''' <summary>
    ''' Seconds the token is valid for; zero or less for no expiry.
    ''' </summary>
    Public TokenExpires As Long
    Private mRedirect As Uri

    Public Sub NavigateTo(ByVal Url As String)
        ' The redirect url is the one that the dialog's url names.
        mRedirect = New Uri(Web.HttpUtility.ParseQueryString(New Uri(Url).Query)("redirect_uri"))
        wbBrowser.Navigate(Url)
    End Sub

    Private Sub wbBrowser_Navigated(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatedEventArgs) Handles wbBrowser.Navigated
        If e.Url.GetLeftPart(UriPartial.Query) <> mRedirect.GetLeftPart(UriPartial.Query) Then Exit Sub

        ' The token and its lifetime come in the fragment: #access_token=...&expires_in=5184000
        Dim fields As Specialized.NameValueCollection = Web.HttpUtility.ParseQueryString(e.Url.Fragment.TrimStart("#"c))
        If Not String.IsNullOrEmpty(fields("access_token")) Then
            OAuthCode = fields("access_token")
            TokenExpires = Val(fields("expires_in"))
            Cancelled = False
        End If
        Me.Close()
    End Sub

End Class
