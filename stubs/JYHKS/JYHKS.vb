' Stand-in for the main program JYHKS: when it starts it appends one line to JYHKS.log
' in its own folder, then stays running until it is closed. Nothing more.
Imports System.IO

Module JYHKS

    Sub Main()
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JYHKS.log"), "JYHKS 已启动 " & Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
