' Stand-in for the maker's LorreVexToolsLib Logger, which no registry serves: a plain text log,
' one timestamped line per call, each line written to the file at once.
Public Class Logger

    Private Writer As StreamWriter

    ' The log opens in the current folder. Append: True keeps what earlier runs wrote and adds to
    ' it; False starts the file afresh.
    Public Sub StartNewLog(FileName As String, Append As Boolean)
        Writer = New StreamWriter(FileName, Append) With {.AutoFlush = True}
    End Sub

    ' Echo: True also writes the line to the console.
    Private Sub WriteLine(Kind As String, Message As String, Echo As Boolean)
        Dim Line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & Kind & "] " & Message
        Writer.WriteLine(Line)
        If Echo Then Console.WriteLine(Line)
    End Sub

    Public Sub WriteTitle(Title As String, Echo As Boolean)
        WriteLine("TITLE", Title, Echo)
    End Sub

    Public Sub WriteInfoMessage(Message As String, Echo As Boolean)
        WriteLine("INFO", Message, Echo)
    End Sub

    Public Sub WriteFatalMessage(Message As String, Echo As Boolean)
        WriteLine("FATAL", Message, Echo)
    End Sub

    Public Sub WriteFooter(Echo As Boolean)
        WriteLine("FOOTER", "End of log", Echo)
    End Sub

    Public Sub Close()
        Writer.Close()
    End Sub

End Class
