''' <summary>
''' Stand-in for the SDK's FacebookClient and the Graph API behind it. It works on a stand-in
''' account in the folder that FACEBOOK_STANDIN names: account.json holds the user's id and
''' access_token, the pages the user manages (page_id, name, access_token) and the user's albums
''' (object_id, type); each post is written into posts/ there.
''' </summary>
Public Class FacebookClient
    Private mstr_AccessToken As String

    Public Sub New(ByVal accessToken As String)
        mstr_AccessToken = accessToken
    End Sub

    Public Function [Get](ByVal path As String) As Object
        Return [Get](path, Nothing)
    End Function

    ''' <summary>
    ''' "fql" runs the query in parameters("q"); "&lt;page id&gt;?fields=access_token" gives that page's token.
    ''' </summary>
    Public Function [Get](ByVal path As String, ByVal parameters As Object) As Object
        Dim account As JObject = OpenAccount()
        Call Caller(account)
        Dim id As String = path.Split("?"c)(0).Trim("/"c)
        If id = "fql" Then Return Query(account, parameters("q"))

        Dim page As JToken = Find(account("pages"), "page_id", id)
        If page Is Nothing OrElse Not path.Contains("fields=access_token") Then Throw GraphError("GraphMethodException", 100, "Unsupported get request.")
        Return New JsonObject From {{"access_token", page.Value(Of String)("access_token")}, {"id", id}}
    End Function

    ''' <summary>
    ''' Posts to me/feed, &lt;page id&gt;/feed, &lt;album id&gt;/photos or &lt;page id&gt;/photos.
    ''' </summary>
    Public Function Post(ByVal path As String, ByVal parameters As Object) As Object
        Dim account As JObject = OpenAccount()
        Dim from As String = Caller(account)
        Dim target() As String = path.Trim("/"c).Split("/"c)
        Dim params As IDictionary(Of String, Object) = parameters

        Dim known As Boolean = Find(account("pages"), "page_id", target(0)) IsNot Nothing
        Select Case target.Last
            Case "feed"
                known = known OrElse target(0) = "me"
                If Not params.ContainsKey("message") Then Throw GraphError("OAuthException", 100, "Missing message or attachment.")
            Case "photos"
                known = known OrElse Find(account("albums"), "object_id", target(0)) IsNot Nothing
                If Not params.ContainsKey("source") Then Throw GraphError("OAuthException", 324, "Requires upload file.")
            Case Else
                known = False
        End Select
        If target.Length <> 2 OrElse Not known Then Throw GraphError("GraphMethodException", 100, "Unsupported post request.")

        Dim folder As String = IO.Path.Combine(Environment.GetEnvironmentVariable("FACEBOOK_STANDIN"), "posts")
        IO.Directory.CreateDirectory(folder)
        Dim id As String = (IO.Directory.GetFiles(folder, "*.json").Length + 1).ToString
        Dim record As New JObject From {{"id", id}, {"path", path}, {"from", from}}
        For Each param As KeyValuePair(Of String, Object) In params
            If TypeOf param.Value Is FacebookMediaStream Then
                Dim media As FacebookMediaStream = param.Value
                Using picture As IO.Stream = IO.File.Create(IO.Path.Combine(folder, id & "." & media.ContentType.Split("/"c).Last))
                    media.mStream.CopyTo(picture)
                End Using
            Else
                record(param.Key) = JToken.FromObject(param.Value)
            End If
        Next
        IO.File.WriteAllText(IO.Path.Combine(folder, id & ".json"), record.ToString)

        Return New JsonObject From {{"id", id}}
    End Function

    ''' <summary>
    ''' Runs "SELECT columns FROM page|album [WHERE ...]" on the account's pages or albums, keeping
    ''' the rows that meet every name='value' condition of the WHERE.
    ''' </summary>
    Private Function Query(ByVal account As JObject, ByVal fql As String) As Object
        Dim m As Match = Regex.Match(fql, "^SELECT\s+(.+?)\s+FROM\s+(page|album)\b(.*)$", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw GraphError("OAuthException", 601, "Parser error: " & fql)

        Dim rows As New List(Of Object)
        For Each row As JToken In account(m.Groups(2).Value.ToLower & "s")
            Dim keep As Boolean = True
            For Each condition As Match In Regex.Matches(m.Groups(3).Value, "(\w+)\s*=\s*'([^']*)'")
                keep = keep AndAlso row.Value(Of String)(condition.Groups(1).Value) = condition.Groups(2).Value
            Next
            If keep Then
                Dim result As New JsonObject
                For Each column As String In m.Groups(1).Value.Split(","c)
                    result.Add(column.Trim, row.Value(Of String)(column.Trim))
                Next
                rows.Add(result)
            End If
        Next
        Return New JsonObject From {{"data", rows}}
    End Function

    Private Function OpenAccount() As JObject
        Dim folder As String = Environment.GetEnvironmentVariable("FACEBOOK_STANDIN")
        If String.IsNullOrEmpty(folder) OrElse Not IO.File.Exists(IO.Path.Combine(folder, "account.json")) Then
            Throw New Exception("Unable to connect to the remote server: FACEBOOK_STANDIN names no folder with an account.json.")
        End If
        Return JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(folder, "account.json")))
    End Function

    ''' <summary>
    ''' Who the token belongs to: the user's id, or the id of the page whose token it is.
    ''' </summary>
    Private Function Caller(ByVal account As JObject) As String
        If Not String.IsNullOrEmpty(mstr_AccessToken) Then
            If account.Value(Of String)("access_token") = mstr_AccessToken Then Return account.Value(Of String)("id")
            Dim page As JToken = Find(account("pages"), "access_token", mstr_AccessToken)
            If page IsNot Nothing Then Return page.Value(Of String)("page_id")
        End If
        Throw GraphError("OAuthException", 190, "Invalid OAuth access token.")
    End Function

    Private Shared Function Find(ByVal list As JToken, ByVal name As String, ByVal value As String) As JToken
        Return list.FirstOrDefault(Function(item) item.Value(Of String)(name) = value)
    End Function

    Private Shared Function GraphError(ByVal type As String, ByVal code As Integer, ByVal message As String) As Exception
        Return New Exception(String.Format("({0} - #{1}) {2}", type, code, message))
    End Function
End Class
