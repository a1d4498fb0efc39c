Imports System.IO
Imports Xunit

Public Class PurgeTests
    <Fact>
    Public Sub OldFilesGoNewFilesAndWebConfigStay()
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        ' A fresh folder under the temp path for each run, so files from earlier or parallel runs
        ' can't affect what the purge finds.
        Dim folder = Path.Combine(Path.GetTempPath(), "purge" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        For Each name In {"old.pdf", "web.config", Path.Combine("sub", "old.pdf")}
            File.WriteAllText(Path.Combine(folder, name), "x")
            ' These three files are backdated three days, past the 48-hour limit in the config
            ' below, while new.pdf keeps the current time and so stays inside the limit.
            File.SetLastWriteTime(Path.Combine(folder, name), Now.AddDays(-3))
        Next
        File.WriteAllText(Path.Combine(folder, "new.pdf"), "x")
        ' The config is written next to LanmeDex.exe in the test output folder, and the hours
        ' attribute sets the age limit for the folder named inside it.
        File.WriteAllText(Path.Combine(bin, "purgeconfig.xml"), "<purge><folder hours=""48"">" & folder & "</folder></purge>")

        Dim purge = Process.Start(New ProcessStartInfo(Path.Combine(bin, "LanmeDex.exe")) With {.UseShellExecute = False})
        Assert.True(purge.WaitForExit(60000))

        Assert.False(File.Exists(Path.Combine(folder, "old.pdf")))
        Assert.True(File.Exists(Path.Combine(folder, "new.pdf")))
        Assert.True(File.Exists(Path.Combine(folder, "web.config")))
        ' The backdated copy in the sub folder survives, so as tested the purge works only on the
        ' named folder's top level.
        Assert.True(File.Exists(Path.Combine(folder, "sub", "old.pdf")))
        ' Each deletion must appear in purgeLog.txt beside the executable as "DELETED: " followed
        ' by the full path.
        Assert.Contains("DELETED: " & Path.Combine(folder, "old.pdf"), File.ReadAllText(Path.Combine(bin, "purgeLog.txt")))
        Directory.Delete(folder, True)
    End Sub
End Class
