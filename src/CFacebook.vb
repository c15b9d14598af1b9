' Signs a user in to Facebook through a browser dialog, lists the pages that user administers, and
' publishes text or pictures to the user's wall or to a page. Initialise should run first: it
' creates the temp-file list and loads the stored token, expiry and last page from whatever
' registry key AuthRegKey holds at that moment. When the token is missing or close to expiry,
' Authenticate opens the dialog and writes the new token back. Post sends pictures through
' FillImageParameters, which scales and re-encodes them into a temp copy that Finalize later
' deletes, and it records the page it posted to.
Imports Facebook

Partial Public Class CFacebook
    ''' <summary>
    ''' Longest side, in pixels, that FillImageParameters lets an uploaded picture keep.
    ''' </summary>
    Private Const FB_MAX_IMG_SIZE As Integer = 960

    Private mstr_ConsumerKey As String = ""
    Private mstr_ConsumerSecret As String = ""
    Private mstr_AccessToken As String = ""
    ''' <summary>
    ''' Nothing here is Date.MinValue, so an unset expiry always counts as expired in Initialise.
    ''' </summary>
    Private mdat_TokenExpiry As Date = Nothing
    Private mstr_OAuthToken As String = ""
    Private mstr_LastError As String = ""
    Private mstrAuthRegKey As String = ""
    Private mbSilent As Boolean
    ''' <summary>
    ''' AcquirePageIDs fills this list and PageIDs hands out the same object, so callers see that
    ''' list until the next acquire replaces it.
    ''' </summary>
    Private mUserPages As New List(Of CFacebookPageDescriptor)
    ''' <summary>
    ''' Created in Initialise, so Initialise must run before any picture is posted; Finalize checks
    ''' it for Nothing.
    ''' </summary>
    Private mTempFiles As List(Of String)
    ''' <summary>
    ''' Kept as Long, though Post and GetLastPageID use Decimal; it is set only after a successful
    ''' post.
    ''' </summary>
    Private mLastPageID As Long

    ''' <summary>
    ''' Returns True at once while the stored token is good for more than an hour; otherwise the
    ''' result is whatever Authenticate returns. Example: an expiry 30 minutes from now is earlier
    ''' than Now plus one hour, so the user is asked to sign in again.
    ''' </summary>
    Public Function Initialise(Optional ByRef Permissions As String = "") As Boolean

        Me.mTempFiles = New List(Of String)

        ' The token is read first so that the expiry test below sees the stored value.
        Call Me.ReadRegAccessTokens()
        Call Me.ReadRegLastPost()

        'Check token validity - if the current token has expired, or will do within the next hour, attempt to get a new token...
        If mdat_TokenExpiry < Now.AddHours(1) Then
            Return Me.Authenticate(Permissions)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds the OAuth dialog URL by hand, shows it in a modal browser form, and takes the token
    ''' and its lifetime from that form once it closes. Permissions goes into the scope parameter
    ''' unchanged, so it must already be in the form the dialog expects.
    ''' </summary>
    Private Function Authenticate(Optional ByRef Permissions As String = "") As Boolean

        Call PSDebug.EnterMethod()

        Dim bSuccess As Boolean

        Try

            Dim authUri As String

            'Can't call methods on the BROWSER instance created to handle the redirect - for some reason it is always set to Nothing.
            'Hence this has to be done manually...

            authUri = "https://www.facebook.com/dialog/oauth?client_id=<APPID>&redirect_uri=<REDIRECTURL>&scope=<SCOPE>&response_type=token"
            authUri = authUri.Replace("<APPID>", mstr_ConsumerKey)
            authUri = authUri.Replace("<REDIRECTURL>", "http://www.prinovik.net?method=fbredirect")
            authUri = authUri.Replace("<SCOPE>", Permissions)

            Dim window As New frmFacebookBrowser
            window.NavigateTo(authUri)
            ' ShowDialog blocks until the form closes, so the token fields read below are final.
            window.ShowDialog()

            ' On cancel the stored token and expiry are left as they were.
            If window.Cancelled Then
                mstr_LastError = "User Cancelled."
                Return False
            End If

            mstr_AccessToken = window.OAuthCode
            mdat_TokenExpiry = Date.Now
            ' Example: a TokenExpires of 5184000 puts the expiry 60 days ahead, while 0 or a
            ' negative value gives two years.
            If window.TokenExpires <= 0 Then
                'no expiry
                mdat_TokenExpiry = Now.AddYears(2)
            Else
                'Valid for x seconds.
                mdat_TokenExpiry = Now.AddSeconds(window.TokenExpires)
            End If
            ' The token is saved right away, so the next Initialise can reuse it without showing
            ' the dialog.
            Call Me.WriteRegAccessTokens()
            bSuccess = True

        Catch ex As Exception
            ' Errors end here and the method returns False, with LastError holding the message.
            Call PSDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            mstr_LastError = ex.Message
        End Try

        Call PSDebug.ExitMethod()

        Return bSuccess

    End Function

    ''' <summary>
    ''' Runs an FQL query for the pages the signed-in user administers and rebuilds the page list
    ''' from the "data" array of the JSON reply. On any exception it returns False without touching
    ''' LastError. The list then keeps whatever rows were added before the failure.
    ''' </summary>
    Public Function AcquirePageIDs() As Boolean

        mUserPages = New List(Of CFacebookPageDescriptor)

        Dim fb As New FacebookClient(mstr_AccessToken)
        Dim p As New Dictionary(Of String, Object)

        Try

            Dim fql As String = "SELECT page_id, name FROM page WHERE page_id IN " &
                                "(SELECT page_id FROM page_admin WHERE uid = me())"

            p.Add("q", fql)
            ' The client's result is turned back into text and parsed again with Json.NET, so its
            ' properties can be walked as JObject tokens.
            Dim _pages As Object = fb.Get("fql", p)

            Dim _Data As Newtonsoft.Json.Linq.JObject = _
                Newtonsoft.Json.Linq.JObject.Parse(_pages.ToString)

            For Each _rec As Newtonsoft.Json.Linq.JProperty In _Data.Children

                ' Only the "data" property is read; any other top-level property is skipped.
                Select Case _rec.Name
                    Case "data"
                        For Each rec As Newtonsoft.Json.Linq.JToken In _rec.Value.Children(Of Newtonsoft.Json.Linq.JToken)()

                            Dim tmp As New CFacebookPageDescriptor
                            ' The page id comes back as a string and is converted implicitly to
                            ' the Decimal field.
                            tmp.page_id = rec.Value(Of String)("page_id")
                            tmp.name = rec.Value(Of String)("name")
                            mUserPages.Add(tmp)

                        Next
                End Select

            Next

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public ReadOnly Property PageIDs As List(Of CFacebookPageDescriptor)
        Get
            Return mUserPages
        End Get
    End Property

    ''' <summary>
    ''' Chooses one of four Graph endpoints: the user's album or feed when PageID is 0, otherwise
    ''' that page's photos or feed. A picture is sent whenever LocalImagePath names an existing
    ''' file, with Message as its caption. On failure it returns False and fills LastError, adding
    ''' any inner exception's message.
    ''' </summary>
    Public Function Post(Optional ByRef Message As String = "", Optional ByRef LocalImagePath As String = "", Optional PageID As Decimal = 0) As Boolean

        Call PSDebug.EnterMethod()

        ' A message is required only for text posts; a picture may go up without a caption.
        If String.IsNullOrEmpty(Message) AndAlso Not IO.File.Exists(LocalImagePath) Then
            Call PSDebug.ExitMethod("Message is empty")
            Return False
        End If

        Dim bSuccess As Boolean
        Dim _token As String

        Dim params As New Dictionary(Of String, Object)

        Try

            If IO.File.Exists(LocalImagePath) Then
                If Not FillImageParameters(LocalImagePath, Message, params) Then
                    Call PSDebug.ExitMethod("FillImageParameters failed.")
                    Return False
                End If
                ' Message is sent as "caption" for pictures and as "message" for text posts.
                params.Add("caption", Message)
            Else
                params.Add("message", Message)
            End If
            If PageID <> 0 Then
                'Have to get the access token for this page to post to it...
                Dim fb As New FacebookClient(mstr_AccessToken)
                ' Posting to a page needs the page's own token, so one is requested on every
                ' post to a page.
                Dim oToken As Object = _
                    fb.Get(PageID & "?fields=access_token&scope=manage_pages,publish_pages")
                ' The reply is read like a dictionary, and its access_token entry replaces the
                ' user token for this post only.
                _token = oToken("access_token")
            Else
                _token = mstr_AccessToken
            End If

            Dim fbClient As New FacebookClient(_token)

            If PageID = 0 Then
                ' Post a regular item to the user's wall.
                If IO.File.Exists(LocalImagePath) Then
                    'Get the albums id for the user...
                    Dim fbUserAlbum As New FacebookClient(_token)
                    Dim paramsAlbum = New Dictionary(Of String, Object)
                    paramsAlbum.Add("q", "SELECT object_id FROM album WHERE owner = me() and type='normal'")
                    Dim _album As Object = fbUserAlbum.Get("fql", paramsAlbum)
                    ' Takes the first field of the first row, which is the object id of the first
                    ' normal album, and appends /photos, so the picture lands in that album.
                    Dim strAlbumID As String = _album("data").item(0).item(0) & "/photos"
                    fbClient.Post(strAlbumID, params)
                Else
                    fbClient.Post("/me/feed", params)
                End If
            Else
                If IO.File.Exists(LocalImagePath) Then
                    fbClient.Post(PageID & "/photos", params)
                Else
                    fbClient.Post(PageID & "/feed", params)
                End If
            End If

            bSuccess = True

            ' Recorded only after the post succeeds; a wall post stores 0.
            mLastPageID = PageID
            Call WriteRegLastPost()

        Catch ex As Exception
            mstr_LastError = ex.Message
            If Not ex.InnerException Is Nothing Then
                mstr_LastError = mstr_LastError & vbLf & ex.InnerException.Message
            End If
            bSuccess = False
        End Try

        Call PSDebug.ExitMethod()

        Return bSuccess

    End Function

    ''' <summary>
    ''' Looks only at the last four characters, upper-cased, and accepts the same list as
    ''' FillImageParameters. Example: "photo.jpg" matches .JPG, but "photo.jpeg" ends in "JPEG" and
    ''' returns False.
    ''' </summary>
    Public Function IsImageFormatSupported(ByRef ImagePath As String) As Boolean

        Select Case (Right(ImagePath.ToUpper, 4))
            Case ".JPG"
                Return True
            Case ".PNG"
                Return True
            Case ".GIF"
                Return True
            Case ".BMP"
                Return True
        End Select

        Return False

    End Function

    ''' <summary>
    ''' Picks the save format and content type from the extension, shrinks the image to fit
    ''' FB_MAX_IMG_SIZE, and saves it to a temp file. It then adds source, width and height to
    ''' params. For an unsupported extension it returns False and leaves params untouched.
    ''' ImageCaption is not used here, because Post adds the caption itself.
    ''' </summary>
    Private Function FillImageParameters(ByRef LocalImagePath As String, ByRef ImageCaption As String, ByRef params As Dictionary(Of String, Object)) As Boolean

        Call PSDebug.Append("Start " & System.Reflection.MethodBase.GetCurrentMethod().Name, DebugMode.Normal, DebugIndent.Indent)

        Dim bSuccess As Boolean = True
        Dim ifTo As Imaging.ImageFormat = Nothing
        Dim fbStream As New Facebook.FacebookMediaStream

        Dim TmpImage As String = ""

        Select Case (Right(LocalImagePath.ToUpper, 4))
            Case ".JPG"
                ifTo = Imaging.ImageFormat.Jpeg
                fbStream.ContentType = "image/jpeg"
            Case ".PNG"
                ifTo = Imaging.ImageFormat.Png
                fbStream.ContentType = "image/png"
            Case ".GIF"
                ifTo = Imaging.ImageFormat.Gif
                fbStream.ContentType = "image/gif"
            Case ".BMP"
                ' A BMP is re-encoded and sent as JPEG, yet the temp file still takes the .bmp
                ' extension from the source.
                ifTo = Imaging.ImageFormat.Jpeg
                fbStream.ContentType = "image/jpeg"
            Case Else
                bSuccess = False
                Call PSDebug.Append("Unsupported image format (" & LocalImagePath & ")", DebugMode.Normal, DebugIndent.None)
        End Select

        If bSuccess Then

            Dim img As Image = Image.FromFile(LocalImagePath)

            ' The smaller of the width and height factors brings both sides within the limit.
            ' Example: 1920x1080 gives 960/1920 = 0.5 (960x540); 1000x2000 gives 0.48 (480x960).
            If img.Height > FB_MAX_IMG_SIZE Or img.Width > FB_MAX_IMG_SIZE Then
                'Need to reduce image size
                Dim x As Double
                Dim xX As Double = 1, xY As Double = 1
                If img.Width > FB_MAX_IMG_SIZE Then
                    xX = FB_MAX_IMG_SIZE / img.Width
                End If
                If img.Height > FB_MAX_IMG_SIZE Then
                    xY = FB_MAX_IMG_SIZE / img.Height
                End If
                If xX < xY Then
                    x = xX
                Else
                    x = xY
                End If
                Call PSDebug.Append("Scaling image to " & Int(img.Width * x) & "x" & Int(img.Height * x), DebugMode.Normal, DebugIndent.None)
                ' The width and height times x are Doubles passed where Integers are expected, so
                ' they are rounded, while the log line above truncates them with Int. Example:
                ' 1100x700 gives x = 0.8727, so a height of 610.9 is logged as 610 but scaled to
                ' 611.
                Dim thumb As Image = img.GetThumbnailImage(img.Width * x, img.Height * x, AddressOf ThumbAbort, IntPtr.Zero)
                ' The original is disposed and swapped out, so the later Dispose releases the
                ' scaled image.
                img.Dispose()
                img = thumb
            End If

            'Have to save a copy of the file in the temp folder, because GDI+/Imaging system supposedly
            'locks the file until the current application domain is terminated (or something like that).
            TmpImage = IO.Path.GetTempPath
            If Not TmpImage.EndsWith(IO.Path.DirectorySeparatorChar) Then
                TmpImage = TmpImage & IO.Path.DirectorySeparatorChar
            End If
            ' The name is always "img" plus the source extension. Each picture of a given type
            ' therefore overwrites the previous temp copy at the same path, and the list may hold
            ' that path more than once.
            TmpImage = TmpImage & "img" & My.Computer.FileSystem.GetFileInfo(LocalImagePath).Extension
            img.Save(TmpImage, ifTo)
            'Add to list of files to be deleted when this object is destroyed.
            Me.mTempFiles.Add(TmpImage)

            'Open the file...
            Call PSDebug.Append("Reading file " & LocalImagePath, DebugMode.Normal, DebugIndent.None)

            ' The upload keeps the source file's name, not the temp name.
            fbStream.FileName = IO.Path.GetFileName(LocalImagePath)
            ' The bytes are read into memory, so the temp copy is not held open for the next save.
            fbStream.SetValue(New IO.MemoryStream(IO.File.ReadAllBytes(TmpImage)))

            params.Add("source", fbStream)
            ' Width and height are those of the image after any scaling.
            params.Add("width", img.Width)
            params.Add("height", img.Height)
            img.Dispose()
        End If

        Call PSDebug.Append("Finish " & System.Reflection.MethodBase.GetCurrentMethod().Name, DebugMode.Normal, DebugIndent.Outdent)

        Return bSuccess

    End Function

    Private Function ThumbAbort() As Boolean
        'required for VB.NET call to GetThumbnailImage function.
        Return True
    End Function

    Private Sub WriteRegLastPost()
        Call PSDebug.Append("Start CFacebook.WriteRegLastPost - PageID=" & mLastPageID, DebugMode.Normal, DebugIndent.Indent)
        ' Written after every successful post, so the key holds the most recent target.
        My.Computer.Registry.SetValue(Me.mstrAuthRegKey, "LastPageID", mLastPageID)
        Call PSDebug.Append("Finish CFacebook.WriteRegLastPost", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Private Sub ReadRegLastPost()
        Call PSDebug.Append("Start CFacebook.ReadRegLastPost", DebugMode.Normal, DebugIndent.Indent)
        Try
            ' GetValue returns the default 0 when the value is absent and Nothing when the key is
            ' absent, which CLng turns into 0. Any conversion error also leaves 0.
            mLastPageID = CLng(My.Computer.Registry.GetValue(Me.mstrAuthRegKey, "LastPageID", 0))
        Catch ex As Exception
            mLastPageID = 0
        End Try
        Call PSDebug.Append("Finish CFacebook.ReadRegLastPost", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    ''' <summary>
    ''' Widens the stored Long to the Decimal type that Post takes for PageID.
    ''' </summary>
    Public ReadOnly Property GetLastPageID As Decimal
        Get
            Return mLastPageID
        End Get
    End Property

    Private Sub WriteRegAccessTokens()
        Call PSDebug.Append("Start CFacebook.WriteRegAccessTokens - Expires: " & Me.mdat_TokenExpiry.ToUniversalTime, DebugMode.Normal, DebugIndent.Indent)
        My.Computer.Registry.SetValue(Me.mstrAuthRegKey, "AccessToken", Me.mstr_AccessToken)
        ' Stored in UTC, so ReadRegAccessTokens can mark it as UTC and convert it back to local
        ' time.
        My.Computer.Registry.SetValue(Me.mstrAuthRegKey, "AccessTokenExpires", Me.mdat_TokenExpiry.ToUniversalTime)
        Call PSDebug.Append("Finish CFacebook.WriteRegAccessTokens", DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Private Sub ReadRegAccessTokens()
        Call PSDebug.Append("Start CFacebook.ReadRegAccessTokens", DebugMode.Normal, DebugIndent.Indent)
        Try
            ' A missing or unreadable value leaves no token and no expiry, so Initialise signs in.
            mstr_AccessToken = My.Computer.Registry.GetValue(Me.mstrAuthRegKey, "AccessToken", "")
            ' SpecifyKind followed by ToLocalTime undoes the ToUniversalTime used when writing.
            ' Example: a value saved as 10:00 UTC reads back as 12:00 on a machine two hours ahead
            ' of UTC.
            mdat_TokenExpiry = Date.SpecifyKind(CDate(My.Computer.Registry.GetValue(Me.mstrAuthRegKey, "AccessTokenExpires", Nothing)), DateTimeKind.Utc).ToLocalTime
        Catch ex As Exception
            mstr_AccessToken = ""
            mdat_TokenExpiry = Nothing
        End Try
        Call PSDebug.Append("Finish CFacebook.ReadRegAccessTokens - Expires: " & Me.mdat_TokenExpiry, DebugMode.Normal, DebugIndent.Outdent)
    End Sub

    Public Property ConsumerKey As String
        Get
            Return mstr_ConsumerKey
        End Get
        Set(value As String)
            mstr_ConsumerKey = value
        End Set
    End Property

    Public Property ConsumerSecret As String
        Get
            Return mstr_ConsumerSecret
        End Get
        Set(value As String)
            mstr_ConsumerSecret = value
        End Set
    End Property

    Public Property AccessToken As String
        Get
            Return mstr_AccessToken
        End Get
        Set(value As String)
            mstr_AccessToken = value
        End Set
    End Property

    Public Property LastError As String
        Get
            Return mstr_LastError
        End Get
        Set(value As String)
            mstr_LastError = value
        End Set
    End Property

    Public Property SilentMode As Boolean
        Get
            Return mbSilent
        End Get
        Set(value As Boolean)
            mbSilent = value
        End Set
    End Property

    Public Property AuthRegKey As String
        Get
            Return mstrAuthRegKey
        End Get
        Set(value As String)
            ' The value given is appended to a fixed HKEY_CURRENT_USER path, so the getter returns
            ' the full key rather than what was assigned.
            mstrAuthRegKey = "HKEY_CURRENT_USER\Software\PrinoVik\Utils\Facebook\" & value
            Call PSDebug.Append("Set AuthRegKey - " & mstrAuthRegKey, DebugMode.Normal, DebugIndent.None)
        End Set
    End Property

    ''' <summary>
    ''' One row from AcquirePageIDs; page_id is Decimal to match the PageID that Post takes.
    ''' </summary>
    Public Structure CFacebookPageDescriptor
        Public page_id As Decimal
        Public name As String
    End Structure

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Runs only when the garbage collector reclaims the object, so temp files stay on disk until
    ''' then. A failed delete, such as a file already gone, is ignored.
    ''' </summary>
    Protected Overrides Sub Finalize()
        ' Deletes the temp copies that FillImageParameters saved.
        If Me.mTempFiles IsNot Nothing Then
            For Each TmpImage As String In Me.mTempFiles
                Try
                    IO.File.Delete(TmpImage)
                Catch ex As Exception
                End Try
            Next
        End If
        MyBase.Finalize()
    End Sub

End Class
