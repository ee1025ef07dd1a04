' Wraps a browser canvas 2D drawing context by turning each .NET call into a line of JavaScript
' text. Drawing methods format their arguments into a call beginning with "." and pass it to Exec.
' Queries pass such text to Eval and convert the answer. State properties read and write through
' Txt, Dec and Bool under the JavaScript property name. Members that yield new canvas objects
' (gradients, patterns, paths, image data, text metrics) build a wrapper from an "=" expression
' that names this context's JSRef. DeferRendering and ApplyRendering bracket a batch: the first
' turns DeferObj on and empties Deferred, and the second turns it off and sends whatever Deferred
' holds in one ExecuteAsync call.
Imports System.ComponentModel

Public Class CSCanvasRenderingContext2D
    Inherits CSScript

    Sub New(Browser As DOMBase, RefId As String)
        MyBase.New(Browser, RefId)
    End Sub

    ''' <summary>
    ''' Ends a batch begun by DeferRendering. DeferObj is switched off first; the text held in
    ''' Deferred is then sent as one ExecuteAsync call and cleared, so calling ApplyRendering again
    ''' with nothing new collected sends nothing.
    ''' </summary>
    Public Sub ApplyRendering()
        MyBase.DeferObj = False
        ' An empty Deferred skips ExecuteAsync entirely, so no empty script is issued.
        If MyBase.Deferred.Length <> 0 Then
            MyBase.ExecuteAsync(MyBase.Deferred.ToString)
            MyBase.Deferred.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Numbers are formatted with the invariant culture so the decimal separator is always a point.
    ''' Under a culture such as de-DE, 1.5 would print as "1,5", and the JavaScript call would
    ''' receive two arguments instead of one. The Boolean goes through Utilities.ToJS because
    ''' Boolean.ToString gives "True"/"False", which are not JavaScript literals.
    ''' </summary>
    Public Sub arc(x As Decimal, y As Decimal, radius As Decimal, startAngle As Decimal, endAngle As Decimal, Optional counterclockwise As Boolean = False)
        Exec(String.Format(CultureInfo.InvariantCulture, ".arc({0},{1},{2},{3},{4},{5})", x, y, radius, startAngle, endAngle, Utilities.ToJS(counterclockwise)))
    End Sub

    Public Sub arcTo(x1 As Decimal, y1 As Decimal, x2 As Decimal, y2 As Decimal, radius As Decimal)
        Exec(String.Format(CultureInfo.InvariantCulture, ".arcTo({0},{1},{2},{3},{4})", x1, y1, x2, y2, radius))
    End Sub

    Public Sub beginPath()
        MyBase.Exec(".beginPath()")
    End Sub

    Public Sub bezierCurveTo(cp1x As Decimal, cp1y As Decimal, cp2x As Decimal, cp2y As Decimal, x As Decimal, y As Decimal)
        Exec(String.Format(CultureInfo.InvariantCulture, ".bezierCurveTo({0},{1},{2},{3},{4},{5})", cp1x, cp1y, cp2x, cp2y, x, y))
    End Sub

    ''' <summary>
    ''' Each read asks DOMHost.NewElement for a new wrapper around the expression for this context's
    ''' canvas; the property keeps nothing between reads.
    ''' </summary>
    Public ReadOnly Property canvas As CSCanvas
        Get
            Return MyBase.DOMHost.NewElement(String.Format("={0}.canvas", JSRef))
        End Get
    End Property

    Public Sub clearRect(x As Decimal, y As Decimal, width As Decimal, height As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".clearRect({0},{1},{2},{3})", x, y, width, height))
    End Sub

    ''' <summary>
    ''' fillRule defaults to "nonzero"; the other rule the canvas API accepts is "evenodd". The same
    ''' default applies to the path overload, fill and isPointInPath.
    ''' </summary>
    Public Sub clip(Optional fillRule As String = "nonzero")
        MyBase.Exec(String.Format(".clip('{0}')", fillRule))
    End Sub

    Public Sub clip(path As CSPath2D, Optional fillRule As String = "nonzero")
        MyBase.Exec(String.Format(".clip({0},'{1}')", path.JSRef, fillRule))
    End Sub

    Public Sub closePath()
        MyBase.Exec(".closePath()")
    End Sub

    ''' <summary>
    ''' Declared Default, so indexing the context with three Decimals, as ctx(0, 100, 100), returns
    ''' this gradient. The wrapper is created from an "=" expression that calls
    ''' createConicalGradient on this context's JSRef.
    ''' </summary>
    Default Public ReadOnly Property createConicalGradient(startAngle As Decimal, x As Decimal, y As Decimal) As CSCanvasGradient
        Get
            Return New CSCanvasGradient(MyBase.DOMBase).CreateJSRef(String.Format(CultureInfo.InvariantCulture, "={0}.createConicalGradient({1},{2},{3})", Me.JSRef, startAngle, x, y))
        End Get
    End Property

    ''' <summary>
    ''' Only the other image data's JSRef is passed. Under the canvas API the result takes that
    ''' object's width and height and starts blank; the pixels are not copied.
    ''' </summary>
    Public ReadOnly Property createImageData(imageData As CSImageData) As CSImageData
        Get
            Return New CSImageData(MyBase.DOMBase).CreateJSRef(String.Format("={0}.createImageData({1})", Me.JSRef, imageData.JSRef))
        End Get
    End Property

    Public ReadOnly Property createImageData(width As Integer, height As Integer) As CSImageData
        Get
            Return New CSImageData(MyBase.DOMBase).CreateJSRef(String.Format("={0}.createImageData({1},{2})", Me.JSRef, width, height))
        End Get
    End Property

    Public ReadOnly Property createLinearGradient(x0 As Decimal, y0 As Decimal, x1 As Decimal, y1 As Decimal) As CSCanvasGradient
        Get
            Return New CSCanvasGradient(MyBase.DOMBase).CreateJSRef(String.Format(CultureInfo.InvariantCulture, "={0}.createLinearGradient({1},{2},{3},{4})", Me.JSRef, x0, y0, x1, y1))
        End Get
    End Property

    ''' <summary>
    ''' Each createPath2D overload returns a new wrapper. The copy overload passes the source path's
    ''' JSRef to the Path2D constructor, and the SVG overload escapes the path text with
    ''' Utilities.EscapeS because it sits inside single quotes.
    ''' </summary>
    Public ReadOnly Property createPath2D() As CSPath2D
        Get
            Return New CSPath2D(MyBase.DOMBase).CreateJSRef("=new Path2D()")
        End Get
    End Property

    Public ReadOnly Property createPath2D(path As CSPath2D) As CSPath2D
        Get
            Return New CSPath2D(MyBase.DOMBase).CreateJSRef("=new Path2D(" + path.JSRef + ")")
        End Get
    End Property

    Public ReadOnly Property createPath2D(svgPath As String) As CSPath2D
        Get
            Return New CSPath2D(MyBase.DOMBase).CreateJSRef("=new Path2D('" + Utilities.EscapeS(svgPath) + "')")
        End Get
    End Property

    ''' <summary>
    ''' The image is referenced through its JSRef, and repeat is placed between single quotes as
    ''' given, e.g. "repeat" or "no-repeat".
    ''' </summary>
    Public ReadOnly Property createPattern(image As CSHTMLElement, repeat As String) As CSCanvasPattern
        Get
            Return New CSCanvasPattern(MyBase.DOMBase).CreateJSRef(String.Format("={0}.createPattern({1},'{2}')", Me.JSRef, image.JSRef, repeat))
        End Get
    End Property

    Public ReadOnly Property createRadialGradient(x0 As Decimal, y0 As Decimal, r0 As Decimal, x1 As Decimal, y1 As Decimal, r1 As Decimal) As CSCanvasGradient
        Get
            Return New CSCanvasGradient(MyBase.DOMBase).CreateJSRef(String.Format(CultureInfo.InvariantCulture, "={0}.createRadialGradient({1},{2},{3},{4},{5},{6})", Me.JSRef, x0, y0, r0, x1, y1, r1))
        End Get
    End Property

    ''' <summary>
    ''' Starts a batch: sets DeferObj and discards anything left in Deferred, so text gathered but
    ''' never applied is dropped rather than sent with the new batch. Among the members here, only
    ''' ApplyRendering sends Deferred.
    ''' </summary>
    Public Sub DeferRendering()
        MyBase.DeferObj = True
        MyBase.Deferred.Clear()
    End Sub

    Public Property direction() As String
        Get
            Return MyBase.Txt("direction")
        End Get
        Set(value As String)
            MyBase.Txt("direction") = value
        End Set
    End Property

    Public Sub drawFocusIfNeeded(element As CSElement)
        MyBase.Exec(String.Format(".drawFocusIfNeeded({0})", element.JSRef))
    End Sub

    Public Sub drawFocusIfNeeded(path As CSPath2D, element As CSElement)
        MyBase.Exec(String.Format(".drawFocusIfNeeded({0},{1})", path.JSRef, element.JSRef))
    End Sub

    ''' <summary>
    ''' image may be a String or a script wrapper; see Img. The overloads follow the canvas
    ''' drawImage forms: position only, position and size, or a source rectangle mapped into a
    ''' destination rectangle.
    ''' </summary>
    Public Sub drawImage(image As Object)
        MyBase.Exec(String.Format(".drawImage({0})", Img(image)))
    End Sub

    Public Sub drawImage(image As Object, dx As Decimal, dy As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".drawImage({0},{1},{2})", Img(image), dx, dy))
    End Sub

    Public Sub drawImage(image As Object, dx As Decimal, dy As Decimal, dWidth As Decimal, dHeight As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".drawImage({0},{1},{2},{3},{4})", Img(image), dx, dy, dWidth, dHeight))
    End Sub

    ''' <summary>
    ''' sx, sy, sWidth and sHeight select the part of the source. dx, dy, dWidth and dHeight set
    ''' where it is drawn and how large.
    ''' </summary>
    Public Sub drawImage(image As Object, sx As Decimal, sy As Decimal, sWidth As Decimal, sHeight As Decimal, dx As Decimal, dy As Decimal, dWidth As Decimal, dHeight As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".drawImage({0},{1},{2},{3},{4},{5},{6},{7},{8})", Img(image), sx, sy, sWidth, sHeight, dx, dy, dWidth, dHeight))
    End Sub

    Public Sub ellipse(x As Decimal, y As Decimal, radiusX As Decimal, radiusY As Decimal, rotation As Decimal, startAngle As Decimal, endAngle As Decimal, Optional counterclockwise As Boolean = False)
        Exec(String.Format(CultureInfo.InvariantCulture, ".ellipse({0},{1},{2},{3},{4},{5},{6},{7})", x, y, radiusX, radiusY, rotation, startAngle, endAngle, Utilities.ToJS(counterclockwise)))
    End Sub

    Public Sub fill(Optional fillRule As String = "nonzero")
        MyBase.Exec(String.Format(".fill('{0}')", fillRule))
    End Sub

    Public Sub fill(path As CSPath2D, Optional fillRule As String = "nonzero")
        MyBase.Exec(String.Format(".fill({0},'{1}')", path.JSRef, fillRule))
    End Sub

    Public Sub fillRect(x As Decimal, y As Decimal, width As Decimal, height As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".fillRect({0},{1},{2},{3})", x, y, width, height))
    End Sub

    ''' <summary>
    ''' Has no getter. A String becomes a quoted JavaScript literal such as 'red'. Any other value
    ''' is cast to CSScript and its JSRef is inserted unquoted, so a gradient from
    ''' createLinearGradient or a pattern can be assigned. A value that is neither makes CType throw
    ''' InvalidCastException.
    ''' </summary>
    Public WriteOnly Property fillStyle() As Object
        Set(value As Object)
            If TypeOf value Is String Then
                MyBase.Exec(String.Format(".fillStyle='{0}'", value))
            Else
                MyBase.Exec(String.Format(".fillStyle={0}", CType(value, CSScript).JSRef))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text is escaped with Utilities.EscapeS because it is placed inside single quotes in the
    ''' generated call. The maxWidth overload lets the canvas narrow the text to fit.
    ''' </summary>
    Public Sub fillText(text As String, x As Decimal, y As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".fillText('{0}',{1},{2})", Utilities.EscapeS(text), x, y))
    End Sub

    Public Sub fillText(text As String, x As Decimal, y As Decimal, maxWidth As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".fillText('{0}',{1},{2},{3})", Utilities.EscapeS(text), x, y, maxWidth))
    End Sub

    Public Property filter() As String
        Get
            Return MyBase.Txt("filter")
        End Get
        Set(value As String)
            MyBase.Txt("filter") = value
        End Set
    End Property

    Public Property font() As String
        Get
            Return MyBase.Txt("font")
        End Get
        Set(value As String)
            MyBase.Txt("font") = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the property as text and converts it with CDec, but writes through Dec. The other
    ''' Decimal properties below follow the same pattern.
    ''' </summary>
    Public Property globalAlpha() As Decimal
        Get
            Return CDec(MyBase.Txt("globalAlpha"))
        End Get
        Set(value As Decimal)
            MyBase.Dec("globalAlpha") = value
        End Set
    End Property

    Public Property globalCompositeOperation() As String
        Get
            Return MyBase.Txt("globalCompositeOperation")
        End Get
        Set(value As String)
            MyBase.Txt("globalCompositeOperation") = value
        End Set
    End Property

    ''' <summary>
    ''' CBool turns the returned text into a Boolean; setting goes through Bool.
    ''' </summary>
    Public Property imageSmoothingEnabled() As Boolean
        Get
            Return CBool(MyBase.Txt("imageSmoothingEnabled"))
        End Get
        Set(value As Boolean)
            MyBase.Bool("imageSmoothingEnabled") = value
        End Set
    End Property

    Public Property imageSmoothingQuality() As String
        Get
            Return MyBase.Txt("imageSmoothingQuality")
        End Get
        Set(value As String)
            MyBase.Txt("imageSmoothingQuality") = value
        End Set
    End Property

    ''' <summary>
    ''' Shared by every drawImage overload. A String is wrapped in single quotes. Any other object
    ''' must be a CSScript and contributes its JSRef, so an element wrapper refers to the live
    ''' element. Anything else makes CType throw InvalidCastException.
    ''' </summary>
    Private Function Img(Image As Object) As String
        If TypeOf (Image) Is String Then
            Return String.Format("'{0}'", Image)
        Else
            Return CType(Image, CSScript).JSRef
        End If
    End Function

    ''' <summary>
    ''' Eval returns the script's answer and CBool converts it. This overload tests the point
    ''' against the given path; the next one tests it against the context's current path.
    ''' </summary>
    Public Function isPointInPath(path As CSPath2D, x As Decimal, y As Decimal, Optional fillRule As String = "nonzero") As Boolean
        Return CBool(Eval(String.Format(CultureInfo.InvariantCulture, ".isPointInPath({0},{1},{2},'{3}')", path.JSRef, x, y, fillRule)))
    End Function

    Public Function isPointInPath(x As Decimal, y As Decimal, Optional fillRule As String = "nonzero") As Boolean
        Return CBool(MyBase.Eval(String.Format(CultureInfo.InvariantCulture, ".isPointInPath({0},{1},'{2}')", x, y, fillRule)))
    End Function

    ''' <summary>
    ''' Tests against the area the stroke would cover with the current line settings, such as
    ''' lineWidth, lineCap and lineJoin.
    ''' </summary>
    Public Function isPointInStroke(path As CSPath2D, x As Decimal, y As Decimal) As Boolean
        Return CBool(MyBase.Eval(String.Format(CultureInfo.InvariantCulture, ".isPointInStroke({0},{1},{2})", path.JSRef, x, y)))
    End Function

    Public Function isPointInStroke(x As Decimal, y As Decimal) As Boolean
        Return CBool(MyBase.Eval(String.Format(CultureInfo.InvariantCulture, ".isPointInStroke({0},{1})", x, y)))
    End Function

    Public Property lineCap() As String
        Get
            Return MyBase.Txt("lineCap")
        End Get
        Set(value As String)
            MyBase.Txt("lineCap") = value
        End Set
    End Property

    Public Property lineDashOffset() As Decimal
        Get
            Return CDec(MyBase.Txt("lineDashOffset"))
        End Get
        Set(value As Decimal)
            MyBase.Dec("lineDashOffset") = value
        End Set
    End Property

    Public Property lineJoin() As String
        Get
            Return MyBase.Txt("lineJoin")
        End Get
        Set(value As String)
            MyBase.Txt("lineJoin") = value
        End Set
    End Property

    Public Sub lineTo(x As Decimal, y As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".lineTo({0},{1})", x, y))
    End Sub

    Public Property lineWidth() As Decimal
        Get
            Return CDec(MyBase.Txt("lineWidth"))
        End Get
        Set(value As Decimal)
            MyBase.Dec("lineWidth") = value
        End Set
    End Property

    ''' <summary>
    ''' A Function rather than a property, but it works like the create members: the returned
    ''' CSTextMetrics wraps an "=" expression that calls measureText on this context with the
    ''' escaped text.
    ''' </summary>
    Public Function measureText(text As String) As CSTextMetrics
        Return New CSTextMetrics(MyBase.DOMBase).CreateJSRef(String.Format("={0}.measureText('{1}')", JSRef, Utilities.EscapeS(text)))
    End Function

    Public Property miterLimit() As Decimal
        Get
            Return CDec(MyBase.Txt("miterLimit"))
        End Get
        Set(value As Decimal)
            MyBase.Dec("miterLimit") = value
        End Set
    End Property

    Public Sub moveTo(x As Decimal, y As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".moveTo({0},{1})", x, y))
    End Sub

    Public Sub quadraticCurveTo(cpx As Decimal, cpy As Decimal, x As Decimal, y As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".quadraticCurveTo({0}, {1}, {2}, {3})", cpx, cpy, x, y))
    End Sub

    Public Sub rect(x As Decimal, y As Decimal, width As Decimal, height As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".rect({0},{1},{2},{3})", x, y, width, height))
    End Sub

    Public Property shadowBlur() As Decimal
        Get
            Return CDec(MyBase.Txt("shadowBlur"))
        End Get
        Set(value As Decimal)
            MyBase.Dec("shadowBlur") = value
        End Set
    End Property

    Public Property shadowColor() As String
        Get
            Return MyBase.Txt("shadowColor")
        End Get
        Set(value As String)
            MyBase.Txt("shadowColor") = value
        End Set
    End Property

    Public Property shadowOffsetX() As Decimal
        Get
            Return CDec(MyBase.Txt("shadowOffsetX"))
        End Get
        Set(value As Decimal)
            MyBase.Dec("shadowOffsetX") = value
        End Set
    End Property

    Public Property shadowOffsetY() As Decimal
        Get
            Return CDec(MyBase.Txt("shadowOffsetY"))
        End Get
        Set(value As Decimal)
            MyBase.Dec("shadowOffsetY") = value
        End Set
    End Property

    ''' <summary>
    ''' Strokes the current path. The overload strokes a Path2D wrapper instead, and the canvas
    ''' leaves the current path as it is.
    ''' </summary>
    Public Sub stroke()
        MyBase.Exec(".stroke()")
    End Sub

    Public Sub stroke(path As CSPath2D)
        MyBase.Exec(String.Format(".stroke({0})", path.JSRef))
    End Sub

    Public Sub strokeRect(x As Decimal, y As Decimal, width As Decimal, height As Decimal)
        MyBase.Exec(String.Format(CultureInfo.InvariantCulture, ".strokeRect({0},{1},{2},{3})", x, y, width, height))
    End Sub

    ''' <summary>
    ''' Same rules as fillStyle: a String becomes a quoted literal, and anything else must be a
    ''' CSScript whose JSRef is used.
    ''' </summary>
    Public WriteOnly Property strokeStyle() As Object
        Set(value As Object)
            If TypeOf value Is String Then
                MyBase.Exec(String.Format(".strokeStyle='{0}'", value))
            Else
                MyBase.Exec(String.Format(".strokeStyle={0}", CType(value, CSScript).JSRef))
            End If
        End Set
    End Property

    Public Property textAlign() As String
        Get
            Return MyBase.Txt("textAlign")
        End Get
        Set(value As String)
            MyBase.Txt("textAlign") = value
        End Set
    End Property

    Public Property textBaseline() As String
        Get
            Return MyBase.Txt("textBaseline")
        End Get
        Set(value As String)
            MyBase.Txt("textBaseline") = value
        End Set
    End Property
End Class
