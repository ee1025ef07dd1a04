' Stand-in for CefSharp: turns DevTools protocol values (script results, console arguments) into .NET values and back.
Imports System.Dynamic
Imports System.Globalization

Namespace CefSharp.Internals
    Friend Module JsValues
        ''' <summary>A value from deserialized JSON as CefSharp gives it: objects ExpandoObject, arrays List(Of Object),
        ''' whole numbers Integer (Long if too big), other numbers Double.</summary>
        Friend Function ToDotNet(v As Object) As Object
            If v Is Nothing Then Return Nothing
            Dim d = TryCast(v, IDictionary(Of String, Object))
            If d IsNot Nothing Then
                Dim e As IDictionary(Of String, Object) = New ExpandoObject
                For Each kv In d
                    e(kv.Key) = ToDotNet(kv.Value)
                Next
                Return e
            End If
            If TypeOf v Is String Then Return v
            Dim list = TryCast(v, IEnumerable)
            If list IsNot Nothing Then
                Dim l As New List(Of Object)
                For Each x In list
                    l.Add(ToDotNet(x))
                Next
                Return l
            End If
            Select Case True
                Case TypeOf v Is Integer, TypeOf v Is Boolean
                    Return v
                Case TypeOf v Is Long, TypeOf v Is Decimal, TypeOf v Is Double, TypeOf v Is Single
                    Return Number(Convert.ToDouble(v, CultureInfo.InvariantCulture), v)
            End Select
            Return v
        End Function

        Private Function Number(x As Double, original As Object) As Object
            If Not Double.IsNaN(x) AndAlso Not Double.IsInfinity(x) AndAlso Math.Floor(x) = x Then
                If x >= Integer.MinValue AndAlso x <= Integer.MaxValue Then Return CInt(x)
                If TypeOf original Is Long Then Return original
                If TypeOf original Is Decimal AndAlso x >= Long.MinValue AndAlso x <= Long.MaxValue Then Return Decimal.ToInt64(CDec(original))
            End If
            Return x
        End Function

        ''' <summary>The .NET value of a Runtime.RemoteObject evaluated with returnByValue.</summary>
        Friend Function FromRemote(ro As Dictionary(Of String, Object)) As Object
            If ro Is Nothing Then Return Nothing
            Dim u = TryCast(Cdp.Val(ro, "unserializableValue"), String)
            If u IsNot Nothing Then
                Select Case u
                    Case "NaN" : Return Double.NaN
                    Case "Infinity" : Return Double.PositiveInfinity
                    Case "-Infinity" : Return Double.NegativeInfinity
                    Case "-0" : Return 0
                End Select
                If u.EndsWith("n") Then
                    Dim l As Long
                    If Long.TryParse(u.TrimEnd("n"c), l) Then Return ToDotNet(l)
                    Return Double.Parse(u.TrimEnd("n"c), CultureInfo.InvariantCulture)
                End If
                Return u
            End If
            Return ToDotNet(Cdp.Val(ro, "value"))
        End Function

        ''' <summary>Text of an exceptionDetails object as a message.</summary>
        Friend Function ExceptionText(details As Dictionary(Of String, Object)) As String
            Dim ex = TryCast(Cdp.Val(details, "exception"), Dictionary(Of String, Object))
            Dim desc = TryCast(Cdp.Val(ex, "description"), String)
            If String.IsNullOrEmpty(desc) AndAlso ex IsNot Nothing AndAlso ex.ContainsKey("value") Then desc = Convert.ToString(Cdp.Val(ex, "value"), CultureInfo.InvariantCulture)
            If String.IsNullOrEmpty(desc) Then Return CStr(If(Cdp.Val(details, "text"), "Script error"))
            Dim nl = desc.IndexOf(vbLf)
            Return "Uncaught " & If(nl > 0, desc.Substring(0, nl), desc)
        End Function

        ''' <summary>A console argument as the page shows it with String(x).</summary>
        Friend Function ConsoleText(ro As Dictionary(Of String, Object)) As String
            Dim type = CStr(Cdp.Val(ro, "type"))
            Dim subtype = CStr(Cdp.Val(ro, "subtype"))
            Select Case type
                Case "string"
                    Return CStr(Cdp.Val(ro, "value"))
                Case "undefined"
                    Return "undefined"
                Case "boolean"
                    Return If(CBool(Cdp.Val(ro, "value")), "true", "false")
                Case "number", "bigint"
                    Return CStr(If(Cdp.Val(ro, "unserializableValue"), If(Cdp.Val(ro, "description"), Convert.ToString(Cdp.Val(ro, "value"), CultureInfo.InvariantCulture))))
                Case "object"
                    If subtype = "null" Then Return "null"
                    If subtype = "error" Then Return CStr(Cdp.Val(ro, "description"))
                    If subtype = "array" Then
                        Dim preview = TryCast(Cdp.Val(ro, "preview"), Dictionary(Of String, Object))
                        Dim props = TryCast(Cdp.Val(preview, "properties"), IEnumerable)
                        If props IsNot Nothing Then
                            Dim parts As New List(Of String)
                            For Each p As Dictionary(Of String, Object) In props
                                Dim t = CStr(Cdp.Val(p, "type"))
                                parts.Add(If(t = "undefined" OrElse CStr(Cdp.Val(p, "subtype")) = "null", "", CStr(Cdp.Val(p, "value"))))
                            Next
                            Return String.Join(",", parts)
                        End If
                    End If
                    Return "[object " & CStr(If(Cdp.Val(ro, "className"), "Object")) & "]"
            End Select
            Return CStr(If(Cdp.Val(ro, "description"), type))
        End Function

        ''' <summary>Console arguments joined by spaces, with the first argument's %s %d %i %f %o %O %c filled in.</summary>
        Friend Function ConsoleLine(args As IEnumerable) As String
            Dim items As New List(Of Dictionary(Of String, Object))
            If args IsNot Nothing Then
                For Each a As Dictionary(Of String, Object) In args
                    items.Add(a)
                Next
            End If
            If items.Count = 0 Then Return ""
            Dim first = ConsoleText(items(0))
            Dim used = 1
            If CStr(Cdp.Val(items(0), "type")) = "string" AndAlso first.Contains("%") Then
                Dim sb As New Text.StringBuilder
                Dim i = 0
                While i < first.Length
                    Dim c = first(i)
                    If c = "%"c AndAlso i + 1 < first.Length Then
                        Dim k = first(i + 1)
                        If k = "%"c Then
                            sb.Append("%"c) : i += 2 : Continue While
                        ElseIf "sdifoOc".IndexOf(k) >= 0 AndAlso used < items.Count Then
                            Dim t = ConsoleText(items(used))
                            used += 1
                            If k = "d"c OrElse k = "i"c Then
                                Dim dv As Double
                                If Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, dv) Then t = Math.Truncate(dv).ToString(CultureInfo.InvariantCulture) Else t = "NaN"
                            End If
                            If k <> "c"c Then sb.Append(t)
                            i += 2 : Continue While
                        End If
                    End If
                    sb.Append(c)
                    i += 1
                End While
                first = sb.ToString()
            End If
            Dim all As New List(Of String) From {first}
            For j = used To items.Count - 1
                all.Add(ConsoleText(items(j)))
            Next
            Return String.Join(" ", all)
        End Function

        ''' <summary>A .NET value made serializable for script (ExpandoObject becomes a dictionary).</summary>
        Friend Function ToJsonable(v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is String Then Return v
            Dim d = TryCast(v, IDictionary(Of String, Object))
            If d IsNot Nothing Then
                Dim r As New Dictionary(Of String, Object)
                For Each kv In d
                    r(kv.Key) = ToJsonable(kv.Value)
                Next
                Return r
            End If
            If TypeOf v Is IEnumerable AndAlso Not TypeOf v Is IDictionary Then
                Dim l As New List(Of Object)
                For Each x In DirectCast(v, IEnumerable)
                    l.Add(ToJsonable(x))
                Next
                Return l
            End If
            Return v
        End Function

        ''' <summary>JSON text of a .NET value, for building script.</summary>
        Friend Function ToJson(v As Object) As String
            Return Cdp.NewSerializer().Serialize(ToJsonable(v))
        End Function

        ''' <summary>A value from script (deserialized JSON) as a .NET parameter of the given type.</summary>
        Friend Function ToParameter(v As Object, t As Type) As Object
            If t.IsByRef Then t = t.GetElementType()
            If v Is Nothing Then Return If(t.IsValueType, Activator.CreateInstance(t), Nothing)
            Dim nt = Nullable.GetUnderlyingType(t)
            If nt IsNot Nothing Then t = nt
            If t Is GetType(Object) OrElse t Is GetType(ExpandoObject) OrElse t Is GetType(IDictionary(Of String, Object)) Then Return ToDotNet(v)
            If t.IsInstanceOfType(v) AndAlso Not TypeOf v Is IDictionary AndAlso Not TypeOf v Is ArrayList Then Return v
            If t Is GetType(String) Then
                If TypeOf v Is IDictionary OrElse TypeOf v Is IList Then Return Cdp.NewSerializer().Serialize(v)
                If TypeOf v Is Boolean Then Return If(CBool(v), "true", "false")
                Return Convert.ToString(v, CultureInfo.InvariantCulture)
            End If
            If t.IsEnum Then
                If TypeOf v Is String Then Return [Enum].Parse(t, CStr(v), True)
                Return [Enum].ToObject(t, Convert.ToInt64(v, CultureInfo.InvariantCulture))
            End If
            If TypeOf v Is IConvertible AndAlso GetType(IConvertible).IsAssignableFrom(t) Then
                Return Convert.ChangeType(v, t, CultureInfo.InvariantCulture)
            End If
            If t Is GetType(List(Of Object)) Then Return ToDotNet(v)
            Return Cdp.NewSerializer().ConvertToType(v, t)
        End Function
    End Module
End Namespace
