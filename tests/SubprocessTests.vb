Imports System.IO

''' <summary>The browser-subprocess program, started as Chromium starts it.</summary>
Public Class SubprocessTests
    <Fact>
    Public Sub RendererSubprocessExitsWithZero()
        ' tests/bin/CONFIG/net48 -> src/CefSharp/BrowserSubprocess/bin/CONFIG/net48
        Dim Here = New DirectoryInfo(Path.GetDirectoryName(GetType(SubprocessTests).Assembly.Location))
        ' The assembly folder is tests/bin/CONFIG/net48, so four Parent steps reach the root. The
        ' CONFIG and framework folder names are reused, so the exe matches the test build.
        Dim Exe = Path.Combine(Here.Parent.Parent.Parent.Parent.FullName, "src", "CefSharp", "BrowserSubprocess", "bin",
                               Here.Parent.Name, Here.Name, "CefSharp.BrowserSubprocess.exe")
        ' Standard error is read asynchronously before the wait, so a full pipe cannot stall the
        ' process. The text becomes the failure message.
        Using Run = Process.Start(New ProcessStartInfo("mono", $"""{Exe}"" --type=renderer") With {.UseShellExecute = False, .RedirectStandardError = True})
            Dim Errors = Run.StandardError.ReadToEndAsync()
            Assert.True(Run.WaitForExit(30000))
            Assert.True(Run.ExitCode = 0, Errors.Result)
        End Using
    End Sub
End Class
