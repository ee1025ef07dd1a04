''' <summary>
''' Mirrors a DOM Range held on the script side: each member turns its arguments into script text
''' against JSRef and sends it through Exec or Eval, or reads a property. Node arguments are passed
''' by their JSRef, fragment results get a fresh CSDocumentFragment bound to the same DOMBase, and
''' node and range results come from DOMHost factories. The geometry readers turn the script's
''' rectangle objects into Rectangle values.
''' </summary>
Public Class CSRange
    Inherits CSScript
#Region "Enumerated Types"
    ''' <summary>
    ''' The values match the DOM Range comparison constants, because compareBoundaryPoints sends the
    ''' number unchanged.
    ''' </summary>
    Public Enum CSCompare
        START_TO_START = 0
        START_TO_END = 1
        END_TO_END = 2
        END_TO_START = 3
    End Enum

#End Region

#Region "Constructors"
    Public Sub New(Browser As DOMBase)
        MyBase.New(Browser)
    End Sub

#End Region

#Region "Methods"
    Public Function cloneContents() As CSDocumentFragment
        Return CType(New CSDocumentFragment(DOMBase).CreateJSRef($"={JSRef}.cloneContents()"), CSDocumentFragment)
    End Function
    Public Sub collapse(Optional ToStart As Boolean = False)
        Exec($".collapse({ToJS(ToStart)})")
    End Sub
    Public Function compareBoundaryPoints(How As CSCompare, Range As CSRange) As Integer
        ' How is sent as its number, e.g. END_TO_END as 2, and the script's answer of -1, 0 or 1
        ' under the DOM rules comes back through CInt.
        Return CInt(Eval($".compareBoundaryPoints({CInt(How)},{Range?.JSRef})"))
    End Function
    Public Function comparePoint(refNode As CSNode, Offset As Integer) As Integer
        ' The script answers -1 when the point is before the range, 0 when it is inside, and 1
        ' when it is after; CInt converts the reply.
        Return CInt(Eval($".comparePoint({refNode?.JSRef},{Offset})"))
    End Function
    Public Function createContextualFragment(tagString As String) As CSDocumentFragment
        ' tagString is escaped and placed inside single quotes so it reaches the script as one
        ' string literal.
        Return CType(New CSDocumentFragment(DOMBase).CreateJSRef($"={JSRef}.createContextualFragment('{EscapeS(tagString)}')"), CSDocumentFragment)
    End Function

    Public Sub deleteContents()
        Exec($".deleteContents()")
    End Sub
    Public Sub detach()
        Exec($".detach()")
    End Sub
    Public Function extractContents() As CSDocumentFragment
        Return CType(New CSDocumentFragment(DOMBase).CreateJSRef($"={JSRef}.extractContents()"), CSDocumentFragment)
    End Function
    Public Sub insertNode(NewNode As CSNode)
        Exec($".insertNode({NewNode?.JSRef})")
    End Sub
    Public Function intersectNode(RefNode As CSNode) As Boolean
        ' Maps to the script's intersectsNode, and CBool converts the reply.
        Return CBool(Eval($".intersectsNode({RefNode?.JSRef})"))
    End Function
    Public Function isPointInRange(RefNode As CSNode, Offset As Integer) As Boolean
        Return CBool(Eval($".isPointInRange({RefNode?.JSRef},{Offset})"))
    End Function
    Public Sub selectNode(RefNode As CSNode)
        Exec($".selectNode({RefNode?.JSRef})")
    End Sub
    Public Sub selectNodeContents(RefNode As CSNode)
        Exec($".selectNodeContents({RefNode?.JSRef})")
    End Sub
    Public Sub setEnd(EndNode As CSNode, EndOffset As Integer)
        Exec($".setEnd({EndNode?.JSRef},{EndOffset})")
    End Sub
    Public Sub setEndAfter(RefNode As CSNode)
        Exec($".setEndAfter({RefNode?.JSRef})")
    End Sub
    Public Sub setEndBefore(RefNode As CSNode)
        Exec($".setEndBefore({RefNode?.JSRef})")
    End Sub
    Public Sub setStart(StartNode As CSNode, StartOffset As Integer)
        Exec($".setStart({StartNode?.JSRef},{StartOffset})")
    End Sub
    Public Sub setStartAfter(RefNode As CSNode)
        Exec($".setStartAfter({RefNode?.JSRef})")
    End Sub
    Public Sub setStartBefore(RefNode As CSNode)
        Exec($".setStartBefore({RefNode?.JSRef})")
    End Sub
    Public Sub surroundContents(newParent As CSNode)
        Exec($".surroundContents({newParent?.JSRef})")
    End Sub


    Public Function toString() As String
        Return Eval($".toString()")
    End Function


#End Region

#Region "Properties"
    Public ReadOnly Property cloneRange As CSRange
        Get
            ' Each read asks the script for a new copy, so changing the returned range leaves this
            ' one as it was.
            Return DOMHost.NewRange($"={JSRef}.cloneRange()")
        End Get
    End Property
    Public ReadOnly Property collapsed As Boolean
        Get
            Return Me("collapsed")
        End Get
    End Property
    Public ReadOnly Property commonAncestorContainer As CSNode
        Get
            Return DOMHost.NewNode($"={JSRef}.commonAncestorContainer")
        End Get
    End Property
    Public ReadOnly Property endContainer() As CSNode
        Get
            Return DOMHost.NewNode($"={JSRef}.endContainer")
        End Get
    End Property

    Public ReadOnly Property endOffset() As Integer
        Get
            Return Int("endOffset")
        End Get
    End Property
    Public ReadOnly Property getBoundingClientRect() As Rectangle
        Get
            Dim Caret = Dict($"{JSRef}.getBoundingClientRect()")
            If (Caret Is Nothing) Then
                ' With no reply object this returns Nothing, which the caller receives as
                ' Rectangle's default value.
                Return Nothing
            Else
                ' CInt rounds to the nearest whole number and sends halves to the even one, so an
                ' x of 10.5 becomes 10 and 11.5 becomes 12.
                Return New Rectangle(CInt(Caret("x")), CInt(Caret("y")), CInt(Caret("width")), CInt(Caret("height")))
            End If
        End Get
    End Property

    Public ReadOnly Property getClientRects() As List(Of Rectangle)
        Get
            Dim Rectangles As New List(Of Rectangle)
            ' Each entry's Value is read by the keys x, y, width and height. Rectangles are added
            ' in the dictionary's enumeration order, and a Nothing reply leaves the list empty.
            Dim Lines = Dict($"{JSRef}.getClientRects()")
            If (Lines IsNot Nothing) Then
                For Each Line In Lines
                    Rectangles.Add(New Rectangle(CInt(Line.Value("x")), CInt(Line.Value("y")), CInt(Line.Value("width")), CInt(Line.Value("height"))))
                Next
            End If
            Return Rectangles
        End Get
    End Property

    Public ReadOnly Property startContainer() As CSNode
        Get
            Return DOMHost.NewNode($"={JSRef}.startContainer")
        End Get
    End Property

    Public ReadOnly Property startOffset() As Integer
        Get
            Return Int("startOffset")
        End Get
    End Property
#End Region

End Class
