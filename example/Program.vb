' The start: a short console that does the host's part.
Module Program
    Sub Main(args As String())
    End Sub
End Module
