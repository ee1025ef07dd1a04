' Stand-in for the search-suggestion service that UrlTextbox asks (CSNavStrip.SuggestUrl): on 127.0.0.1, it answers
' ?q=QUERY in the service's format, ["QUERY",["suggestion",...]], completing the query's last word from a word list.
' Usage: SuggestServer PORT WORDLIST (one word a line); then CSNavStrip.SuggestUrl = "http://127.0.0.1:PORT/?hl={0}&q=".
Imports System.IO
Imports System.Net
Imports System.Web.Script.Serialization

Public Module Program
    Sub Main(Args As String())
        Start(CInt(Args(0)), Args(1))
        Console.WriteLine($"Suggestions on http://127.0.0.1:{Args(0)}/ (Ctrl+C stops)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Serves until the returned listener is closed.</summary>
    Public Function Start(Port As Integer, WordList As String) As HttpListener
        Dim Words = File.ReadAllLines(WordList).Select(Function(W) W.Trim).Where(Function(W) W > "").ToArray
        Dim Listener As New HttpListener
        Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
        Listener.Start()
        Task.Run(Sub()
                     While Listener.IsListening
                         Dim Context As HttpListenerContext
                         Try
                             Context = Listener.GetContext()
                         Catch
                             Exit While ' closed
                         End Try
                         Try
                             Dim Bytes = Text.Encoding.UTF8.GetBytes(Answer(If(Context.Request.QueryString("q"), ""), Words))
                             Context.Response.ContentType = "application/json; charset=utf-8"
                             Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                             Context.Response.Close()
                         Catch
                         End Try
                     End While
                 End Sub)
        Return Listener
    End Function

    ''' <summary>Up to 10 words that begin with the query's last word (any case), each after the query's other words.</summary>
    Public Function Answer(Query As String, Words As String()) As String
        Dim Head = Query.Substring(0, Query.LastIndexOf(" "c) + 1)
        Dim Last = Query.Substring(Head.Length)
        Dim Found = Words.Where(Function(W) W.StartsWith(Last, StringComparison.OrdinalIgnoreCase)).Take(10).Select(Function(W) Head & W)
        Return New JavaScriptSerializer().Serialize(New Object() {Query, Found.ToArray})
    End Function
End Module
