' The engine's value types. ToString and FromString use the invariant culture (GraphicsXML) and
' read each other back.

''' <summary>
''' Marker for the interfaces a data item can hand out through GetInterface.
''' </summary>
Public Interface IGraphicsInterface
End Interface

''' <summary>
''' A colour with channels from 0 to 1. Text form "R,G,B,A"; HTML form "#RRGGBBAA".
''' </summary>
<ColorFAnimator()>
Public Structure ColorF
    Public R As Single
    Public G As Single
    Public B As Single
    Public A As Single

    ''' <summary>
    ''' Fixed colours built with the R, G, B, A constructor. All but Transparent have alpha 1;
    ''' Transparent is black with alpha 0.
    ''' </summary>
    Public Shared ReadOnly Transparent As New ColorF(0, 0, 0, 0)
    Public Shared ReadOnly Black As New ColorF(0, 0, 0, 1)
    Public Shared ReadOnly White As New ColorF(1, 1, 1, 1)
    Public Shared ReadOnly Red As New ColorF(1, 0, 0, 1)
    Public Shared ReadOnly Green As New ColorF(0, 1, 0, 1)
    Public Shared ReadOnly Blue As New ColorF(0, 0, 1, 1)
    Public Shared ReadOnly Yellow As New ColorF(1, 1, 0, 1)
    Public Shared ReadOnly DarkBlue As New ColorF(0, 0, 0.5F, 1)
    Public Shared ReadOnly DarkGreen As New ColorF(0, 0.5F, 0, 1)
    Public Shared ReadOnly DarkGray As New ColorF(0.25F, 0.25F, 0.25F, 1)
    Public Shared ReadOnly DarkerGray As New ColorF(0.125F, 0.125F, 0.125F, 1)
    Public Shared ReadOnly LightestGray As New ColorF(0.9F, 0.9F, 0.9F, 1)

    Public Sub New(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single)
        Me.R = r
        Me.G = g
        Me.B = b
        Me.A = a
    End Sub

    ''' <summary>
    ''' Reorders its arguments into the constructor's R, G, B, A order, so FromARGB(1, 1, 0, 0) is
    ''' opaque red.
    ''' </summary>
    Public Shared Function FromARGB(ByVal a As Single, ByVal r As Single, ByVal g As Single, ByVal b As Single) As ColorF
        Return New ColorF(r, g, b, a)
    End Function

    ''' <summary>
    ''' Mirrors each colour channel around 0.5 and keeps alpha: (0.25, 1, 0, 0.5) becomes (0.75, 0,
    ''' 1, 0.5). Channels outside 0 to 1 are not clamped, so 1.2 becomes -0.2.
    ''' </summary>
    Public Shared Function Invert(ByVal c As ColorF) As ColorF
        Return New ColorF(1 - c.R, 1 - c.G, 1 - c.B, c.A)
    End Function

    Public Overrides Function ToString() As String
        Return GraphicsVector.JoinValues(R, G, B, A)
    End Function

    ''' <summary>
    ''' Reads "R,G,B,A", or the HTML form when the text starts with "#".
    ''' </summary>
    Public Sub FromString(ByVal s As String)
        ' Only leading white space is skipped before the "#" test, so " #FF0000" still takes the
        ' HTML path. This is a Sub on a structure, so it changes the instance it is called on;
        ' called on a copy, such as a value returned by a property, the parsed colour is lost.
        If s IsNot Nothing AndAlso s.TrimStart().StartsWith("#") Then
            FromHTMLRGBA(s)
            Return
        End If
        ' Exactly four numbers are needed; "1,0,0" throws FormatException from SplitValues.
        Dim v() As Single = GraphicsVector.SplitValues(s, 4)
        R = v(0) : G = v(1) : B = v(2) : A = v(3)
    End Sub

    Public Function ToHTMLRGBA() As String
        ' ToByte clamps each channel and scales it to 0 to 255, which is then written as two upper
        ' case hex digits: (1, 0.5, 0, 1) gives "#FF8000FF". Reading that back gives G = 128 /
        ' 255, about 0.502, so the HTML form does not round trip channel values exactly.
        Return "#" & ToByte(R).ToString("X2") & ToByte(G).ToString("X2") & ToByte(B).ToString("X2") & ToByte(A).ToString("X2")
    End Function

    ''' <summary>
    ''' Reads "#RRGGBBAA" or "#RRGGBB" (opaque); other text throws FormatException.
    ''' </summary>
    Public Sub FromHTMLRGBA(ByVal s As String)
        ' TrimStart removes every leading "#", so the length check counts hex digits only.
        Dim h As String = s.Trim().TrimStart("#"c)
        If h.Length <> 6 AndAlso h.Length <> 8 Then Throw New FormatException(s)
        ' At most eight hex digits reach the parse, so the value fits a UInteger. A non-hex
        ' character makes the parse throw FormatException.
        Dim v As UInteger = UInteger.Parse(h, Globalization.NumberStyles.HexNumber)
        ' The six-digit form gets an alpha byte of FF at the bottom: "#FF8000" becomes &HFF8000FF,
        ' which decodes to R 1, G about 0.502, B 0, A 1.
        If h.Length = 6 Then v = (v << 8) Or &HFFUI
        ' Each byte is masked out from the most significant end in R, G, B, A order and divided by
        ' 255, so every channel lands between 0 and 1.
        R = ((v >> 24) And &HFFUI) / 255.0F
        G = ((v >> 16) And &HFFUI) / 255.0F
        B = ((v >> 8) And &HFFUI) / 255.0F
        A = (v And &HFFUI) / 255.0F
    End Sub

    Private Shared Function ToByte(ByVal f As Single) As Integer
        ' Out of range channels are clamped before scaling, so 1.5 gives 255 and -1 gives 0. CInt
        ' rounds halves to even, so 0.5 * 255 = 127.5 gives 128.
        Return CInt(Math.Max(0, Math.Min(1, f)) * 255)
    End Function

    Public Shared Operator =(ByVal x As ColorF, ByVal y As ColorF) As Boolean
        ' Fields are stored in R, G, B, A order, the same order the constructor, ToString and
        ' FromString use. FromARGB is the one entry point that takes alpha first.
        Return x.R = y.R AndAlso x.G = y.G AndAlso x.B = y.B AndAlso x.A = y.A
    End Operator

    Public Shared Operator <>(ByVal x As ColorF, ByVal y As ColorF) As Boolean
        Return Not x = y
    End Operator
End Structure

''' <summary>
''' A point or size in 3D. Text form "X,Y,Z".
''' </summary>
<VectorAnimator()>
Public Structure GraphicsVector
    Public X As Single
    Public Y As Single
    Public Z As Single

    Public Shared ReadOnly Zero As New GraphicsVector(0, 0, 0)
    Public Shared ReadOnly One2D As New GraphicsVector(1, 1, 0)

    ''' <summary>
    ''' Z is left at 0, so the two-argument form gives a point in the XY plane.
    ''' </summary>
    Public Sub New(ByVal x As Single, ByVal y As Single)
        Me.X = x
        Me.Y = y
    End Sub

    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub

    Public Overrides Function ToString() As String
        Return JoinValues(X, Y, Z)
    End Function

    ''' <summary>
    ''' Unlike TryParse, this throws FormatException unless the text has exactly three comma
    ''' separated parts. Like ColorF.FromString, it changes the instance it is called on.
    ''' </summary>
    Public Sub FromString(ByVal s As String)
        Dim v() As Single = SplitValues(s, 3)
        X = v(0) : Y = v(1) : Z = v(2)
    End Sub

    ''' <summary>
    ''' Only the three-part text form is a vector; a plain number is not.
    ''' </summary>
    Public Shared Function TryParse(ByVal s As String, ByRef v As GraphicsVector) As Boolean
        If s Is Nothing Then Return False
        Dim a() As String = s.Split(","c)
        If a.Length <> 3 Then Return False
        ' The result is built in a local and copied to v only after all three parts parse, so when
        ' the function returns False the caller's v keeps its old value.
        Dim r As New GraphicsVector
        If Not GraphicsXML.SingleTryParse(a(0), r.X) OrElse Not GraphicsXML.SingleTryParse(a(1), r.Y) OrElse Not GraphicsXML.SingleTryParse(a(2), r.Z) Then Return False
        v = r
        Return True
    End Function

    ''' <summary>
    ''' Raises X and Y to at least those of v.
    ''' </summary>
    Public Sub Min(ByVal v As GraphicsVector)
        X = Math.Max(X, v.X)
        Y = Math.Max(Y, v.Y)
    End Sub

    Friend Shared Function JoinValues(ByVal ParamArray v() As Single) As String
        ' Each number goes through GraphicsXML.SingleToString and the results are joined with
        ' commas, which is the form SplitValues reads back.
        Return String.Join(",", Array.ConvertAll(v, Function(f) GraphicsXML.SingleToString(f)))
    End Function

    ''' <summary>
    ''' Parses n comma separated numbers; other text throws FormatException.
    ''' </summary>
    Friend Shared Function SplitValues(ByVal s As String, ByVal n As Integer) As Single()
        ' The part count is checked before any number is parsed: with n = 3, "1,2,3,4" throws at
        ' once.
        Dim a() As String = s.Split(","c)
        If a.Length <> n Then Throw New FormatException(s)
        Return Array.ConvertAll(a, Function(x) GraphicsXML.SingleParse(x))
    End Function

    Public Shared Operator =(ByVal a As GraphicsVector, ByVal b As GraphicsVector) As Boolean
        Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
    End Operator

    Public Shared Operator <>(ByVal a As GraphicsVector, ByVal b As GraphicsVector) As Boolean
        Return Not a = b
    End Operator

    ''' <summary>
    ''' Adds component by component, Z included; the minus operator below works the same way.
    ''' </summary>
    Public Shared Operator +(ByVal a As GraphicsVector, ByVal b As GraphicsVector) As GraphicsVector
        Return New GraphicsVector(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
    End Operator

    Public Shared Operator -(ByVal a As GraphicsVector, ByVal b As GraphicsVector) As GraphicsVector
        Return New GraphicsVector(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
    End Operator
End Structure

''' <summary>
''' A point in 2D. Text form "X,Y".
''' </summary>
<Vector2Animator()>
Public Structure GraphicsVector2
    Public X As Single
    Public Y As Single

    Public Shared ReadOnly Zero As New GraphicsVector2(0, 0)

    Public Sub New(ByVal x As Single, ByVal y As Single)
        Me.X = x
        Me.Y = y
    End Sub

    Public Overrides Function ToString() As String
        Return GraphicsVector.JoinValues(X, Y)
    End Function

    ''' <summary>
    ''' Exactly two parts are read, so a three-part GraphicsVector text throws FormatException.
    ''' </summary>
    Public Sub FromString(ByVal s As String)
        Dim v() As Single = GraphicsVector.SplitValues(s, 2)
        X = v(0) : Y = v(1)
    End Sub

    Public Shared Operator =(ByVal a As GraphicsVector2, ByVal b As GraphicsVector2) As Boolean
        Return a.X = b.X AndAlso a.Y = b.Y
    End Operator

    Public Shared Operator <>(ByVal a As GraphicsVector2, ByVal b As GraphicsVector2) As Boolean
        Return Not a = b
    End Operator

    Public Shared Operator +(ByVal a As GraphicsVector2, ByVal b As GraphicsVector2) As GraphicsVector2
        Return New GraphicsVector2(a.X + b.X, a.Y + b.Y)
    End Operator

    Public Shared Operator -(ByVal a As GraphicsVector2, ByVal b As GraphicsVector2) As GraphicsVector2
        Return New GraphicsVector2(a.X - b.X, a.Y - b.Y)
    End Operator
End Structure

Public Structure GraphicsSize
    Public Width As Integer
    Public Height As Integer

    Public Shared ReadOnly Empty As New GraphicsSize(0, 0)

    Public Sub New(ByVal w As Integer, ByVal h As Integer)
        Width = w
        Height = h
    End Sub

    Public Overrides Function ToString() As String
        ' Joins the two integers with a comma, so a 1920 by 1080 size reads "1920,1080".
        Return Width & "," & Height
    End Function

    Public Shared Operator =(ByVal a As GraphicsSize, ByVal b As GraphicsSize) As Boolean
        Return a.Width = b.Width AndAlso a.Height = b.Height
    End Operator

    Public Shared Operator <>(ByVal a As GraphicsSize, ByVal b As GraphicsSize) As Boolean
        Return Not a = b
    End Operator
End Structure

Public Structure GraphicsRectangleF
    Public X As Single
    Public Y As Single
    Public Width As Single
    Public Height As Single

    Public Shared ReadOnly Empty As New GraphicsRectangleF(0, 0, 0, 0)

    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single)
        Me.X = x
        Me.Y = y
        Width = w
        Height = h
    End Sub

    Public ReadOnly Property Left As Single
        Get
            Return X
        End Get
    End Property

    Public ReadOnly Property Top As Single
        Get
            Return Y
        End Get
    End Property

    Public ReadOnly Property Right As Single
        Get
            Return X + Width
        End Get
    End Property

    Public ReadOnly Property Bottom As Single
        Get
            Return Y + Height
        End Get
    End Property

    ''' <summary>
    ''' Returns the smallest rectangle holding both: (0, 0, 10, 10) and (5, -5, 10, 10) give (0, -5,
    ''' 15, 15). An empty rectangle is not skipped, so a union with Empty always includes the point
    ''' (0, 0).
    ''' </summary>
    Public Shared Function Union(ByVal a As GraphicsRectangleF, ByVal b As GraphicsRectangleF) As GraphicsRectangleF
        Dim l As Single = Math.Min(a.Left, b.Left)
        Dim t As Single = Math.Min(a.Top, b.Top)
        Return New GraphicsRectangleF(l, t, Math.Max(a.Right, b.Right) - l, Math.Max(a.Bottom, b.Bottom) - t)
    End Function

    ''' <summary>
    ''' How far b reaches past a: the shift of the top left corner and the change of size.
    ''' </summary>
    Public Shared Function Offsets(ByVal a As GraphicsRectangleF, ByVal b As GraphicsRectangleF) As GraphicsRectangleF
        ' a = (10, 10, 100, 50) and b = (5, 10, 120, 50) give (-5, 0, 20, 0): the corner moved 5
        ' to the left and the width grew by 20.
        Return New GraphicsRectangleF(b.X - a.X, b.Y - a.Y, b.Width - a.Width, b.Height - a.Height)
    End Function

    ''' <summary>
    ''' The rectangle spanned by two corners in any order.
    ''' </summary>
    Public Shared Function FromPoints(ByVal p1 As GraphicsVector2, ByVal p2 As GraphicsVector2) As GraphicsRectangleF
        ' Min picks the top left corner and Abs gives the size whatever the order, so (10, 20) and
        ' (4, 30) give (4, 20, 6, 10).
        Return New GraphicsRectangleF(Math.Min(p1.X, p2.X), Math.Min(p1.Y, p2.Y), Math.Abs(p2.X - p1.X), Math.Abs(p2.Y - p1.Y))
    End Function

    Public Function Contains(ByVal p As GraphicsVector2) As Boolean
        ' Edges are inclusive, so a point exactly on Right or Bottom counts as inside.
        Return p.X >= Left AndAlso p.X <= Right AndAlso p.Y >= Top AndAlso p.Y <= Bottom
    End Function

    ''' <summary>
    ''' Top left, top right, bottom right, bottom left.
    ''' </summary>
    Public Function GetPoints() As GraphicsVector2()
        Return New GraphicsVector2() {New GraphicsVector2(Left, Top), New GraphicsVector2(Right, Top), New GraphicsVector2(Right, Bottom), New GraphicsVector2(Left, Bottom)}
    End Function

    ''' <summary>
    ''' The corners as GetPoints gives them, then the centre.
    ''' </summary>
    Public Function GetPointsWithCenter() As GraphicsVector2()
        Dim p As New List(Of GraphicsVector2)(GetPoints())
        ' The centre lands at index 4, after the four corners.
        p.Add(New GraphicsVector2(X + Width / 2, Y + Height / 2))
        Return p.ToArray
    End Function

    Public Overrides Function ToString() As String
        Return GraphicsVector.JoinValues(X, Y, Width, Height)
    End Function

    Public Shared Operator =(ByVal a As GraphicsRectangleF, ByVal b As GraphicsRectangleF) As Boolean
        Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Width = b.Width AndAlso a.Height = b.Height
    End Operator

    Public Shared Operator <>(ByVal a As GraphicsRectangleF, ByVal b As GraphicsRectangleF) As Boolean
        Return Not a = b
    End Operator
End Structure

Public Structure GraphicsCubeF
    Public X As Single
    Public Y As Single
    Public Z As Single
    Public Width As Single
    Public Height As Single
    Public Depth As Single

    ''' <summary>
    ''' Sets the six fields through the two properties: location feeds X, Y, Z and dimensions feeds
    ''' Width, Height, Depth.
    ''' </summary>
    Public Sub New(ByVal location As GraphicsVector, ByVal dimensions As GraphicsVector)
        Me.Location = location
        Me.Dimensions = dimensions
    End Sub

    Public Property Location As GraphicsVector
        Get
            Return New GraphicsVector(X, Y, Z)
        End Get
        Set(ByVal value As GraphicsVector)
            X = value.X : Y = value.Y : Z = value.Z
        End Set
    End Property

    Public Property Dimensions As GraphicsVector
        Get
            Return New GraphicsVector(Width, Height, Depth)
        End Get
        Set(ByVal value As GraphicsVector)
            Width = value.X : Height = value.Y : Depth = value.Z
        End Set
    End Property

    Public ReadOnly Property Right As Single
        Get
            Return X + Width
        End Get
    End Property

    Public ReadOnly Property Bottom As Single
        Get
            Return Y + Height
        End Get
    End Property

    ''' <summary>
    ''' Only X and Y are tested, so Z and Depth play no part. Edges are inclusive, as in
    ''' GraphicsRectangleF.Contains.
    ''' </summary>
    Public Function Contains(ByVal p As GraphicsVector2) As Boolean
        Return p.X >= X AndAlso p.X <= Right AndAlso p.Y >= Y AndAlso p.Y <= Bottom
    End Function

    Public Shared Operator =(ByVal a As GraphicsCubeF, ByVal b As GraphicsCubeF) As Boolean
        ' Compares all six fields through the two derived vectors.
        Return a.Location = b.Location AndAlso a.Dimensions = b.Dimensions
    End Operator

    Public Shared Operator <>(ByVal a As GraphicsCubeF, ByVal b As GraphicsCubeF) As Boolean
        Return Not a = b
    End Operator
End Structure

''' <summary>
''' Two corners (X0, Y0) and (X1, Y1). Text form "X0,Y0,X1,Y1".
''' </summary>
<RangeAnimator()>
Public Structure GraphicsRange
    Public X0 As Single
    Public Y0 As Single
    Public X1 As Single
    Public Y1 As Single

    ''' <summary>
    ''' The corners are kept as given and nothing orders them, so X0 may be greater than X1.
    ''' </summary>
    Public Sub New(ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single)
        Me.X0 = x0
        Me.Y0 = y0
        Me.X1 = x1
        Me.Y1 = y1
    End Sub

    Public Overrides Function ToString() As String
        Return GraphicsVector.JoinValues(X0, Y0, X1, Y1)
    End Function

    Public Sub FromString(ByVal s As String)
        Dim v() As Single = GraphicsVector.SplitValues(s, 4)
        X0 = v(0) : Y0 = v(1) : X1 = v(2) : Y1 = v(3)
    End Sub

    Public Shared Operator =(ByVal a As GraphicsRange, ByVal b As GraphicsRange) As Boolean
        Return a.X0 = b.X0 AndAlso a.Y0 = b.Y0 AndAlso a.X1 = b.X1 AndAlso a.Y1 = b.Y1
    End Operator

    Public Shared Operator <>(ByVal a As GraphicsRange, ByVal b As GraphicsRange) As Boolean
        Return Not a = b
    End Operator
End Structure

''' <summary>
''' A frame rate as a fraction. Text form "Numerator/Denominator".
''' </summary>
Public Class GraphicsRational
    Public Numerator As Integer
    ''' <summary>
    ''' Starts at 1, so the empty constructor gives 0/1 rather than a zero denominator.
    ''' </summary>
    Public Denominator As Integer = 1

    Public Sub New()
    End Sub

    Public Sub New(ByVal num As Integer, ByVal den As Integer)
        Numerator = num
        Denominator = den
    End Sub

    ''' <summary>
    ''' The length of one frame in 100 ns ticks; 25/1 gives 400000.
    ''' </summary>
    Public Function ToInterval() As Long
        ' Computed in Double and rounded by CLng: 30000/1001 gives 333666.67, rounded to 333667. A
        ' Numerator of 0 makes the quotient infinite, and CLng then throws OverflowException.
        Return CLng(10000000.0 * Denominator / Numerator)
    End Function

    Public Overrides Function ToString() As String
        Return Numerator & "/" & Denominator
    End Function

    Public Sub FromString(ByVal s As String)
        ' "25" reads as 25/1. In "30000/1001" the second part is the denominator, and any parts
        ' after it are ignored. Both numbers are parsed with GraphicsXML.DefaultCulture.
        Dim a() As String = s.Split("/"c)
        Numerator = Integer.Parse(a(0), GraphicsXML.DefaultCulture)
        Denominator = If(a.Length > 1, Integer.Parse(a(1), GraphicsXML.DefaultCulture), 1)
    End Sub
End Class

''' <summary>
''' A snapping match from a source point to a destination point.
''' </summary>
Public Structure GraphicsAlignSet
    Public Src As GraphicsVector2
    Public Dst As GraphicsVector2
    Public Adjustment As GraphicsVector2

    Public Shared ReadOnly Zero As New GraphicsAlignSet

    Public Sub New(ByVal src As GraphicsVector2, ByVal dst As GraphicsVector2)
        Me.Src = src
        Me.Dst = dst
        ' Adjustment is the move that carries Src onto Dst: src (10, 10) and dst (12, 8) give (2,
        ' -2).
        Adjustment = dst - src
    End Sub

    Public Shared Operator =(ByVal a As GraphicsAlignSet, ByVal b As GraphicsAlignSet) As Boolean
        ' Adjustment is left out because the constructor derives it from Src and Dst.
        Return a.Src = b.Src AndAlso a.Dst = b.Dst
    End Operator

    Public Shared Operator <>(ByVal a As GraphicsAlignSet, ByVal b As GraphicsAlignSet) As Boolean
        Return Not a = b
    End Operator
End Structure

''' <summary>
''' An event, with the data field it belongs to for data change events.
''' </summary>
Public Class GraphicsEventItem
    Public EventType As GraphicsEventType
    Public DataName As String

    Public Sub New(ByVal e As GraphicsEventType)
        Me.New(e, "")
    End Sub

    Public Sub New(ByVal e As GraphicsEventType, ByVal dataName As String)
        EventType = e
        Me.DataName = dataName
    End Sub

    Public Overrides Function ToString() As String
        ' Events without a data field show only the event name, such as "Continuous". Data events
        ' append the field after a space, such as "DataChangeIn Title".
        If String.IsNullOrEmpty(DataName) Then Return EventType.ToString
        Return EventType.ToString & " " & DataName
    End Function
End Class

''' <summary>
''' A locked frame in memory.
''' </summary>
Public Structure GraphicsData
    Public Data As IntPtr
    Public Stride As Integer
    Public Size As GraphicsSize

    Public Function GetLength() As Integer
        ' Stride is the byte length of one row, so the buffer spans Stride times the row count: a
        ' stride of 7680 over 1080 rows gives 8294400 bytes.
        Return Stride * Size.Height
    End Function
End Structure

Public Class GraphicsAnimationHelper
    ''' <summary>
    ''' Maps a position from 0 to 1 through the interpolation curve; 0 and 1 stay.
    ''' </summary>
    Public Shared Function Interpolate(ByVal i As GraphicsInterpolation, ByVal position As Single) As Single
        ' Any value other than the two bounce curves, Linear included, passes the position through
        ' unchanged.
        Select Case i
            Case GraphicsInterpolation.BounceOut
                Return BounceOut(position)
            Case GraphicsInterpolation.BounceIn
                ' BounceIn is BounceOut mirrored in both position and value: at 0.5 it gives 1 -
                ' 0.765625 = 0.234375.
                Return 1 - BounceOut(1 - position)
            Case Else
                Return position
        End Select
    End Function

    Private Shared Function BounceOut(ByVal p As Single) As Single
        ' The curve is four parabolas with the same curvature, 7.5625, which is 2.75 squared. Each
        ' arc reaches height 1 where the next begins, giving bounces of falling height. At p = 0.5
        ' the second arc applies: (0.5 - 1.5 / 2.75)² × 7.5625 + 0.75 = 0.765625.
        If p < 1 / 2.75F Then
            Return 7.5625F * p * p
        ElseIf p < 2 / 2.75F Then
            p -= 1.5F / 2.75F
            Return 7.5625F * p * p + 0.75F
        ElseIf p < 2.5F / 2.75F Then
            p -= 2.25F / 2.75F
            Return 7.5625F * p * p + 0.9375F
        Else
            p -= 2.625F / 2.75F
            ' At p = 1 the shift leaves 0.125 / 2.75, whose square times 7.5625 is 0.015625, so
            ' the result is 1.
            Return 7.5625F * p * p + 0.984375F
        End If
    End Function
End Class

Public Class XMLHelper
    ''' <summary>
    ''' A document that resolves no external entities.
    ''' </summary>
    Public Shared Function CreateSecureXMLDocument() As Xml.XmlDocument
        Return New Xml.XmlDocument() With {.XmlResolver = Nothing}
    End Function
End Class

Public Class InvalidatedEventArgs
    Inherits EventArgs

    Private m_Type As InvalidatedType

    Public Sub New(ByVal t As InvalidatedType)
        ' The type is set once here, and the class has no member that changes it afterwards.
        m_Type = t
    End Sub

    Public ReadOnly Property Type As InvalidatedType
        Get
            Return m_Type
        End Get
    End Property
End Class
