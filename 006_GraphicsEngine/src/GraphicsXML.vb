' Shared helpers for XML serialization of graphics objects. They read integer and enum attributes,
' and build objects by matching a GraphicsXMLAttribute type name against this assembly's exported
' types. They turn attribute strings back into typed values and format numbers with one fixed
' culture so saved text reads back the same everywhere. Clone combines these pieces: it writes an
' object to XML, creates a fresh instance by its tagged name, and loads the XML into it. The
' attribute classes at the end supply the tag names that CreateByName and GetTypes look for.
Imports System.Reflection
Imports System.ComponentModel

Public Class GraphicsXML
    ''' <summary>
    ''' An empty culture name gives the invariant culture, so decimals always use "." whatever the
    ''' machine's locale.
    ''' </summary>
    Public Shared DefaultCulture As Globalization.CultureInfo = New Globalization.CultureInfo("")

    Public Shared Function GetPropertyInteger(ByVal c As Xml.XmlNode, ByVal name As String) As Integer
        ' Both failure paths throw, so the initial 0 is never returned for a missing or
        ' non-integer attribute.
        Dim result As Integer = 0

        Dim att As Xml.XmlNode = c.Attributes.GetNamedItem(name)
        If Not att Is Nothing Then
            If Not Integer.TryParse(att.InnerText, result) Then
                Throw New System.Exception(c.Name & " " & name & " is invalid")
            End If
        Else
            Throw New System.Exception(c.Name & " " & name & " missing")
        End If

        Return result
    End Function

    ''' <summary>
    ''' e is used only for its type. The parsed name comes back as its integer value, and an unknown
    ''' name makes Enum.Parse throw.
    ''' </summary>
    Public Shared Function GetPropertyEnum(ByVal c As Xml.XmlNode, ByVal name As String, ByVal e As [Enum]) As Integer
        Dim att As Xml.XmlNode = c.Attributes.GetNamedItem(name)
        If Not att Is Nothing Then
            Return [Enum].Parse(e.GetType, att.InnerText)
        Else
            Throw New System.Exception(c.Name & " " & name & " missing")
        End If
    End Function

    Private Shared Function GetConstructor(ByVal t As Type, ByVal p1 As Object) As ConstructorInfo
        Dim xcons() As ConstructorInfo = t.GetConstructors

        Dim c0 As ConstructorInfo = Nothing
        ' The first one-argument constructor whose parameter type is a strict base of p1's type
        ' wins. IsSubclassOf is false for the same type, so a constructor taking exactly p1's type
        ' is skipped. If none qualifies, the last parameterless constructor seen is returned, or
        ' Nothing. p1 must not be Nothing once a one-argument constructor is examined.
        For Each c As ConstructorInfo In xcons
            Dim p() As ParameterInfo = c.GetParameters
            If p.Length = 1 Then
                If p1.GetType.IsSubclassOf(p(0).ParameterType) Then
                    Return c
                End If
            ElseIf p.Length = 0 Then
                c0 = c
            End If
        Next

        Return c0
    End Function

    Public Shared Function CreateByName(ByVal name As String, ByVal p1 As Object) As Object
        ' Types are scanned in the order GetExportedTypes returns them, and the first
        ' GraphicsProperties subclass whose tag equals name is used. With no match, or no usable
        ' constructor, the result is Nothing.
        Dim xtypes() As Type = Assembly.GetExecutingAssembly.GetExportedTypes()

        For Each t As Type In xtypes
            If t.IsSubclassOf(GetType(GraphicsProperties)) Then
                Dim xatt As GraphicsXMLAttribute = GraphicsXMLAttribute.GetAttribute(t)
                If Not xatt Is Nothing AndAlso xatt.TypeName = name Then
                    Dim xcons As ConstructorInfo = GetConstructor(t, p1)
                    If Not xcons Is Nothing Then
                        If xcons.GetParameters.Length = 1 Then
                            Return xcons.Invoke(New Object() {p1})
                        Else
                            Return xcons.Invoke(Nothing)
                        End If
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    Public Shared Function GetTypes(ByVal baseClass As Type) As GraphicsType()
        Dim result As New List(Of GraphicsType)
        Dim xtypes() As Type = Assembly.GetExecutingAssembly.GetExportedTypes()

        For Each t As Type In xtypes
            ' Every subclass of baseClass that carries a tag is listed, paired with that tag,
            ' whether or not the tag is marked editor-visible.
            If t.IsSubclassOf(baseClass) Then
                Dim xatt As GraphicsXMLAttribute = GraphicsXMLAttribute.GetAttribute(t)
                If Not xatt Is Nothing Then
                    result.Add(New GraphicsType(t, xatt))
                End If
            End If
        Next

        Return result.ToArray
    End Function

    Public Shared Function CreateFromString(ByVal t As Type, ByVal value As String) As Object
        ' Types are chosen by their short name, so any type named like a listed one takes that
        ' branch.
        Select Case t.Name
            Case "Int32" : Return CInt(value)
            Case "Single" : Return SingleParse(value)
            Case "String" : Return value
            Case "GraphicsVector" : Dim o As GraphicsVector : o.FromString(value) : Return o
            Case "GraphicsRange" : Dim o As GraphicsRange : o.FromString(value) : Return o
            Case "GraphicsVector2" : Dim o As GraphicsVector2 : o.FromString(value) : Return o
            Case "ColorF" : Dim o As ColorF : o.FromString(value) : Return o
            Case "Boolean" : Return CBool(value)
            Case "GraphicsRational" : Dim o As New GraphicsRational : o.FromString(value) : Return o
            Case "Object"
                ' For an untyped target the string is tried as a vector, then as a Single, and is
                ' otherwise kept as text. For example, "abc" fails both parses and comes back as
                ' the String "abc".
                Dim o1 As New GraphicsVector()
                If GraphicsVector.TryParse(value, o1) Then
                    Return o1
                Else
                    Dim s As Single = 0
                    If GraphicsXML.SingleTryParse(value, s) Then
                        Return s 'Single
                    Else
                        Return value 'String
                    End If
                End If
        End Select

        If t.IsEnum Then
            Return [Enum].Parse(t, value)
        End If

        ' Other types need a public parameterless constructor. Their value comes from a public
        ' FromString method if one exists; otherwise the new default instance is returned as is.
        Dim obj As Object = Activator.CreateInstance(t)

        Dim xmi As MethodInfo = t.GetMethod("FromString")
        If Not xmi Is Nothing Then
            xmi.Invoke(obj, New Object() {value})
        End If
        Return obj
    End Function

    Public Shared Function Clone(ByVal src As GraphicsProperties, ByVal c As GraphicsCompositionBase) As GraphicsProperties
        Dim d As New Xml.XmlDocument
        Dim n As Xml.XmlNode = src.ToXML(d)

        ' src's tag name must resolve through CreateByName, with c as the constructor argument;
        ' otherwise p is Nothing and FromXML cannot run.
        Dim p As GraphicsProperties = CreateByName(src.XMLAttribute.TypeName, c)
        p.FromXML(n)

        Return p
    End Function

    Public Shared Function DoubleTryParse(ByVal s As String, ByRef [out] As Double) As Boolean
        ' Invariant culture with whitespace, sign, decimal point, thousands separators and
        ' exponent allowed, so " -1,234.5e2 " parses to -123450.
        Return Double.TryParse(s, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowThousands Or Globalization.NumberStyles.AllowExponent, DefaultCulture, [out])
    End Function

    Public Shared Function SingleTryParse(ByVal s As String, ByRef [out] As Single) As Boolean
        Return Single.TryParse(s, Globalization.NumberStyles.AllowLeadingWhite Or Globalization.NumberStyles.AllowTrailingWhite Or Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint Or Globalization.NumberStyles.AllowThousands Or Globalization.NumberStyles.AllowExponent, DefaultCulture, [out])
    End Function

    Public Shared Function SingleParse(ByVal s As String) As Single
        ' Uses Single.Parse's default number styles in the invariant culture and throws on bad
        ' input, unlike SingleTryParse.
        Return Single.Parse(s, DefaultCulture)
    End Function

    Public Shared Function SingleToString(ByVal s As Single) As String
        Return s.ToString(DefaultCulture)
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, and Singles are written invariantly so that SingleParse
    ''' reads them back.
    ''' </summary>
    Public Shared Function ObjectToString(ByVal o As Object) As String
        If o Is Nothing Then
            Return ""
        ElseIf TypeOf o Is Single Then
            Return SingleToString(o)
        Else
            Return o.ToString
        End If
    End Function
