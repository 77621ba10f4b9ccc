' Stand-in for SyvonixVistaServer.exe, the analysis server that the updater expects to run: it
' serves nothing and runs until it is killed.
Module Program
    Sub Main()
        Console.WriteLine("SyvonixVistaServer stand-in running")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
