''' <summary>
''' Wraps JavaScript canvas objects (patterns, gradients, image data, paths and text metrics) as
''' classes built on CSScript and a DOMBase. Each method formats a call that begins with '.' and
''' hands it to the inherited Exec. Each property reads one value through Dec or Obj on every
''' access, so nothing is held on the .NET side. Calls with Decimal arguments are formatted through
''' FormattableString.Invariant, so numbers always use '.' and never split the argument list.
''' </summary>
Public Class CSCanvasPattern : Inherits CSScript
    Sub New(ByVal Browser As DOMBase)
        MyBase.New(Browser)
    End Sub

End Class
    
Public Class CSCanvasGradient : Inherits CSScript

    Public Sub addColorStop(offset As Decimal, color As String)
        ' The offset is written with '.' as the decimal separator, whatever the culture; color goes
        ' inside single quotes and must not contain one.
        Exec(FormattableString.Invariant($".addColorStop({offset},'{color}')"))
    End Sub

    Sub New(ByVal Browser As DOMBase)
        MyBase.New(Browser)
    End Sub


End Class

''' <summary>
''' Width and height give the pixel grid that data flattens row by row.
''' </summary>
Public Class CSImageData : Inherits CSScript
    Public ReadOnly Property height As Integer
        Get
            ' Uses the same Dec reader as CSTextMetrics, returned here as Integer.
            Return Dec("height")
        End Get
    End Property

    Public ReadOnly Property width As Integer
        Get
            Return Dec("width")
        End Get
    End Property

    Public ReadOnly Property data As Byte()
        Get
            ' JSON.stringify on a typed array gives an object keyed by index, so Array.from first
            ' makes a plain array. With four values per pixel, 10 by 10 image data returns 400
            ' bytes, rebuilt on each read.
            Return Obj(Of Byte())("JSON.stringify(Array.from($0.data))")
        End Get
    End Property

    Sub New(ByVal Browser As DOMBase)
        MyBase.New(Browser)
    End Sub
End Class

Public Class CSPath2D : Inherits CSScript

    Sub New(ByVal Browser As DOMBase)
        MyBase.New(Browser)
    End Sub


    Public Sub addPath(ByVal path As CSPath2D)
        ' The other path is named by its JSRef so the script uses that object; there are no
        ' numbers, so no invariant formatting is needed.
        Exec($".addPath({path.JSRef})")
    End Sub

    Public Sub arc(ByVal x As Decimal, ByVal y As Decimal, ByVal radius As Decimal, startAngle As Decimal, endAngle As Decimal, Optional counterclockwise As Boolean = False)
        ' Under a culture with ',' as decimal separator, 1.5 would print as 1,5 and become two
        ' arguments; Invariant keeps it 1.5.
        Exec(FormattableString.Invariant($".arc({x},{y},{radius},{startAngle},{endAngle},{Utilities.ToJS(counterclockwise)})"))
    End Sub

    ''' <summary>
    ''' arcTo starts from the current point, which an earlier moveTo or lineTo sets.
    ''' </summary>
    Public Sub arcTo(x1 As Decimal, y1 As Decimal, x2 As Decimal, y2 As Decimal, radius As Decimal)
        Exec(FormattableString.Invariant($".arcTo({x1},{y1},{x2},{y2},{radius})"))
    End Sub

    Public Sub bezierCurveTo(cp1x As Decimal, cp1y As Decimal, cp2x As Decimal, cp2y As Decimal, x As Decimal, y As Decimal)
        Exec(FormattableString.Invariant($".bezierCurveTo({cp1x},{cp1y},{cp2x},{cp2y},{x},{y})"))
    End Sub

    Public Sub closePath()
        Exec($".closePath()")
    End Sub

    ''' <summary>
    ''' Rotation and both angles are in radians, as the canvas API takes them; counterclockwise goes
    ''' through Utilities.ToJS.
    ''' </summary>
    Public Sub ellipse(x As Decimal, y As Decimal, radiusX As Decimal, radiusY As Decimal, rotation As Decimal, startAngle As Decimal, endAngle As Decimal, Optional counterclockwise As Boolean = False)
        Exec(FormattableString.Invariant($".ellipse({x},{y},{radiusX},{radiusY},{rotation},{startAngle},{endAngle},{Utilities.ToJS(counterclockwise)})"))
    End Sub

    Public Sub lineTo(x As Decimal, y As Decimal)
        Exec(FormattableString.Invariant($".lineTo({x},{y})"))
    End Sub

    Public Sub moveTo(x As Decimal, y As Decimal)
        Exec(FormattableString.Invariant($".moveTo({x},{y})"))
    End Sub

    Public Sub quadraticCurveTo(cpx As Decimal, cpy As Decimal, x As Decimal, y As Decimal)
        Exec(FormattableString.Invariant($".quadraticCurveTo({cpx},{cpy},{x},{y})"))
    End Sub

    Public Sub rect(x As Integer, y As Integer, width As Integer, height As Integer)
        ' Integer arguments carry no decimal separator, so plain interpolation is enough here.
        Exec($".rect({x},{y},{width},{height})")
    End Sub
End Class

''' <summary>
''' Each property reads Dec on every read; no values are cached.
''' </summary>
Public Class CSTextMetrics : Inherits CSScript
    Public ReadOnly Property actualBoundingBoxAscent As Decimal
        Get
            Return Dec("actualBoundingBoxAscent")
        End Get
    End Property

    Public ReadOnly Property actualBoundingBoxDescent As Decimal
        Get
            Return Dec("actualBoundingBoxDescent")
        End Get
    End Property

    Public ReadOnly Property actualBoundingBoxLeft As Decimal
        Get
            Return Dec("actualBoundingBoxLeft")
        End Get
    End Property

    Public ReadOnly Property actualBoundingBoxRight As Decimal
        Get
            Return Dec("actualBoundingBoxRight")
        End Get
    End Property

    Public ReadOnly Property alphabeticBaseline As Decimal
        Get
            Return Dec("alphabeticBaseline")
        End Get
    End Property

    Public ReadOnly Property emHeightAscent As Decimal
        Get
            Return Dec("emHeightAscent")
        End Get
    End Property

    Public ReadOnly Property emHeightDescent As Decimal
        Get
            Return Dec("emHeightDescent")
        End Get
    End Property

    Public ReadOnly Property fontBoundingBoxAscent As Decimal
        Get
            Return Dec("fontBoundingBoxAscent")
        End Get
    End Property

    Public ReadOnly Property fontBoundingBoxDescent As Decimal
        Get
            Return Dec("fontBoundingBoxDescent")
        End Get
    End Property

    Public ReadOnly Property hangingBaseline As Decimal
        Get
            Return Dec("hangingBaseline")
        End Get
    End Property

    Public ReadOnly Property ideographicBaseline As Decimal
        Get
            Return Dec("ideographicBaseline")
        End Get
    End Property

    ''' <summary>
    ''' This is the advance width of the measured text, as opposed to the bounding-box extents
    ''' above.
    ''' </summary>
    Public ReadOnly Property width As Decimal
        Get
            Return Dec("width")
        End Get
    End Property

    Sub New(ByVal Browser As DOMBase)
        MyBase.New(Browser)
    End Sub


 
End Class
