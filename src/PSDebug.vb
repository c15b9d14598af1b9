Public Enum DebugMode
    Normal
End Enum

Public Enum DebugIndent
    None
    Indent
    Outdent
End Enum

''' <summary>
''' Debug trace through System.Diagnostics.Trace; Indent indents the lines after the one it writes,
''' Outdent takes that back, so the lines of a method stand indented between its Start and Finish.
''' </summary>
Public Module PSDebug

    Public Sub Append(ByVal Text As String, ByVal Mode As DebugMode, ByVal Indent As DebugIndent)
        If Indent = DebugIndent.Outdent Then Trace.Unindent()
        Trace.WriteLine(Text)
        If Indent = DebugIndent.Indent Then Trace.Indent()
    End Sub

    Public Sub EnterMethod(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal Method As String = "")
        Call Append("Start " & Method, DebugMode.Normal, DebugIndent.Indent)
    End Sub

    Public Sub ExitMethod(Optional ByVal Message As String = "", <System.Runtime.CompilerServices.CallerMemberName> Optional ByVal Method As String = "")
        If Message.Length > 0 Then Method = Method & " - " & Message
        Call Append("Finish " & Method, DebugMode.Normal, DebugIndent.Outdent)
    End Sub

End Module
