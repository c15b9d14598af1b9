''' <summary>
''' Signing in, and reusing a stored token, through CFacebook.Initialise.
''' </summary>
Public Class SignInTests

    ''' <summary>
    ''' An arrival ends sign-in only if it matches, up to its query, the redirect_uri named in the
    ''' dialog's url, so this must be that same address.
    ''' </summary>
    Private Const Redirect As String = "http://www.prinovik.net/?method=fbredirect"

    ''' <summary>
    ''' Mono's WebBrowser has no engine here: this one arrives where a test says.
    ''' </summary>
    Private Class ArrivingBrowser
        Inherits WebBrowser
        Public Sub Arrive(ByVal Url As String)
            OnNavigated(New WebBrowserNavigatedEventArgs(New Uri(Url)))
        End Sub
    End Class

    ''' <summary>
    ''' The timer answers the modal sign-in window while Initialise waits; disposing it on return
    ''' stops it from acting on a later test's window.
    ''' </summary>
    Private Function Initialise(ByVal fb As CFacebook, ByVal Act As Action(Of Form)) As Boolean
        Using StandIn.WhenShown("frmFacebookBrowser", Act)
            Return fb.Initialise("publish_actions")
        End Using
    End Function

    <Fact>
    Public Sub Initialise_TokenExpiringWithinTheHour_SignsInAndSavesTheNewToken()
        ' Half an hour of validity left is expected to be too little to reuse, so the window
        ' opens.
        Using account As New StandIn("OLD-TOKEN", 0.5)
            Dim fb As New CFacebook With {.AuthRegKey = "RenreBex"}
            Dim closedElsewhere As Boolean = True
            Assert.True(Initialise(fb,
                Sub(frm)
                    Dim window As frmFacebookBrowser = frm
                    Dim browser As New ArrivingBrowser
                    ' wbBrowser's Navigated is handled through Handles, so assigning the field
                    ' moves that handler onto this browser.
                    window.wbBrowser = browser
                    browser.Arrive("https://www.facebook.com/login.php")
                    ' The login page isn't the redirect, so the window must still be open,
                    ' cancelled and without a token.
                    closedElsewhere = Not window.Visible OrElse Not window.Cancelled OrElse window.OAuthCode <> ""
                    browser.Arrive(Redirect & "#access_token=NEW-TOKEN&expires_in=5184000")
                End Sub))

            Assert.False(closedElsewhere)
            Assert.Equal("NEW-TOKEN", fb.AccessToken)
            Assert.Equal("NEW-TOKEN", Microsoft.Win32.Registry.GetValue(StandIn.RegKey, "AccessToken", ""))
            Dim expires As Date = CDate(Microsoft.Win32.Registry.GetValue(StandIn.RegKey, "AccessTokenExpires", Nothing))
            ' expires_in of 5184000 seconds is 60 days; the stored UTC expiry must land within a
            ' minute of that.
            Assert.InRange(expires, Date.UtcNow.AddDays(60).AddMinutes(-1), Date.UtcNow.AddDays(60).AddMinutes(1))
        End Using
    End Sub

    <Fact>
    Public Sub Initialise_SignInWindowClosed_GivesUserCancelled()
        Using account As New StandIn(Nothing)
            Dim fb As New CFacebook With {.AuthRegKey = "RenreBex"}
            ' With no stored token the window must appear; closing it leaves Cancelled True.
            Assert.False(Initialise(fb, Sub(frm) frm.Close()))
            Assert.Equal("User Cancelled.", fb.LastError)
        End Using
    End Sub

    <Fact>
    Public Sub Initialise_TokenValidForMoreThanAnHour_IsReusedWithoutSignIn()
        Using account As New StandIn("STORED-TOKEN", 2)
            Dim fb As New CFacebook With {.AuthRegKey = "RenreBex"}
            Dim signInShown As Boolean = False
            Assert.True(Initialise(fb,
                Sub(frm)
                    signInShown = True
                    ' Closing keeps a wrongly shown window from hanging the test.
                    frm.Close()
                End Sub))
            Assert.False(signInShown)
            Assert.Equal("STORED-TOKEN", fb.AccessToken)
        End Using
    End Sub

End Class
