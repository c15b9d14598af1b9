''' <summary>
''' Stand-in for the SDK's FacebookMediaStream: a file to upload, with its content type and name.
''' </summary>
Public Class FacebookMediaStream
    Public Property ContentType As String
    Public Property FileName As String
    Friend mStream As IO.Stream

    Public Sub SetValue(ByVal stream As IO.Stream)
        mStream = stream
    End Sub
End Class
