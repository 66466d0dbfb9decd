''' <summary>
''' Writes the library's debug entries, each with its time, through System.Diagnostics.Trace.
''' </summary>
Friend Module Log

    Friend Sub WriteDebugEntry(ByVal Entry As String)
        Trace.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Entry)
    End Sub

End Module
