''' <summary>
''' Posting to the wall and to pages, through CFacebook as the start joins it, on the stand-in account.
''' </summary>
Public Class PostTests

    ''' <summary>
    ''' Pages come in the order account.json lists them, each read as page_id and name.
    ''' </summary>
    <Fact>
    Public Sub AcquirePageIDs_ListsTheUsersPages()
        Using account As New StandIn
            Dim fb As CFacebook = account.Connect()
            Assert.True(fb.AcquirePageIDs())
            Assert.Equal({"2001 Corner Bakery", "2002 Chess Club"}, fb.PageIDs.Select(Function(p) p.page_id & " " & p.name))
        End Using
    End Sub

    ''' <summary>
    ''' Page id zero posts to /me/feed as the user (from 1001); a page id posts to that page's feed,
    ''' and a from of 2002 shows the page's own token was used.
    ''' </summary>
    <Theory>
    <InlineData(0, "/me/feed", "1001")>
    <InlineData(2002, "2002/feed", "2002")>
    Public Sub Post_Text_LandsOnTheWallOrThePage(ByVal PageID As Decimal, ByVal Path As String, ByVal From As String)
        Using account As New StandIn
            Assert.True(account.Connect().Post("Hello there", "", PageID))
            Dim post As JObject = account.LastPost()
            Assert.Equal(Path, post.Value(Of String)("path"))
            Assert.Equal("Hello there", post.Value(Of String)("message"))
            Assert.Equal(From, post.Value(Of String)("from"))
        End Using
    End Sub

    ''' <summary>
    ''' The expected sizes keep each picture's proportions: 1920x1080 goes to 960x540, 1000x2000 to
    ''' 480x960, and 200x100 arrives unscaled; a bmp is expected to arrive as jpeg.
    ''' </summary>
    <Theory>
    <InlineData("wide.png", 1920, 1080, 960, 540, "png")>
    <InlineData("tall.png", 1000, 2000, 480, 960, "png")>
    <InlineData("small.bmp", 200, 100, 200, 100, "jpeg")>
    Public Sub Post_PictureToTheWall_ArrivesScaledInTheUsersAlbum(ByVal Name As String, ByVal Width As Integer, ByVal Height As Integer, ByVal ToWidth As Integer, ByVal ToHeight As Integer, ByVal Format As String)
        Using account As New StandIn
            Assert.True(account.Connect().Post("Look", account.Picture(Name, Width, Height)))
            Dim picturePath As String = Nothing
            Dim post As JObject = account.LastPost(picturePath)
            ' 3001 is the account's album of type normal rather than the profile album 3002, and
            ' the wall picture is expected there.
            Assert.Equal("3001/photos", post.Value(Of String)("path"))
            Assert.Equal("Look", post.Value(Of String)("caption"))
            Assert.EndsWith("." & Format, picturePath)
            Using img As Image = Image.FromFile(picturePath)
                Assert.Equal(New Size(ToWidth, ToHeight), img.Size)
                Assert.Equal(If(Format = "png", Imaging.ImageFormat.Png, Imaging.ImageFormat.Jpeg), img.RawFormat)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Post_SecondPictureInOneSession_ArrivesToo()
        Using account As New StandIn
            Dim fb As CFacebook = account.Connect()
            Assert.True(fb.Post("First", account.Picture("first.png", 64, 64)))
            ' The next save writes the same temp copy, which Windows allows only when nothing holds it open.
            IO.File.Open(IO.Path.Combine(IO.Path.GetTempPath, "img.png"), IO.FileMode.Open, IO.FileAccess.Write).Dispose()
            Assert.True(fb.Post("Second", account.Picture("second.png", 32, 16)))
            Dim picturePath As String = Nothing
            Assert.Equal("Second", account.LastPost(picturePath).Value(Of String)("caption"))
            Using img As Image = Image.FromFile(picturePath)
                Assert.Equal(New Size(32, 16), img.Size)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Post_PictureToAPage_UsesThePagesOwnToken()
        Using account As New StandIn
            ' With page 2001 the picture goes to that page's photos, and a from of 2001 shows the
            ' page's own token was used rather than the user's.
            Assert.True(account.Connect().Post("Today's bread", account.Picture("bread.png", 64, 64), 2001))
            Dim post As JObject = account.LastPost()
            Assert.Equal("2001/photos", post.Value(Of String)("path"))
            Assert.Equal("2001", post.Value(Of String)("from"))
        End Using
    End Sub

    <Fact>
    Public Sub Post_PictureWithoutCaption_IsPosted()
        Using account As New StandIn
            Assert.True(account.Connect().Post("", account.Picture("plain.png", 64, 64)))
            ' An empty text must arrive as an empty caption, not as a missing one.
            Assert.Equal("", account.LastPost().Value(Of String)("caption"))
        End Using
    End Sub

    <Fact>
    Public Sub Post_RemembersThePageForTheNextStart()
        Using account As New StandIn
            ' Each Connect builds a fresh CFacebook, so GetLastPageID can only reflect what the
            ' earlier Post stored; posting to the wall stores zero.
            Assert.True(account.Connect().Post("Club night", "", 2002))
            Assert.Equal(2002D, account.Connect().GetLastPageID)
            Assert.True(account.Connect().Post("Home again"))
            Assert.Equal(0D, account.Connect().GetLastPageID)
        End Using
    End Sub

    <Theory>
    <InlineData(0, Nothing)>
    <InlineData(2001, "bread.png")>
    Public Sub Post_WithATokenTheAccountDoesNotHold_FailsWithTheReason(ByVal PageID As Decimal, ByVal Picture As String)
        Using account As New StandIn("STALE-TOKEN")
            Dim fb As CFacebook = account.Connect()
            Assert.False(fb.Post("Hello", If(Picture Is Nothing, "", account.Picture(Picture, 64, 64)), PageID))
            Assert.Contains("Invalid OAuth access token", fb.LastError)
        End Using
    End Sub

    <Fact>
    Public Sub Post_IsTracedIndentedByMethod()
        Using account As New StandIn, log As New IO.StringWriter, listener As New TextWriterTraceListener(log)
            Dim fb As CFacebook = account.Connect()
            ' Indentation left by an earlier test would shift every line; each level adds four
            ' spaces, the Trace default.
            Trace.IndentLevel = 0
            Trace.Listeners.Add(listener)
            Try
                fb.Post("Look", account.Picture("wide.png", 1920, 1080))
            Finally
                ' Removed in Finally so later tests never write into this disposed writer.
                Trace.Listeners.Remove(listener)
            End Try
            Dim lines() As String = log.ToString.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal("Start Post", lines.First)
            Assert.Contains("    Start FillImageParameters", lines)
            ' Lines inside FillImageParameters sit two levels deep: one from Start Post, one from
            ' Start FillImageParameters.
            Assert.Contains("        Scaling image to 960x540", lines)
            Assert.Contains("    Finish FillImageParameters", lines)
            Assert.Equal("Finish Post", lines.Last)
        End Using
    End Sub

End Class
