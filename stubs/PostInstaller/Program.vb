' Stand-in for PostInstaller.exe, which the live update starts after unzipping: it prints its
' arguments and ends.
Module Program
    Sub Main(ByVal args() As String)
        Console.WriteLine("PostInstaller " & String.Join(" ", args))
    End Sub
End Module
