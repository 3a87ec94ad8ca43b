''' <summary>
''' Reads a settings XML file from the common application data folder once, when constructed, and
''' derives three feature flags from its maximumHeight value. A missing file, missing element or
''' unparsable number leaves every flag False. Any value that parses enables the base flag, and a
''' value of 2160 or more also enables Animations and PSDImport; Title uses Animations to choose
''' between its Advanced and Standard suffixes.
''' </summary>
Public Class GraphicsLicensing
    Dim m_Enabled As Boolean = False
    Dim m_Animations As Boolean = False
    Dim m_PSDImport As Boolean = False
    Public Sub New()
        Dim filename As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\calneRel\es.xml"
        If IO.File.Exists(filename) = True Then
            Dim doc As New Xml.XmlDocument
            ' With no resolver, the parser does not fetch any external resource that the file
            ' refers to.
            doc.XmlResolver = Nothing
            doc.LoadXml(IO.File.ReadAllText(filename))
            Dim node As Xml.XmlNode = doc.SelectSingleNode("//maximumHeight")
            If node IsNot Nothing Then
                Dim height As Integer = 0
                If Integer.TryParse(node.InnerText, height) = True Then
                    m_Enabled = True
                    If height >= 2160 Then
                        m_Animations = True
                        m_PSDImport = True
                    End If
                End If
            End If
        End If
    End Sub
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return m_Enabled
        End Get
    End Property
    Public ReadOnly Property Animations() As Boolean
        Get
            Return m_Animations
        End Get
    End Property
    Public ReadOnly Property PSDImport() As Boolean
        Get
            Return m_PSDImport
        End Get
    End Property
    Public ReadOnly Property Title() As String
        Get
            If m_Animations = True Then
                Return My.Application.Info.Title & " Advanced - " & My.Application.Info.Version.ToString
            Else
                Return My.Application.Info.Title & " Standard - " & My.Application.Info.Version.ToString
            End If
        End Get
    End Property
End Class
