Imports System.IO.Compression

''' <summary>The live update, run as its users start it: BelneZa.exe /LiveUpdate under Mono.</summary>
Public Class LiveUpdateTests

    <Fact>
    Public Sub LiveUpdateInstallsUpgradesAndSendsTheNotice()
        Using Site As New TestSite()
            ' Install is the folder that TestSite points SyvonixInstallPath at, so the archive and
            ' the two programs are put where the updater is configured to look.
            Dim Install As String = Site.Root & "Install/"
            For Each Program As String In {"PostInstaller.exe", "SyvonixVistaServer.exe"}
                File.Copy(Path.Combine(SyvonixCommon.AppContext.ApplicationPath, Program), Install & Program)
            Next
            ' The old API gets known text, so the assert after the run can tell that the archive's
            ' copy replaced it.
            File.WriteAllText(Install & "SyvonixAPI.dll", "old api")
            ' Each entry holds "new " plus its name, for example "new SyvonixAPI.dll", which is
            ' exactly what the asserts after the run expect in the install folder.
            Using Archive As ZipArchive = ZipFile.Open(Install & "betaSyvonixCtrl.zip", ZipArchiveMode.Create)
                For Each Name As String In {"SyvonixAPI.dll", "SyvonixVistaCtrl.dll"}
                    Using Writer As New StreamWriter(Archive.CreateEntry(Name).Open())
                        Writer.Write("new " & Name)
                    End Using
                Next
            End Using
            ' The server must already run so the test can check that the update leaves it exited.
            Dim OldServer As Process = Site.StartServer()

            Dim Start As New ProcessStartInfo("mono", """" & Path.Combine(SyvonixCommon.AppContext.ApplicationPath, "BelneZa.exe") & """ /LiveUpdate") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Dim Updater As Process = Process.Start(Start)
            ' The output is read to its end before WaitForExit, so the updater cannot stall on a
            ' full redirected pipe.
            Dim Output As String = Updater.StandardOutput.ReadToEnd()
            Updater.WaitForExit()

            Assert.Equal(0, Updater.ExitCode)
            Assert.True(OldServer.HasExited)
            Assert.Equal("new SyvonixAPI.dll", File.ReadAllText(Install & "SyvonixAPI.dll"))
            Assert.Equal("new SyvonixVistaCtrl.dll", File.ReadAllText(Install & "SyvonixVistaCtrl.dll"))
            Assert.Contains("PostInstaller type|3;f|" & Install & "SyvonixAPI.dll>" & Install & "SyvonixVistaCtrl.dll", Output)
            ' The first server's output is not redirected into Output, so this banner must come
            ' from a server that the updater itself starts.
            Assert.Contains("SyvonixVistaServer stand-in running", Output)
            Assert.Contains("Close the SyvonixVistaServer application", Output)
            Assert.Contains("The database version was successfully updated!", Output)

            ' Single() throws unless exactly one mail file was dropped into the pickup folder.
            Dim Mail As String = File.ReadAllText(Directory.GetFiles(Site.Root & "Mail").Single())
            Assert.Matches("(?m)^From: .*liveupdate@vendor\.example", Mail)
            Assert.Matches("(?m)^To: .*liveupdate@vendor\.example", Mail)
            Assert.Contains("Subject: Syvonix - Beta SyvonixVista LiveUpdate", Mail)
            Assert.Contains("The live update was successfully done!", Mail)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheSwitchNothingIsInstalledNorSent()
        Using Site As New TestSite()
            ' The file is not a valid zip, and without /LiveUpdate it must stay the only file in
            ' Install, with no mail written.
            File.WriteAllText(Site.Root & "Install/betaSyvonixCtrl.zip", "not an archive")
            Assert.Equal(0, Site.Run("/IgnoreErrors"))
            Assert.Single(Directory.GetFiles(Site.Root & "Install"))
            Assert.Empty(Directory.GetFiles(Site.Root & "Mail"))
        End Using
    End Sub

End Class