End Class

''' <summary>
''' Tag that gives a class its XML type name and whether editors should list it. EditorVisible
''' defaults to True.
''' </summary>
Public Class GraphicsXMLAttribute
    Inherits Attribute

    Private m_TypeName As String
    Private m_EditorVisible As Boolean

    Public ReadOnly Property TypeName() As String
        Get
            Return m_TypeName
        End Get
    End Property

    Public ReadOnly Property EditorVisible() As Boolean
        Get
            Return m_EditorVisible
        End Get
    End Property

    Public Sub New(ByVal szTypeName As String, Optional ByVal editorVisible As Boolean = True)
        m_TypeName = szTypeName
        m_EditorVisible = editorVisible
    End Sub

    Public Shared Function GetAttribute(ByVal t As Type) As GraphicsXMLAttribute
        ' Tags are looked up with inheritance enabled, and only the first one found is returned.
        Dim xa() As Object = t.GetCustomAttributes(GetType(GraphicsXMLAttribute), True)
        If xa Is Nothing OrElse xa.Length = 0 Then
            Return Nothing
        Else
            Return xa(0)
        End If
    End Function

    Public Shared Function GetAttribute(ByVal obj As Object) As GraphicsXMLAttribute
        Return GetAttribute(obj.GetType)
    End Function
End Class

''' <summary>
''' Tag for animation builders that also records a builder type, Fixed unless given.
''' </summary>
Public Class GraphicsAnimationBuilderXMLAttribute
    Inherits GraphicsXMLAttribute

    Private m_Type As GraphicsAnimationBuilderType

    Public ReadOnly Property Type() As GraphicsAnimationBuilderType
        Get
            Return m_Type
        End Get
    End Property

    Public Sub New(ByVal szTypeName As String, Optional ByVal t As GraphicsAnimationBuilderType = GraphicsAnimationBuilderType.Fixed, Optional ByVal editorVisible As Boolean = True)
        MyBase.New(szTypeName, editorVisible)
        m_Type = t
    End Sub
End Class
