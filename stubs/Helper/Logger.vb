''' <summary>
''' Stand-in for the maker's Helper library, which can't be had here: only the Logger that
''' Helper.vb calls, writing each line to standard error with the time.
''' </summary>
Public Class Logger
    Public Sub Log(ByVal LogType As String, ByVal Message As String)
        Console.Error.WriteLine(Now.ToString("s") & " " & LogType & ": " & Message)
    End Sub
End Class
