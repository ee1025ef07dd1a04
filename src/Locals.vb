''' <summary>
''' State shared by all views of the process.
''' </summary>
Friend Module Locals
    ''' <summary>
    ''' The visited addresses that UrlTextbox suggests from (Utilities.AutoUrlItems).
    ''' </summary>
    Friend AutoUrlList As New List(Of AutoUrlItem)
    ''' <summary>
    ''' The count that the DOM host's clean-up log prints.
    ''' </summary>
    Friend ScriptsPending As Integer

    ''' <summary>
    ''' The site key that saved logins match on: the address's host without a leading "www.",
    ''' "" when the address has no host or is not a valid absolute address.
    ''' </summary>
    Friend Function Domain(Url As String) As String
        Dim Address As Uri = Nothing
        If Not Uri.TryCreate(Url, UriKind.Absolute, Address) Then Return ""
        Dim Host = Address.Host.ToLowerInvariant()
        If Host.StartsWith("www.") Then Host = Host.Substring(4)
        Return Host
    End Function
End Module
