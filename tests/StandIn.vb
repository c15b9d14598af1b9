' The tests share the registry and the stand-in's folder, and drive forms: one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A stand-in account in a folder of its own for the SDK stand-in, and a token stored under the
''' program's registry key, as a finished sign-in leaves it.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Const RegKey As String = "HKEY_CURRENT_USER\Software\PrinoVik\Utils\Facebook\RenreBex"
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)

    ''' <param name="Token">The stored token; Nothing stores none.</param>
    Public Sub New(Optional ByVal Token As String = "USER-TOKEN", Optional ByVal ValidForHours As Double = 48)
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "account.json"),
            "{'id': '1001', 'access_token': 'USER-TOKEN'," &
            " 'pages': [{'page_id': '2001', 'name': 'Corner Bakery', 'access_token': 'PAGE-TOKEN-2001'}," &
            "           {'page_id': '2002', 'name': 'Chess Club', 'access_token': 'PAGE-TOKEN-2002'}]," &
            " 'albums': [{'object_id': '3002', 'type': 'profile'}, {'object_id': '3001', 'type': 'normal'}]}")
        Environment.SetEnvironmentVariable("FACEBOOK_STANDIN", Folder)
        Call DeleteKey()
        If Token IsNot Nothing Then
            Microsoft.Win32.Registry.SetValue(RegKey, "AccessToken", Token)
            Microsoft.Win32.Registry.SetValue(RegKey, "AccessTokenExpires", Now.AddHours(ValidForHours).ToUniversalTime)
        End If
    End Sub

    ''' <summary>
    ''' A CFacebook as the start makes it, initialised.
    ''' </summary>
    Public Function Connect() As CFacebook
        Dim fb As New CFacebook With {.AuthRegKey = "RenreBex"}
        Assert.True(fb.Initialise())
        Return fb
    End Function

    Public Function Picture(ByVal Name As String, ByVal Width As Integer, ByVal Height As Integer) As String
        Dim path As String = IO.Path.Combine(Folder, Name)
        Using bmp As New Bitmap(Width, Height)
            bmp.Save(path, If(Name.EndsWith(".bmp"), Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Png))
        End Using
        Return path
    End Function

    ''' <summary>
    ''' The newest post that the stand-in wrote, and the path of the picture beside it.
    ''' </summary>
    Public Function LastPost(Optional ByRef PicturePath As String = Nothing) As JObject
        Dim posts As String = IO.Path.Combine(Folder, "posts")
        Dim id As Integer = IO.Directory.GetFiles(posts, "*.json").Length
        PicturePath = IO.Directory.GetFiles(posts, id & ".*").FirstOrDefault(Function(f) Not f.EndsWith(".json"))
        Return JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(posts, id & ".json")))
    End Function

    Private Sub DeleteKey()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(RegKey.Substring(RegKey.IndexOf("\") + 1), False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' CFacebook deletes its temp copies when it is destroyed: let that happen now.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Call DeleteKey()
        IO.Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Runs Act on the first visible form of the named type once a message loop (a modal window's)
    ''' ticks; the way a test answers a window that the code under test opens. Dispose the timer
    ''' at the end of the test.
    ''' </summary>
    Public Shared Function WhenShown(ByVal TypeName As String, ByVal Act As Action(Of Form)) As Timer
        Dim tmr As New Timer With {.Interval = 100}
        AddHandler tmr.Tick,
            Sub()
                Dim frm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.GetType.Name = TypeName)
                If frm Is Nothing Then Exit Sub
                tmr.Stop()
                Act(frm)
            End Sub
        tmr.Start()
        Return tmr
    End Function
End Class
