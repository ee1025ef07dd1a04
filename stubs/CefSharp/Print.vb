' Stand-in for CefSharp: printing. PrintToPdfAsync writes Page.printToPDF's document to a file; Print makes that PDF in
' a temporary file and hands it to the system's lp command, or, where there is no lp, keeps the file and logs its path.
Imports CefSharp.Internals

Namespace CefSharp.WinForms
    Partial Public Class ChromiumWebBrowser
        Public Sub Print()
            Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "csbrowser-print-" & Guid.NewGuid.ToString("N") & ".pdf")
            PrintToPdfAsync(path).ContinueWith(
                Sub(t)
                    If Not t.Result Then Return
                    Dim lp = Environment.GetEnvironmentVariable("PATH").Split(IO.Path.PathSeparator).
                        Select(Function(d) IO.Path.Combine(d, "lp")).FirstOrDefault(AddressOf IO.File.Exists)
                    If lp Is Nothing Then
                        Console.WriteLine("Print: no lp command; the page was printed to " & path)
                        Return
                    End If
                    Try
                        Process.Start(New ProcessStartInfo(lp, """" & path & """") With {.UseShellExecute = False}).WaitForExit()
                    Catch ex As Exception
                        Console.Error.WriteLine("Print: lp failed (" & ex.Message & "); the page was printed to " & path)
                    End Try
                End Sub)
        End Sub

        ''' <summary>True once the page's PDF is written to path.</summary>
        Public Function PrintToPdfAsync(path As String) As Task(Of Boolean)
            Return Send("Page.printToPDF", Cdp.Dict("printBackground", True)).ContinueWith(
                Function(t)
                    Try
                        IO.File.WriteAllBytes(path, Convert.FromBase64String(CStr(t.Result("data"))))
                        Return True
                    Catch ex As Exception
                        Console.Error.WriteLine("PrintToPdf: " & If(TypeOf ex Is AggregateException, ex.InnerException, ex).Message)
                        Return False
                    End Try
                End Function)
        End Function
    End Class

    Partial Friend Class BrowserHost
        Public Sub Print() Implements IBrowserHost.Print
            Owner.Print()
        End Sub
    End Class
End Namespace
