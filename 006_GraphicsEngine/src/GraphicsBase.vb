' Holds the UI-facing pieces of the graphics engine and the XML-backed document. An abstract
' user-interface class raises synchronous events, keeps a nesting counter that holds back
' ObjectsChanged while a batch of updates is open, and leaves cursor and clipboard access to
' subclasses. The clipboard model turns itself into an XML string on that UI clipboard and reads
' it back, falling back to plain text when the string does not load. The XML document reads a root
' Composition element for its Width and Height, hashes its markup into a signature, and writes
' indented UTF-8 text to files.
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Subclasses supply the platform cursor and clipboard, while handlers of ShowConfirmation answer
''' through the event args they receive.
''' </summary>
Public MustInherit Class GraphicsUserInterface
    Inherits GraphicsBase

    ' Synchronous events for the UI.
    Public Event UndoUpdated(ByVal sender As Object, ByVal e As EventArgs)
    Public Event UndoApplied(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ObjectsChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ObjectsEdited(ByVal sender As Object, ByVal e As EventArgs)

    Public Event ShowConfirmation(ByVal sender As Object, ByVal e As GraphicsUserInterfaceEventArgs) ' Raised when a box asking yes/no should be shown
    Public Event ShowError(ByVal sender As Object, ByVal e As GraphicsUserInterfaceEventArgs) ' Raised when an error message should be shown

    ''' <summary>
    ''' Depth of open BeginObjectsUpdating calls; ObjectsChanged is raised only while this is zero
    ''' or below.
    ''' </summary>
    Private m_ObjectsUpdating As Integer = 0

    ''' <summary>
    ''' Calls pair with EndObjectsUpdating and may nest: Begin, Begin, End, End goes 1, 2, 1, 0, and
    ''' ObjectsChanged fires once, after the second End.
    ''' </summary>
    Public Sub BeginObjectsUpdating()
        m_ObjectsUpdating += 1
    End Sub

    Public Sub EndObjectsUpdating()
        m_ObjectsUpdating -= 1
        ' An End with no matching Begin takes the counter to -1, which still counts as not
        ' updating, so the event fires.
        If m_ObjectsUpdating <= 0 Then
            OnObjectsChanged()
        End If
    End Sub


    Private Function IsObjectsUpdating() As Boolean

        If m_ObjectsUpdating > 0 Then
            Return True
        Else
            Return False

        End If

    End Function

    Public Sub OnUndoUpdated()
        RaiseEvent UndoUpdated(Me, EventArgs.Empty)
    End Sub

    Public Sub OnObjectsChanged()

        ' Changes made inside an open batch raise nothing here; the batch's final
        ' EndObjectsUpdating raises a single ObjectsChanged in their place.
        If Not IsObjectsUpdating() Then ' Still updating where certain changes triggered wrong events.
            RaiseEvent ObjectsChanged(Me, EventArgs.Empty)
        End If

    End Sub


    Public Sub OnUndoApplied()
        RaiseEvent UndoApplied(Me, EventArgs.Empty)
    End Sub

    Public Sub OnObjectsEdited()
        RaiseEvent ObjectsEdited(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' With no handler attached, Confirmed keeps its default, so this returns True.
    ''' </summary>
    Public Function OnShowConfirmation(ByVal message As String) As Boolean
        Dim e As New GraphicsUserInterfaceEventArgs(message)
        RaiseEvent ShowConfirmation(Me, e)
        Return e.Confirmed
    End Function

    Public Sub OnShowError(ByVal message As String, ByVal source As String)
        Dim e As New GraphicsUserInterfaceEventArgs(message, source)
        RaiseEvent ShowError(Me, e)
    End Sub

    Public MustOverride Sub SetCursor(ByVal c As GraphicsCursor)

    Public MustOverride Function GetClipboard() As String
    Public MustOverride Sub SetClipboard(ByVal value As String)

End Class
Public Class GraphicsUserInterfaceEventArgs
    Inherits EventArgs

    Public Message As String
    Public Source As String
    ''' <summary>
    ''' Starts True so an unanswered confirmation counts as yes; a handler sets it False to decline.
    ''' </summary>
    Public Confirmed As Boolean = True

    Public Sub New(ByVal msg As String)
        Message = msg
    End Sub

    Public Sub New(ByVal msg As String, ByVal src As String)
        Message = msg
        Source = src
    End Sub

End Class

<GraphicsXMLAttribute("Clipboard", False)> _
Public Class GraphicsClipboard
    Inherits GraphicsProperties

    Public Const TYPE_PROPERTY As String = "Type"
    Public Const ITEMS_PROPERTY As String = "Items"

    ''' <summary>
    ''' Both properties exist from construction, so the Type and Items getters always find them.
    ''' </summary>
    Public Sub New()
        AddProperty(ITEMS_PROPERTY, New GraphicsPropertiesList())
        AddProperty(TYPE_PROPERTY, GraphicsClipboardType.None)
    End Sub

    Public Property Type() As GraphicsClipboardType
        Get
            Return CType(GetProperty(TYPE_PROPERTY).Value, GraphicsClipboardType)
        End Get
        Set(ByVal value As GraphicsClipboardType)
            GetProperty(TYPE_PROPERTY).Value = value
        End Set
    End Property

    Public ReadOnly Property Items() As GraphicsPropertiesList
        Get
            Return CType(GetProperty(ITEMS_PROPERTY).Value, GraphicsPropertiesList)
        End Get
    End Property

    ''' <summary>
    ''' Any earlier contents are replaced by a single text item.
    ''' </summary>
    Public Sub SetText(ByVal v As String)
        Type = GraphicsClipboardType.Text
        Items.Clear()

        Dim i As New GraphicsClipboardItem()
        i.Value = v

        Items.Add(i)

    End Sub

    Public Function GetText() As String

        ' Only the first item is read; any other type or an empty list gives Nothing.
        If Type = GraphicsClipboardType.Text AndAlso Items.Count > 0 Then
            Return (CType(Items(0), GraphicsClipboardItem).Value)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' The whole property set, Type and Items included, goes to the UI clipboard as one XML string.
    ''' </summary>
    Public Sub ToClipboard(ByVal ui As GraphicsUserInterface)

        Dim doc As New XmlDocument()
        Dim clipboardXML As XmlNode = ToXML(doc, GraphicsXMLFlags.None)
        doc.AppendChild(clipboardXML)

        ui.SetClipboard(doc.OuterXml)
    End Sub

    Public Shared Function FromClipboard(ByVal ui As GraphicsUserInterface) As GraphicsClipboard
        Dim c As New GraphicsClipboard()

        Dim xml As String = ui.GetClipboard()

        ' A null or empty clipboard yields a fresh instance with Type None and no items.
        If Not String.IsNullOrEmpty(xml) Then

            Dim doc As New XmlDocument
            ' Clearing the resolver keeps DTDs and external entities named in clipboard text from
            ' being fetched.
            doc.XmlResolver = Nothing
            Try
                doc.LoadXml(xml)
                c.FromXML(doc.DocumentElement, Nothing, Nothing)
            Catch ex As Exception
                c.Type = GraphicsClipboardType.Text
                Dim item As New GraphicsClipboardItem()
                item.Value = xml
                c.Items.Add(item)
            End Try
        End If

        Return c
    End Function

End Class
<GraphicsXMLAttribute("ClipboardItem", False)> _
Public Class GraphicsClipboardItem
    Inherits GraphicsProperties

    Public Const VALUE_PROPERTY As String = "Value"

    Public Sub New()
        AddProperty(VALUE_PROPERTY, "")
    End Sub

    Public Property Value() As String
        Get
            Return CStr(GetProperty(VALUE_PROPERTY).Value)
        End Get
        Set(ByVal value As String)
            GetProperty(VALUE_PROPERTY).Value = value
        End Set
    End Property


End Class

''' <summary>
''' Subclasses set m_Size and then call OnClientSizeChanged so listeners see the new size.
''' </summary>
Public MustInherit Class GraphicsWindow
    Inherits GraphicsBase

    Protected m_Size As GraphicsSize
    Public Event ClientSizeChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public ReadOnly Property ClientSize() As GraphicsSize
        Get
            Return m_Size
        End Get
    End Property

    Protected Sub OnClientSizeChanged()
        RaiseEvent ClientSizeChanged(Me, EventArgs.Empty)
    End Sub


End Class

Public Class GraphicsDocument
    Inherits GraphicsBase

    Protected m_Width As Integer
    Protected m_Height As Integer

    ''' <summary>
    ''' Leaves the size at 0 by 0 for subclasses that fill m_Width and m_Height later, as
    ''' GraphicsDocumentXML.Init does.
    ''' </summary>
    Protected Sub New()

    End Sub

    Public ReadOnly Property Width() As Integer
        Get
            Return m_Width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return m_Height
        End Get
    End Property

    Public ReadOnly Property Size() As GraphicsSize
        Get
            Return New GraphicsSize(m_Width, m_Height)
        End Get
    End Property

    Public Sub New(ByVal w As Integer, ByVal he As Integer)
        m_Width = w
        m_Height = he
    End Sub

    ''' <summary>
    ''' Derived from Width and Height on each read, so it follows whatever size the document was
    ''' loaded with.
    ''' </summary>
    Public ReadOnly Property Format() As GraphicsFormat
        Get
            Return GraphicsHelper.GetFormatFromSize(Size)
        End Get
    End Property

End Class

Public Class GraphicsDocumentXML
    Inherits GraphicsDocument

    Protected m_Document As XmlDocument
    Private m_Composition As XmlNode

    ''' <summary>
    ''' One hasher shared by all instances; CreateSignature locks it because a HashAlgorithm object
    ''' is not safe for concurrent use.
    ''' </summary>
    Private Shared m_Hash As HashAlgorithm = SHA256.Create()

    ''' <summary>
    ''' Disposing the reader at the end of the block also closes the caller's stream.
    ''' </summary>
    Public Sub New(ByVal s As Stream)
        Using r As New StreamReader(s)
            Dim xml As String = r.ReadToEnd()
            m_Document = New XmlDocument()
            Init(xml)
        End Using
    End Sub

    Public Sub New(ByVal xml As String)
        m_Document = New XmlDocument()
        Init(xml)
    End Sub

    Public Sub New(ByVal x As XmlDocument)
        m_Document = x
        Init()
    End Sub

    ''' <summary>
    ''' Loads nothing and runs no Init, so CompositionElement stays Nothing and the size stays 0 by
    ''' 0.
    ''' </summary>
    Public Sub New()
        m_Document = New XmlDocument()
    End Sub

    Protected Sub Init(ByVal xml As String)
        ' Set before LoadXml so external resources named in the text are never resolved during the
        ' load.
        m_Document.XmlResolver = Nothing
        m_Document.LoadXml(xml)
        Init()
    End Sub

    ''' <summary>
    ''' Base64 of a SHA-256 hash over the UTF-8 bytes of OuterXml, so any change in the markup, even
    ''' whitespace, changes the result; the string is always 44 characters.
    ''' </summary>
    Public Function CreateSignature() As String
        SyncLock (m_Hash)
            Return Convert.ToBase64String(m_Hash.ComputeHash(Encoding.UTF8.GetBytes(m_Document.OuterXml)))
        End SyncLock

    End Function


    Protected Sub Init()
        ' Selecting from the document node matches only a root element named Composition, not one
        ' nested deeper.
        m_Composition = m_Document.SelectSingleNode("Composition")
        If m_Composition Is Nothing Then
            Throw New GraphicsException("Invalid document format, missing Composition")
        End If

        Dim width As XmlNode = m_Composition.Attributes.GetNamedItem("Width")
        If width Is Nothing Then
            Throw New GraphicsException("Invalid document format, missing Width")
        End If
        ' CInt throws if the attribute text is not a number, so a bad Width fails the whole load.
        m_Width = CInt(width.InnerText)

        Dim height As XmlNode = m_Composition.Attributes.GetNamedItem("Height")
        If height Is Nothing Then
            Throw New GraphicsException("Invalid document format, missing Height")
        End If
        m_Height = CInt(height.InnerText)


    End Sub

    Public ReadOnly Property CompositionElement() As XmlNode
        Get
            Return m_Composition
        End Get
    End Property

    Public Function ToXML() As String
        ' Convert it into an XML string

        Dim sb As New StringBuilder()

        Dim s As New XmlWriterSettings()
        s.Indent = True
        ' Line breaks inside text content are rewritten to the writer's newline sequence.
        s.NewLineHandling = NewLineHandling.Replace

        ' A plain StringWriter reports UTF-16, which would make the XML declaration say utf-16;
        ' this writer reports UTF-8 so the declaration matches the bytes Save writes.
        Using sw As New Utf8StringWriter(sb)
            Using w As XmlWriter = XmlWriter.Create(sw, s)
                m_Document.Save(w)
            End Using
        End Using

        Return sb.ToString()

    End Function

    Public Overridable Sub Save(ByVal szFilename As String)

        Dim strXML As String = ToXML()

        ' Encoding.UTF8 writes a byte order mark ahead of the text.
        File.WriteAllText(szFilename, strXML, Encoding.UTF8)

    End Sub

    Private Class Utf8StringWriter
        Inherits StringWriter

        Public Sub New(ByVal sb As StringBuilder)
            MyBase.New(sb)
        End Sub

        Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
            Get
                Return System.Text.Encoding.UTF8
            End Get
        End Property
    End Class

End Class
