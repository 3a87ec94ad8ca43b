Imports System.IO.Packaging

''' <summary>
''' Keeps a graphics document as a zip package with document.xml, resources.xml, one binary part per
''' bitmap source (named by a fresh GUID on each save) and an optional thumbnail.png. Bitmaps loaded
''' from a package are registered in the shared bitmap cache and taken out of it again on dispose.
''' </summary>
Public Class GraphicsDocumentZip
    Inherits GraphicsDocumentXML
    ''' <summary>
    ''' Bitmap cache that the stream constructor fills from the package and that Save reads back
    ''' through GetURLsInUse and GetResources.
    ''' </summary>
    Dim m_Cache As GraphicsBitmapCache
    ''' <summary>
    ''' Filenames the stream constructor registered with the cache; DisposeInternal removes each one
    ''' again. It stays empty when the XmlDocument constructor is used, so disposal then leaves the
    ''' cache untouched.
    ''' </summary>
    Dim m_CacheFilenames As New List(Of String)
    ''' <summary>
    ''' PNG bytes of the preview image, or Nothing; Save writes /thumbnail.png only when this is
    ''' set.
    ''' </summary>
    Dim m_Thumbnail() As Byte
    Dim m_Generalize As Boolean
    ''' <summary>
    ''' Wraps an XML document that is already loaded; no package is read here, so nothing is added
    ''' to the cache.
    ''' </summary>
    Public Sub New(x As System.Xml.XmlDocument, c As GraphicsBitmapCache, generalize As Boolean)
        MyBase.New(x)
        m_Cache = c
        m_Generalize = generalize
    End Sub
    Public Property Thumbnail() As Byte()
        Get
            Return m_Thumbnail
        End Get
        Set(value As Byte())
            m_Thumbnail = value
        End Set
    End Property
    ''' <summary>
    ''' Opens the package read-only and returns only the thumbnail part, or Nothing when the package
    ''' has none, without loading the document or any bitmaps.
    ''' </summary>
    Shared Function GetThumbnail(szFilename As String) As Byte()
        Using z As ZipPackage = CType(ZipPackage.Open(szFilename, IO.FileMode.Open, IO.FileAccess.Read), ZipPackage)
            Return GetThumbnailInternal(z)
        End Using
    End Function
    ''' <summary>
    ''' Loads a package in a fixed order: document.xml goes to Init, then every resource in
    ''' resources.xml is decoded into bitmaps and registered in the device's cache, and the
    ''' thumbnail is read last, before the package is closed.
    ''' </summary>
    Public Sub New(str As IO.Stream, dev As GraphicsDevice)
        m_Cache = dev.BitmapCache
        Using z As ZipPackage = CType(ZipPackage.Open(str, IO.FileMode.Open, IO.FileAccess.Read), ZipPackage)
            ' Unlike the thumbnail, document.xml and resources.xml are fetched with no PartExists
            ' check, so both must be in the package.
            Dim xml As String = ReadXML(z, "/document.xml")
            Init(xml)
            xml = ReadXML(z, "/resources.xml")
            Dim doc As Xml.XmlDocument = XMLHelper.CreateSecureXMLDocument()
            doc.LoadXml(xml)
            For Each n As Xml.XmlNode In doc.SelectNodes("resources/resource")
                Dim fa As Xml.XmlNode = n.Attributes.GetNamedItem("filename")
                ' A resource element without a filename attribute is skipped entirely, so its
                ' bitmaps are never loaded.
                If fa IsNot Nothing Then
                    Dim filename As String = fa.InnerText
                    Dim l As New List(Of GraphicsBitmapResource)
                    For Each res As Xml.XmlNode In n.SelectNodes("source")
                        Dim ga As Xml.XmlNode = res.Attributes.GetNamedItem("guid")
                        ' A source without a guid is skipped, so a resource can still be
                        ' registered with an empty bitmap list.
                        If ga IsNot Nothing Then
                            Using str2 As IO.Stream = ReadStream(z, "/" & ga.InnerText)
                                Dim b As GraphicsBitmapResource = Nothing
                                ' The bitmap is created on the dispatcher thread. The code reads b
                                ' straight after Invoke, so it depends on Invoke running the
                                ' delegate before it returns.
                                GraphicsDispatcher.Current.Invoke(Sub()
                                                                      b = dev.CreateBitmap(res.InnerText, str2)
                                                                  End Sub)
                                b.Shared = True
                                ' Rewinds after CreateBitmap has used the stream, so the raw bytes
                                ' are copied from the start; keeping them in SourceData lets Save
                                ' write the bitmap again without the original file.
                                str2.Position = 0
                                ' VB sizes arrays by upper bound, so Length - 1 gives exactly
                                ' Length bytes; a zero-length part gives an empty array.
                                Dim data(str2.Length - 1) As Byte
                                ReadAll(str2, data)
                                b.SourceData = data
                                l.Add(b)
                            End Using

                        End If
                    Next
                    GraphicsLogging.WriteInfo(filename, "DocumentBitmapAdd")
                    ' All variants are registered under one filename, and that name is recorded so
                    ' DisposeInternal can remove it later.
                    m_Cache.AddFromDocument(filename, l.ToArray)
                    m_CacheFilenames.Add(filename)
                End If
            Next
            m_Thumbnail = GetThumbnailInternal(z)
        End Using
    End Sub
    ''' <summary>
    ''' Returns a copy, so callers cannot change the list that disposal walks.
    ''' </summary>
    Public Function GetCacheFilenames() As String()
        Return m_CacheFilenames.ToArray
    End Function
    ''' <summary>
    ''' Takes every filename this document registered out of the shared cache before the base class
    ''' is disposed.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_CacheFilenames IsNot Nothing AndAlso m_Cache IsNot Nothing Then
            For Each f As String In m_CacheFilenames
                GraphicsLogging.WriteInfo(f, "DocumentBitmapRemove")
                m_Cache.RemoveFromDocument(f)
            Next
        End If
        MyBase.DisposeInternal()
    End Sub
    Private Shared Function GetThumbnailInternal(ByVal z As ZipPackage) As Byte()
        Dim m As String = "/thumbnail.png"
        If z.PartExists(New Uri(m, UriKind.Relative)) Then
            Using str As IO.Stream = ReadStream(z, m)
                ' Reads the whole part into a buffer sized to the stream length.
                Dim data(str.Length - 1) As Byte
                ReadAll(str, data)
                Return data
            End Using
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' The part must exist; its bytes are decoded as UTF-8 text.
    ''' </summary>
    Private Function ReadXML(ByVal z As ZipPackage, ByVal url As String) As String
        Using str As IO.Stream = z.GetPart(New Uri(url, UriKind.Relative)).GetStream()
            Dim data(str.Length - 1) As Byte
            ReadAll(str, data)
            Return Text.Encoding.UTF8.GetString(data)
        End Using
    End Function
    ''' <summary>
    ''' The caller owns the returned stream and must dispose it.
    ''' </summary>
    Private Shared Function ReadStream(ByVal z As ZipPackage, ByVal url As String) As IO.Stream
        Return z.GetPart(New Uri(url, UriKind.Relative)).GetStream()
    End Function
    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked for, so this loops until the buffer is full or
    ''' Read returns 0. On a short stream the rest of the buffer stays zero.
    ''' </summary>
    Private Shared Sub ReadAll(ByVal str As IO.Stream, ByVal data() As Byte)
        Dim offset As Integer = 0
        While offset < data.Length
            Dim n As Integer = str.Read(data, offset, data.Length - offset)
            If n = 0 Then Exit While
            offset += n
        End While
    End Sub
    ''' <summary>
    ''' FileMode.Create overwrites any existing file. With m_Generalize set, the Source attributes
    ''' of the in-memory document are rewritten as well, so the document keeps the new names after
    ''' saving.
    ''' </summary>
    Public Overrides Sub Save(szFilename As String)
        Using z As ZipPackage = CType(ZipPackage.Open(szFilename, IO.FileMode.Create), ZipPackage)
            Dim doc As New Xml.XmlDocument
            Dim root As Xml.XmlNode = doc.CreateElement("resources")
            ' The Bitmap nodes are collected once, and each resource URL is matched against their
            ' Source attribute.
            Dim bitmaps As Xml.XmlNodeList = m_Document.SelectNodes("//Bitmap")
            For Each res As String In m_Cache.GetURLsInUse
                ' One GUID per resource acts as the shared folder prefix for the resource and all
                ' of its variants.
                Dim gd As Guid = Guid.NewGuid
                Dim filename As String = res
                If m_Generalize = True Then
                    filename = gd.ToString & "\" & IO.Path.GetFileName(res)
                    For Each bmp As Xml.XmlNode In bitmaps
                        Dim ba As Xml.XmlNode = bmp.Attributes.GetNamedItem("Source")
                        If ba IsNot Nothing AndAlso ba.InnerText = res Then
                            ba.InnerText = filename
                        End If
                    Next
                End If
                Dim item As Xml.XmlNode = doc.CreateElement("resource")
                Dim fa As Xml.XmlAttribute = doc.CreateAttribute("filename")
                fa.InnerText = filename
                item.Attributes.Append(fa)
                For Each bitmap As GraphicsBitmapResource In m_Cache.GetResources(res)
                    ' A variant with neither stored bytes nor an existing file is left out, but
                    ' its resource element is still written, possibly with no source children.
                    If bitmap.SourceData IsNot Nothing OrElse IO.File.Exists(bitmap.Source) = True Then
                        Dim x As Xml.XmlNode = doc.CreateElement("source")
                        ' Every variant gets a second, separate GUID that names its binary part in
                        ' the package.
                        Dim g As Guid = Guid.NewGuid
                        Dim a As Xml.XmlAttribute = doc.CreateAttribute("guid")
                        a.InnerText = g.ToString
                        x.Attributes.Append(a)
                        Dim filename2 As String = bitmap.Source
                        If m_Generalize = True Then
                            filename2 = gd.ToString & "\" & IO.Path.GetFileName(bitmap.Source)
                        End If
                        x.InnerText = filename2
                        ' Bytes kept from loading take priority over reading the file from disk
                        ' again.
                        Dim b() As Byte = bitmap.SourceData
                        If b Is Nothing Then
                            b = IO.File.ReadAllBytes(bitmap.Source)
                        End If
                        WriteBinary(z, "/" & g.ToString, b, "application/octet-stream")
                        item.AppendChild(x)
                    End If
                Next
                root.AppendChild(item)
            Next
            doc.AppendChild(root)
            WriteXML(z, "/resources.xml", doc.OuterXml)
            ' ToXML runs only after the loop, so document.xml carries any Source names that
            ' generalizing rewrote.
            Dim s As String = ToXML()
            WriteXML(z, "/document.xml", s)

            If m_Thumbnail IsNot Nothing Then
                WriteBinary(z, "/thumbnail.png", m_Thumbnail, "image/png")
            End If
        End Using
    End Sub
    ''' <summary>
    ''' XML text is stored as UTF-8 bytes with a text/xml content type.
    ''' </summary>
    Private Sub WriteXML(ByVal z As ZipPackage, ByVal filename As String, ByVal xml As String)
        WriteBinary(z, filename, Text.Encoding.UTF8.GetBytes(xml), "text/xml")
    End Sub
    Private Sub WriteBinary(ByVal z As ZipPackage, ByVal filename As String, ByVal b() As Byte, mime As String)
        ' CreatePart creates a new part for each call, so every filename may be written only once
        ' per package.
        Using xmlstr As IO.Stream = z.CreatePart(New Uri(filename, UriKind.Relative), mime).GetStream()
            xmlstr.Write(b, 0, b.Length)
        End Using
    End Sub
End Class
