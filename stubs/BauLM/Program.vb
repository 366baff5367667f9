' Stand-in for BauLM.exe, the maker's licence manager that 004's service starts: NOT the real
' program. It grants nothing: it writes its process id and arguments to BauLM.log beside it and
' runs until it is ended (SIGTERM, which Mono's CloseMainWindow sends, ends it).
' Start: mono BauLM.exe /silent
Imports System.IO

Module Program

    Sub Main(ByVal args() As String)
        Dim log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BauLM.log")
        File.AppendAllText(log, String.Format("{0:s} {1} {2}", Now, Process.GetCurrentProcess().Id, String.Join(" ", args)) & vbLf)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
