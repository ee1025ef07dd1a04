' Shared helpers for the browser wrapper, grouped around a few pieces of module state. One
' JavaScriptSerializer handles JSON text for LoadData, SaveData, ToJson, FromJson and ToType, and
' every failure there is turned into Nothing or False rather than thrown. Epoch anchors the
' Unix-time conversions, and one Stopwatch backs the timing messages. The escaping helpers prepare
' text for JavaScript string literals, UnEscape reverses JSON-style escapes, and the path builders
' produce the rounded outlines used for painting. AutoFill passwords pass through the optional
' Encrypter and Decrypter delegates, and per-user settings live under one registry key.
Imports System.Web.Script.Serialization

Imports CefSharp
Imports CefSharp.Handler
Imports System.IO
Imports CefSharp.Internals
Imports System.Net
Imports System.Text
Imports Microsoft.Win32

Public Module Utilities
    ''' <summary>
    ''' Blocks until Task completes by handing it to a WaitTask whose TimeOut is given in
    ''' milliseconds, 5000 by default.
    ''' </summary>
    Public Sub Await(Task As Task, Optional TimeOut As Integer = 5000)
        Dim Tmp As New WaitTask(Nothing) With {.TimeOut = TimeOut}
        Tmp.Wait(Task)
    End Sub


    ''' <summary>
    ''' Same wait, returning whatever WaitTask.Wait yields for the typed task.
    ''' </summary>
    Public Function Await(Of T)(Task As Task(Of T), Optional TimeOut As Integer = 5000) As T
        Dim Tmp As New WaitTask(Nothing) With {.TimeOut = TimeOut}
        Await = Tmp.Wait(Task)
    End Function

    Private Const QT As String = ControlChars.Quote
    ''' <summary>
    ''' The three TLS versions combined into one flag value.
    ''' </summary>
    Private Const TLSAll As SecurityProtocolType = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
    ''' <summary>
    ''' Kind is Unspecified, and both FromUnix and ToUTC measure from this value without any
    ''' time-zone adjustment.
    ''' </summary>
    Private Epoch As New DateTime(1970, 1, 1)
    Private Serializer As New JavaScriptSerializer()
    ''' <summary>
    ''' One stopwatch shared by StartWatch, ShowWatch and StopWatch, so nested timings overwrite
    ''' each other.
    ''' </summary>
    Private Watch As New Stopwatch()
    ''' <summary>
    ''' Passes straight through to Locals.AutoUrlList; assigning replaces the whole list.
    ''' </summary>
    Public Property AutoUrlItems As List(Of AutoUrlItem)
        Get
            Return Locals.AutoUrlList
        End Get
        Set(ByVal value As List(Of AutoUrlItem))
            Locals.AutoUrlList = value
        End Set
    End Property

    Public ReadOnly Property Is64BitProcess As Boolean
        Get
            Return Environment.Is64BitProcess
        End Get
    End Property

    Public Sub SetSecurity()
        ' The comparison is on the whole flag value, so any other combination, even one with extra
        ' protocols, is replaced by exactly TLSAll.
        If ServicePointManager.SecurityProtocol <> TLSAll Then
            ServicePointManager.SecurityProtocol = TLSAll
        End If
    End Sub

    ''' <summary>
    ''' Member names match the DOM's selection direction strings, so ToString gives the value
    ''' JavaScript expects.
    ''' </summary>
    Public Enum CSSelectionDirection
        none
        forward
        backward
    End Enum

    ''' <summary>
    ''' Names match the DOM setRangeText select modes; select and end are bracketed because they are
    ''' Visual Basic keywords.
    ''' </summary>
    Public Enum CSSelectMode
        preserve
        [select]
        start
        [end]
    End Enum

    Public Enum AutoListChangedType
        Updated
        Added
    End Enum

    ''' <summary>
    ''' Sorting uses Title but equality uses Url. A list's Contains or IndexOf therefore treats two
    ''' items with the same Url and different titles as the same item.
    ''' </summary>
    <Serializable>
    Public Structure AutoUrlItem
        Implements IComparable(Of AutoUrlItem), IEquatable(Of AutoUrlItem)
        Public Icon As Image
        Public Url As String
        Public Title As String
        Public Search As String

        Public Function CompareTo(other As AutoUrlItem) As Integer Implements IComparable(Of AutoUrlItem).CompareTo
            Return Title.CompareTo(other.Title)
        End Function

        Public Overloads Function Equals(other As AutoUrlItem) As Boolean Implements IEquatable(Of AutoUrlItem).Equals
            Return Url.Equals(other.Url)
        End Function
    End Structure

    ''' <summary>
    ''' Each of these casts throws InvalidCastException when the element is not that concrete type.
    ''' </summary>
    Public Function CSForm(Element As CSElement) As CSForm
        Return DirectCast(Element, CSForm)
    End Function

    Public Function CSHTMLElement(Element As CSElement) As CSHTMLElement
        Return DirectCast(Element, CSHTMLElement)
    End Function

    Public Function CSInput(Element As CSElement) As CSInput
        Return DirectCast(Element, CSInput)
    End Function

    Public Function CSSelect(Element As CSElement) As CSSelect
        Return DirectCast(Element, CSSelect)
    End Function

    Public Function CSAnchor(Element As CSElement) As CSAnchor
        Return DirectCast(Element, CSAnchor)
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match on the option text. The first match is marked selected and
    ''' returned, and Nothing means no option matched, leaving the selection untouched.
    ''' </summary>
    Public Function SelectByText(Element As CSSelect, Text As String) As CSOption
        For Each CSOption As CSOption In Element.options
            If CSOption.text = Text Then
                CSOption.selected = True

                SelectByText = CSOption
                Exit Function
            End If
        Next

        SelectByText = Nothing
    End Function

    Public Function SelectByValue(Element As CSSelect, Value As String) As CSOption
        For Each CSOption As CSOption In Element.options
            If CSOption.value = Value Then
                CSOption.selected = True

                SelectByValue = CSOption
                Exit Function
            End If
        Next

        SelectByValue = Nothing
    End Function

    Public Function SelectedItem(Element As CSSelect) As CSOption
        ' Wraps the JavaScript expression JSRef.selectedOptions[0], with the leading = passed to
        ' NewElement as written.
        SelectedItem = DirectCast(Element.DOMHost.NewElement($"={Element.JSRef}.selectedOptions[0]"), CSOption)
    End Function

    Friend Sub StartWatch(Optional Msg As String = "")
        ' Reset, then print (showing zero), then start, so each later ShowWatch reports time since
        ' this call.
        Watch.Reset()
        ShowWatch(Msg)
        Watch.Start()
    End Sub

    Friend Sub ShowWatch(Optional Msg As String = "")
        Console.WriteLine($"{Msg}: {Watch.Elapsed.ToString}")
    End Sub

    Friend Sub StopWatch(Optional Msg As String = "")
        Watch.Stop()
        ShowWatch(Msg)
    End Sub

    ''' <summary>
    ''' A closed rounded rectangle with 7-pixel corner arcs inside Size less 2. For 100x30, Width is
    ''' 98 and Height is 28, so the right arcs start at x 91 and the bottom arcs at y 21.
    ''' </summary>
    Friend Function BorderPath(Size As Size) As Drawing2D.GraphicsPath
        BorderPath = New Drawing2D.GraphicsPath()
        Dim Width As Integer = Size.Width - 2
        Dim Height As Integer = Size.Height - 2
        Dim Round As Integer = 7
        With BorderPath
            .AddArc(0, 0, Round, Round, 180, 90)
            .AddArc(Width - Round, 0, Round, Round, 270, 90)
            .AddArc(Width - Round, Height - Round, Round, Round, 0, 90)
            .AddArc(0, Height - Round, Round, Round, 90, 90)
            .CloseFigure()
        End With
    End Function

    Friend Function BorderRegion(Size As Size) As Region
        ' A GDI region covering the full size, with a 6x6 corner ellipse.
        Return Region.FromHrgn(CreateRoundRectRgn(0, 0, Size.Width, Size.Height, 6, 6))
    End Function

    ''' <summary>
    ''' Like BorderPath but with 5-pixel arcs; the left arcs start at x 2 and the width is reduced
    ''' by 3.
    ''' </summary>
    Friend Function MenuPath(Size As Size) As Drawing2D.GraphicsPath
        MenuPath = New Drawing2D.GraphicsPath()
        Dim Width As Integer = Size.Width - 3
        Dim Height As Integer = Size.Height - 2
        Dim Round As Integer = 5
        With MenuPath
            .AddArc(2, 0, Round, Round, 180, 90)
            .AddArc(Width - Round, 0, Round, Round, 270, 90)
            .AddArc(Width - Round, Height - Round, Round, Round, 0, 90)
            .AddArc(2, Height - Round, Round, Round, 90, 90)
            .CloseFigure()
        End With
    End Function

    ''' <summary>
    ''' Traces up the left edge, around two top corners of Radius size, and down the right edge. No
    ''' CloseFigure is called, so the bottom stays open where the tab meets its page.
    ''' </summary>
    Friend Function TabPath(Size As Size, Radius As Integer) As Drawing2D.GraphicsPath
        TabPath = New Drawing2D.GraphicsPath()
        Dim Width As Integer = Size.Width - 1
        Dim Height As Integer = Size.Height - 1
        Dim Round As Integer = Radius
        With TabPath
            .AddLine(0, Height, 0, Round)
            .AddArc(0, 0, Round, Round, 180, 90)
            .AddArc(Width - Round, 0, Round, Round, 270, 90)
            .AddLine(Width, Round, Width, Height)
        End With
    End Function

    Friend Sub SetValue(Data As Dictionary(Of String, Object), Key As String, Value As Object)
        ' A dotted key walks into nested dictionaries, creating missing levels. Setting a.b.c to 5
        ' on an empty Data leaves Data("a")("b")("c") = 5. An existing intermediate value that is
        ' not a dictionary makes CType throw.
        Dim Parts() As String = Key.Split("."c)
        For I = 0 To Parts.Length - 1
            Key = Parts(I)
            ' The last segment is found by its position, so "x.x" sets Data("x")("x").
            If I = Parts.Length - 1 Then
                If Data.ContainsKey(Key) Then
                    Data(Key) = Value
                Else
                    Data.Add(Key, Value)
                End If
            Else
                If Not Data.ContainsKey(Key) Then
                    Data.Add(Key, New Dictionary(Of String, Object))
                End If
                ' Data is ByVal, so moving it down a level here never changes the caller's
                ' reference.
                Data = CType(Data(Key), Dictionary(Of String, Object))
            End If
        Next
    End Sub

    Friend Function ToHTML(Text As String) As String
        If Text Is Nothing Then
            Return ""
        Else
            ' CR, LF and tab are removed outright, not replaced with spaces.
            Return Text.Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "")
        End If
    End Function

    Friend Function ToJS(Value As Boolean) As String
        ' Gives true or false, the JavaScript literal spelling.
        Return Value.ToString.ToLower
    End Function

    ''' <summary>
    ''' Meant for text placed inside a double-quoted JavaScript string; backslashes, the quote
    ''' character and line breaks are escaped (EscapeS does the same for single quotes).
    ''' </summary>
    Friend Function EscapeD(Text As String) As String
        If Text Is Nothing Then
            EscapeD = ""
        Else
            ' Backslashes are doubled first; doing it later would also double the ones just added
            ' before quotes. With this order, a"b becomes a\"b.
            EscapeD = Text.Replace("\", "\\").Replace(QT, "\" & QT).Replace(vbCr, "\r").Replace(vbLf, "\n")
        End If
    End Function

    Friend Function EscapeS(Text As String) As String
        If Text Is Nothing Then
            EscapeS = ""
        Else
            EscapeS = Text.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End If
    End Function

    Friend Function RemoveD(Text As String) As String
        If Text Is Nothing Then
            RemoveD = ""
        Else
            ' Removes every double quote anywhere in the text.
            RemoveD = Text.Replace(QT, "")
        End If
    End Function

    ''' <summary>
    ''' Convert Unix Time to System.DateTime.
    ''' </summary>
    ''' <param name="Milliseconds">The number of Milliseconds since Jan 1st, 1970.</param>
    Public Function FromUnix(Milliseconds As Long) As DateTime
        ' 1500 gives one and a half seconds after Epoch. CSFileList.lastModified is a Long, so it
        ' comes through this overload as milliseconds.
        Return Epoch.AddMilliseconds(Milliseconds)
    End Function

    ''' <summary>
    ''' Convert Unix Time to System.DateTime.
    ''' </summary>
    ''' <param name="Seconds">The number of Seconds since Jan 1st, 1970.</param>
    Public Function FromUnix(Seconds As Double) As DateTime
        Return Epoch.AddSeconds(Seconds)
    End Function

    ''' <summary>
    ''' Convert System.DateTime to Unix Time.
    ''' </summary>
    ''' <param name="Time">The System.DateTime.</param>
    ''' <returns>The number of Seconds since Jan 1st, 1970.</returns>
    Public Function ToUTC(Time As DateTime) As Double
        ' Seconds since Epoch, fractional part kept; Kind is ignored, so a local time is not
        ' shifted to UTC first.
        Return Time.Subtract(Epoch).TotalSeconds
    End Function

    Public Function ToBase64(Text As String) As String
        ' The text is encoded as UTF-8, so non-ASCII characters keep their bytes.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(Text))
    End Function

    ''' <summary>
    ''' While Encrypter and Decrypter are Nothing, GetPassword and SetPassword store and return
    ''' passwords unchanged.
    ''' </summary>
    Public Delegate Function DecryptCallback(Encrypted As String) As String
    Public Delegate Function EncryptCallback(Password As String) As String

    Public Decrypter As DecryptCallback
    Public Encrypter As EncryptCallback

    Friend Function IsClass(Value As String) As Boolean
        If Value Is Nothing Then
            Return False
        Else
            ' True only for text starting with { and ending with }; a lone { also qualifies
            ' because one character is both ends.
            Return Value.StartsWith("{") And Value.EndsWith("}")
        End If
    End Function

    ''' <summary>
    ''' Lowercase field names match the JSON keys of a browser File object, so deserialization fills
    ''' them directly.
    ''' </summary>
    Public Structure CSFileList
        Public name As String
        Public lastModified As Long
        Public ReadOnly Property lastModifiedDate As DateTime
            Get
                Return FromUnix(lastModified)
            End Get
        End Property
        Public size As Long
        Public type As String
    End Structure

    Public Enum PageContentStatus
        Unknown
        Mixed
        Secure
        Insecure
    End Enum

    Public Structure WindowLoadingArgs
        Public Window As CSWindow
        Public Url As String
        Public Name As String
    End Structure

    Public Structure AutoFillItem
        Implements IComparable(Of AutoFillItem)
        Public Domain As String
        Public UserName As String
        Public UserValue As String
        Public PassName As String
        Public PassValue As String

        Public Function CompareTo(ByVal other As AutoFillItem) As Integer Implements IComparable(Of AutoFillItem).CompareTo
            ' Nothing compares like an empty string here. An item with an empty user name compares
            ' as equal to every other item, so sorting leaves it wherever it falls.
            If UserValue > "" And other.UserValue > "" Then
                Return UserValue.CompareTo(other.UserValue)
            Else
                Return 0
            End If
        End Function
    End Structure

    Friend Function LoadData(Of T)(Path As String) As T
        ' A missing file, unreadable text or JSON of the wrong shape all give Nothing, which is
        ' the default value for a value-type T.
        Try
            Return Serializer.Deserialize(Of T)(File.ReadAllText(Path))
        Catch
            Return Nothing
        End Try
    End Function

    Friend Function LoadData(Path As String) As Dictionary(Of String, Object)
        Try
            Return Serializer.Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(Path))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' False when the file could not be written.
    ''' </summary>
    Friend Function SaveData(Data As Object, Path As String) As Boolean
        ' Serialize and write errors are both caught and reported only through the return value.
        Try
            File.WriteAllText(Path, Serializer.Serialize(Data))
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Structure JavascriptMessageArgs
        Public Message As Object
        Public Response As Object
        Public Overrides Function ToString() As String
            Return Message.ToString
        End Function

        Public Function ToType(Of T)() As T
            ' Only an ExpandoObject message is converted; any other message gives the default of
            ' T.
            If TypeOf Message Is Dynamic.ExpandoObject Then
                Return Utilities.ToType(Of T)(DirectCast(Message, Dynamic.ExpandoObject))
            Else
                Return Nothing
            End If
        End Function

    End Structure

    Public Function ToJson(Data As Object) As String
        Return Serializer.Serialize(Data)
    End Function

    ''' <summary>
    ''' Parse errors are printed to the console and give Nothing instead of throwing.
    ''' </summary>
    Public Function FromJson(Json As String) As Dictionary(Of String, Object)
        Try
            Return Serializer.Deserialize(Of Dictionary(Of String, Object))(Json)
        Catch Ex As Exception
            Console.WriteLine(Ex.Message)
            Return Nothing
        End Try
    End Function

    Public Function FromJson(Of T)(Json As String) As T
        Try
            Return Serializer.Deserialize(Of T)(Json)
        Catch Ex As Exception
            Console.WriteLine(Ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Conversion errors are printed and give the default of T.
    ''' </summary>
    Public Function ToType(Of T)(Data As Dynamic.ExpandoObject) As T
        Try
            Return Serializer.ConvertToType(Of T)(Data)
        Catch Ex As Exception
            Console.WriteLine(Ex.Message)
            Return Nothing
        End Try
    End Function

    Public Property Registry(Section As String, Name As String) As String
        Get
            Try
                ' Values live under HKEY_CURRENT_USER\Software\CEFView\Section. A missing key
                ' makes Root Nothing, and the resulting exception gives an empty string. A missing
                ' value inside an existing key gives Nothing through CStr.
                Using Root As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("Software\CEFView\" & Section)
                    Return CStr(Root.GetValue(Name))
                End Using
            Catch Ex As Exception
                Return ""
            End Try
        End Get
        Set(value As String)
            Try
                ' CreateSubKey makes the key path when it is absent; any write error is swallowed.
                Using Root As RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey("Software\CEFView\" & Section)
                    Root.SetValue(Name, value)
                End Using
            Catch
                ' Ignore
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Downloads the image at Url and scales it to 24x24. Any failure, network or image decoding,
    ''' returns the bundled Internet_24 resource.
    ''' </summary>
    Public Function FetchFavicon(Url As String) As Image
        Using Client As New Net.WebClient()
            Try
                Using Stream As IO.Stream = Client.OpenRead(Url)
                    Using Icon As Image = Image.FromStream(Stream)
                        Stream.Close()
                        ' The scaled Bitmap is a new image, so it stays usable after the source
                        ' image and stream are disposed.
                        Return New Drawing.Bitmap(Icon, 24, 24)
                    End Using
                End Using
            Catch Ex As Exception
                Return My.Resources.Internet_24
            End Try
        End Using
    End Function

    Friend Function IsAutoInput(Elem As CSHTMLElement) As Boolean
        ' A substring test, so text, email and password match. An empty type, or a fragment such
        ' as mail, also counts as a match.
        Return "textemailpassword".Contains(Elem.Txt("type"))
    End Function

    ''' <summary>
    ''' Any read failure gives an empty string, indistinguishable from an empty file.
    ''' </summary>
    Public Function ReadText(Path As String) As String
        Try
            Return File.ReadAllText(Path)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' False on any write failure, with no message.
    ''' </summary>
    Public Function WriteText(Path As String, Text As String) As Boolean
        Try
            File.WriteAllText(Path, Text)
            Return True
        Catch
            Return False
        End Try
    End Function

    Friend Function UnEscape(Text As String) As String
        ' Text > "" is False for both Nothing and an empty string, which return an empty string.
        If Text > "" Then
            ' One quote is taken from each end before decoding: input "ab" with its surrounding
            ' quotes returns ab, and escaped quotes stay.
            If Text.Length > 1 AndAlso Text.StartsWith(QT) AndAlso Text.EndsWith(QT) Then Text = Text.Substring(1, Text.Length - 2)
            Dim Result As New StringBuilder()
            For X As Integer = 0 To Text.Count - 1
                If Text(X) = "\"c Then
                    X += 1
                    Select Case Text(X)
                        Case "u"c
                            Result.Append(ChrW(CInt("&h" & Text.Substring(X + 1, 4))))
                            X += 4
                        Case "n"c
                            Result.Append(vbLf)
                        Case "r"c
                            Result.Append(vbCr)
                        Case "t"c
                            Result.Append(vbTab)
                        Case ControlChars.Quote
                            Result.Append(QT)
                        ' Any other escaped character is kept as itself, so \\ gives one backslash
                        ' and \/ gives /.
                        Case Else
                            Result.Append(Text(X))
                    End Select
                Else
                    Result.Append(Text(X))
                End If
            Next
            Return Result.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The password of an AutoFillItem is kept as Encrypter made it; both stay plain while unset.
    ''' </summary>
    Public Function GetPassword(Item As AutoFillItem) As String
        ' Empty and Nothing values never reach the delegates: Nothing is returned as an empty
        ' string, and an empty value round-trips unchanged.
        If Decrypter Is Nothing Or Item.PassValue = "" Then Return If(Item.PassValue, "")
        Return Decrypter(Item.PassValue)
    End Function

    Public Sub SetPassword(ByRef Item As AutoFillItem, Value As String)
        ' Or evaluates both sides, which is harmless here since neither side has effects.
        If Encrypter Is Nothing Or Value = "" Then Item.PassValue = Value Else Item.PassValue = Encrypter(Value)
    End Sub

    Public Function ToDots(Text As String) As String
        ' One bullet (U+2022) per character, for masking a password; Len of Nothing is 0, giving
        ' an empty string.
        Return New String(ChrW(&H2022), Len(Text))
    End Function

    ''' <summary>The text of a saved login in AutoFill's menu: its user name.</summary>
    Friend Function ToMenu(Item As AutoFillItem) As String
        Return Item.UserValue
    End Function

End Module
