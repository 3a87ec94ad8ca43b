''' <summary>
''' Integer and single-precision value types for points, sizes and rectangles, with Rectangle built
''' from X, Y, Width and Height. Rectangle can be built from a Point and a Size, and its Location
''' and Size properties rebuild them. Its edge properties, containment tests and Union all work from
''' X+Width and Y+Height. Containing a rectangle counts the far edges as inside, while containing a
''' point does not, so the two Contains overloads can disagree along the right and bottom edges.
''' </summary>
Public Structure Point

    Public X As Integer
    Public Y As Integer
    Public Sub New(xx As Integer, yy As Integer)
        X = xx
        Y = yy
    End Sub
    ''' <summary>
    ''' Never assigned, so it keeps the default value (0,0).
    ''' </summary>
    Public Shared ReadOnly Empty As Point
End Structure

Public Structure PointF
    Public X As Single
    Public Y As Single
    Public Sub New(xx As Single, yy As Single)
        X = xx
        Y = yy
    End Sub
    Public Shared ReadOnly Empty As PointF
End Structure

Public Structure Rectangle
    Public X As Integer
    Public Y As Integer
    Public Width As Integer
    Public Height As Integer
    ''' <summary>
    ''' The parameterless constructor leaves all four fields zero.
    ''' </summary>
    Public Shared Empty As Rectangle = New Rectangle()
    Public Sub New(xx As Integer, yy As Integer, ww As Integer, hh As Integer)
        X = xx
        Y = yy
        Width = ww
        Height = hh
    End Sub

    ''' <summary>
    ''' New Rectangle(r.Location, r.Size) gives back a rectangle equal to r under the = operator.
    ''' </summary>
    Public Sub New(p As Point, sz As Size)
        X = p.X
        Y = p.Y
        Width = sz.Width
        Height = sz.Height
    End Sub

    Public ReadOnly Property Location As Point
        Get
            Return New Point(X, Y)
        End Get
    End Property

    Public ReadOnly Property Size As Size
        Get
            Return New Size(Width, Height)
        End Get
    End Property

    ''' <summary>
    ''' Edges are inclusive, so a rectangle contains itself.
    ''' </summary>
    Public Function Contains(rect As Rectangle) As Boolean
        ' For (0,0,10,10), the rectangle (5,5,5,5) fits because 5+5 <= 10, but (5,5,6,5) fails
        ' because 11 > 10.
        Return (X <= rect.X) AndAlso ((rect.X + rect.Width) <= (X + Width)) AndAlso (Y <= rect.Y) AndAlso ((rect.Y + rect.Height) <= (Y + Height))
    End Function

    ''' <summary>
    ''' Bounding box of both rectangles, empty ones included: (0,0,10,10) with (20,5,5,5) gives
    ''' (0,0,25,10).
    ''' </summary>
    Public Shared Function Union(a As Rectangle, b As Rectangle) As Rectangle

        Dim x1 As Integer = Math.Min(a.X, b.X)
        Dim x2 As Integer = Math.Max(a.X + a.Width, b.X + b.Width)
        Dim y1 As Integer = Math.Min(a.Y, b.Y)
        Dim y2 As Integer = Math.Max(a.Y + a.Height, b.Y + b.Height)

        ' Width and height are spans between the extreme edges, so (0,0,0,0) with (20,5,5,5) still
        ' reaches back to the origin and gives (0,0,25,10).
        Return New Rectangle(x1, y1, x2 - x1, y2 - y1)

    End Function

    Public ReadOnly Property Top As Integer
        Get
            Return CInt(Y)
        End Get
    End Property

    Public ReadOnly Property Left As Integer
        Get
            Return CInt(X)
        End Get
    End Property

    Public ReadOnly Property Right As Integer
        Get
            ' For X=0 and Width=10, Right is 10, yet Contains(10, 0) is False under the half-open
            ' point test.
            Return CInt(X + Width)
        End Get
    End Property

    Public ReadOnly Property Bottom As Integer
        Get
            Return CInt(Y + Height)
        End Get
    End Property

    Public Function Contains(pt As Point) As Boolean
        ' Delegates to the half-open overload, so a point on the Right or Bottom edge is outside.
        Return Contains(pt.X, pt.Y)
    End Function

    ''' <summary>
    ''' Half-open: the right and bottom edges are outside.
    ''' </summary>
    Public Function Contains(x As Integer, y As Integer) As Boolean
        Return (Me.X <= x) AndAlso (x < Me.X + Width) AndAlso (Me.Y <= y) AndAlso (y < Me.Y + Height)
    End Function

    ''' <summary>
    ''' Compares all four fields, so comparing with Nothing tests for an all-zero rectangle.
    ''' </summary>
    Public Shared Operator =(left As Rectangle, right As Rectangle) As Boolean
        Return left.X = right.X AndAlso left.Y = right.Y AndAlso left.Width = right.Width AndAlso left.Height = right.Height
    End Operator
    Public Shared Operator <>(left As Rectangle, right As Rectangle) As Boolean
        Return Not (left = right)
    End Operator

    Public Overrides Function ToString() As String
        ' A rectangle (1,2,3,4) prints as {X=1,Y=2,Width=3,Height=4}.
        Return "{X=" + X.ToString() + ",Y=" + Y.ToString() + ",Width=" + Width.ToString() + ",Height=" + Height.ToString() + "}"
    End Function
End Structure

Public Structure Size
    Public Width As Integer
    Public Height As Integer
    Public Sub New(w As Integer, h As Integer)
        Width = w
        Height = h
    End Sub
    Public Shared Operator =(sz1 As Size, sz2 As Size) As Boolean
        Return sz1.Width = sz2.Width AndAlso sz1.Height = sz2.Height
    End Operator
    Public Shared Operator <>(sz1 As Size, sz2 As Size) As Boolean
        Return Not (sz1 = sz2)
    End Operator

    ''' <summary>
    ''' Never assigned, so it equals New Size(0, 0) under the = operator.
    ''' </summary>
    Public Shared ReadOnly Empty As Size

End Structure
