Imports System

Imports System.Net
Imports System.Xml

Public Class PTZException
    Inherits Exception

    ''' <summary>
    ''' Only a message can be given. No inner exception can be attached through this type.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

''' <summary>
''' PTZ position information
''' </summary>
<Serializable()> _
Public Class PTZPosition

  ''' <summary>
  ''' Create new object
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' All values start at 0. This is also the value FromXML leaves for any element missing from
  ''' the input.
  ''' </summary>
  Private m_Pan As Single = 0.0F
  Private m_Tilt As Single = 0.0F
  Private m_Zoom As Single = 0.0F
  Private m_Iris As Single = 0.0F
  Private m_Focus As Single = 0.0F

  ''' <summary>
  ''' Convert to XML
  ''' </summary>
  ''' <returns>XML</returns>
  Public Function ToXML() As String
     Dim xmlDoc As New XmlDocument()

     ' These element names must match the ones FromXML looks up. Renaming one here breaks
     ' reading back earlier output.
     Dim node As XmlNode = xmlDoc.CreateElement("PTZPosition")

     Dim child As XmlNode

     ' CultureInfo("") is the invariant culture, so numbers always use "." as the decimal
     ' mark. Under a culture such as German, 1.5 would otherwise be written "1,5", and FromXML
     ' could not read it back.
     Dim nfi As New System.Globalization.CultureInfo("")

     child = xmlDoc.CreateElement("Pan")
     child.InnerText = m_Pan.ToString(nfi)
     node.AppendChild(child)

     child = xmlDoc.CreateElement("Tilt")
     child.InnerText = m_Tilt.ToString(nfi)
     node.AppendChild(child)

     child = xmlDoc.CreateElement("Zoom")
     child.InnerText = m_Zoom.ToString(nfi)
     node.AppendChild(child)

     child = xmlDoc.CreateElement("Iris")
     child.InnerText = m_Iris.ToString(nfi)
     node.AppendChild(child)

     child = xmlDoc.CreateElement("Focus")
     child.InnerText = m_Focus.ToString(nfi)
     node.AppendChild(child)

     xmlDoc.AppendChild(node)

     ' No XML declaration is created, so the result is just the PTZPosition element with its
     ' five children.
     Return xmlDoc.OuterXml
  End Function

  ''' <summary>
  ''' Create PTZ position from XML.
  ''' </summary>
  ''' <param name="xml">XML.</param>
  ''' <returns>PTZ position if successful, nothing otherwise.</returns>
  Public Shared Function FromXML(ByVal xml As String) As PTZPosition
     If String.IsNullOrEmpty(xml) Then Return Nothing

     Dim xmlDoc As XmlDocument = New XmlDocument()
     ' With no resolver, LoadXml does not fetch external DTDs or entities that the input
     ' refers to.
     xmlDoc.XmlResolver = Nothing
     ' Malformed XML makes LoadXml throw an XmlException, which is not caught here. So only
     ' null or empty input returns Nothing without an exception.
     xmlDoc.LoadXml(xml)

     ' This must be the same culture that ToXML writes with, or the decimal separator will not
     ' round-trip.
     Dim nfi As New System.Globalization.CultureInfo("")

     ' The root element's name is not checked. Any root that has Pan/Tilt/Zoom/Iris/Focus
     ' children is accepted.
     Dim node As XmlNode = xmlDoc.DocumentElement

     If Not node Is Nothing Then
        Dim result As PTZPosition = New PTZPosition()

        Dim child As XmlNode

        ' Only a direct child of the root matches. A missing element leaves that value at its
        ' default of 0.
        child = node.SelectSingleNode("Pan")
        If Not child Is Nothing Then
           ' Single.Parse throws on empty or non-numeric text instead of skipping the field.
           result.Pan = Single.Parse(child.InnerText, nfi)
        End If

        child = node.SelectSingleNode("Tilt")
        If Not child Is Nothing Then
           result.Tilt = Single.Parse(child.InnerText, nfi)
        End If

        child = node.SelectSingleNode("Zoom")
        If Not child Is Nothing Then
           result.Zoom = Single.Parse(child.InnerText, nfi)
        End If

        child = node.SelectSingleNode("Iris")
        If Not child Is Nothing Then
           result.Iris = Single.Parse(child.InnerText, nfi)
        End If

        child = node.SelectSingleNode("Focus")
        If Not child Is Nothing Then
           result.Focus = Single.Parse(child.InnerText, nfi)
        End If

        Return result
     End If

     Return Nothing
  End Function

  ''' <summary>
  ''' Pan.
  ''' </summary>
  Public Property Pan() As Single
     Get
        Return m_Pan
     End Get
     Set(ByVal value As Single)
        m_Pan = value
     End Set
  End Property

  ''' <summary>
  ''' Tilt.
  ''' </summary>
  Public Property Tilt() As Single
     Get
        Return m_Tilt
     End Get
     Set(ByVal value As Single)
        m_Tilt = value
     End Set
  End Property

  ''' <summary>
  ''' Zoom.
  ''' </summary>
  Public Property Zoom() As Single
     Get
        Return m_Zoom
     End Get
     Set(ByVal value As Single)
        m_Zoom = value
     End Set
  End Property

  ''' <summary>
  ''' Iris.
  ''' </summary>
  Public Property Iris() As Single
     Get
        Return m_Iris
     End Get
     Set(ByVal value As Single)
        m_Iris = value
     End Set
  End Property

  ''' <summary>
  ''' Focus.
  ''' </summary>
  Public Property Focus() As Single
     Get
        Return m_Focus
     End Get
     Set(ByVal value As Single)
        m_Focus = value
     End Set
  End Property

End Class

''' <summary>
''' PTZ provider attribute.
''' </summary>
Public Class PTZProviderAttribute
  Inherits Attribute

  ''' <summary>
  ''' The three constructor arguments are stored as given and cannot change after construction.
  ''' </summary>
  Private m_FriendlyName As String
  Private m_ConnectionName As String
  Private m_ConnectionDescription As String
  ''' <summary>
  ''' The constructor does not set Type. It stays Nothing unless the attribute usage assigns it
  ''' by name.
  ''' </summary>
  Private m_Type As Type

  ''' <summary>
  ''' Create new object.
  ''' </summary>
  ''' <param name="frName">Friendly name of camera.</param>
  ''' <param name="conName">Name of connection parameter.</param>
  ''' <param name="conDesc">Description of connection parameter.</param>
  Public Sub New(ByVal frName As String, ByVal conName As String, ByVal conDesc As String)
     m_FriendlyName = frName
     m_ConnectionName = conName
     m_ConnectionDescription = conDesc
  End Sub

  ''' <summary>
  ''' Friendly name of camera.
  ''' </summary>
  Public ReadOnly Property FriendlyName() As String
     Get
        Return m_FriendlyName
     End Get
  End Property

  ''' <summary>
  ''' The name of connection parameter.
  ''' </summary>
  Public ReadOnly Property ConnectionName() As String
     Get
        Return m_ConnectionName
     End Get
  End Property

  ''' <summary>
  ''' The description of connection parameter.
  ''' </summary>
  Public ReadOnly Property ConnectionDescription() As String
     Get
        Return m_ConnectionDescription
     End Get
  End Property

  ''' <summary>
  ''' Type of provider.
  ''' </summary>
  Public Property Type() As Type
     Get
        Return m_Type
     End Get
     Set(ByVal value As Type)
        m_Type = value
     End Set
  End Property

End Class

''' <summary>
''' WebClient with Timeout setting for WebRequest.
''' </summary>
Public Class WebClientEx
  Inherits WebClient

  Private m_Timeout As Integer

  ''' <summary>
  ''' Override GetWebRequest method from WebClient to set WebRequest Timeout property.
  ''' </summary>
  ''' <param name="address">Address.</param>
  ''' <returns>WebRequest.</returns>
  Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
     Dim webReq As WebRequest = MyBase.GetWebRequest(address)

     ' This applies the stored timeout to every request the client makes. A value of -1 means
     ' no timeout. Any other negative value makes this setter throw when a request is created.
     webReq.Timeout = m_Timeout

     Return webReq
  End Function

  ''' <summary>
  ''' Create new object.
  ''' </summary>
  ''' <param name="timeout">Timeout in millisecond.</param>
  Public Sub New(ByVal timeout As Integer)
     ' The value is not checked here. An invalid timeout only fails later, in GetWebRequest.
     m_Timeout = timeout
  End Sub
End Class

''' <summary>
''' PTZ provider interface.
''' </summary>
Public Interface IPTZProvider
  ''' <summary>
  ''' Establish connection.
  ''' </summary>
  ''' <param name="connection">Connection.</param>
  Sub Connect(ByVal connection As String)

  ''' <summary>
  ''' Disconnect.
  ''' </summary>
  Sub Disconnect()

  ''' <summary>
  ''' Check the device is connected.
  ''' </summary>
  ''' <returns>True if connected, false otherwise.</returns>
  Function IsConnected() As Boolean

  ''' <summary>
  ''' Set the PTZ position. Commands will be sent to PTZ device as fast as possible.
  ''' </summary>
  ''' <param name="p">The position.</param>
  Sub SetPosition(ByVal p As PTZPosition)

  ''' <summary>
  ''' Get the current PTZ position. The current PTZ position might not be available immediately, duration depending
  '''on actual PTZ device.
  ''' </summary>
  ''' <returns>The PTZ position, null if not available yet.</returns>
  Function GetPosition() As PTZPosition

  ''' <summary>
  ''' Send zoom command
  ''' </summary>
  ''' <param name="z">Zoom command.</param>
  ''' <param name="speed">Zoom speed, valid value from 0.0 to 1.0.</param>
  Sub Zoom(ByVal z As ZoomCommand, ByVal speed As Single)

  ''' <summary>
  ''' Send focus command
  ''' </summary>
  ''' <param name="f">Focus command.</param>
  ''' <param name="speed">Focus speed, valid value from 0.0 to 1.0.</param>
  Sub Focus(ByVal f As FocusCommand, ByVal speed As Single)

  ''' <summary>
  ''' Send pan/tilt command.
  ''' </summary>
  ''' <param name="pt">Pan/tilt command.</param>
  ''' <param name="panSpeed">Pan speed, valid value from 0.0 to 1.0.</param>
  ''' <param name="tiltSpeed">Tilt speed, valid value from 0.0 to 1.0.</param>
  Sub PanTilt(ByVal pt As PanTiltCommand, ByVal panSpeed As Single, ByVal tiltSpeed As Single)

  ''' <summary>
  ''' Send tally command.
  ''' </summary>
  ''' <param name="preview">True if preview light is on, false otherwise.</param>
  ''' <param name="output">True if output light is on, false otherwise.</param>
  Sub Tally(ByVal preview As Boolean, ByVal output As Boolean)
End Interface

''' <summary>
''' PTZ provider interface version 2. Some device support setting PTZ to specific position faster than PanTilt
''' and Zoom command.
''' </summary>
Public Interface IPTZProvider2
  Inherits IPTZProvider

  ''' <summary>
  ''' Set the PTZ position. Commands will be sent to PTZ device as fast as possible.
  ''' </summary>
  ''' <param name="p">The position.</param>
  ''' <param name="panTiltSpeed">The specified speed of PanTilt command in range 0 to 1.</param>
  ''' <param name="zoomSpeed">The specified speed of Zoom command in range 0 to 1.</param>
  Sub SetPosition2(ByVal p As PTZPosition, ByVal panTiltSpeed As Single, ByVal zoomSpeed As Single)

End Interface

''' <summary>
''' Zoom command.
''' </summary>
Public Enum ZoomCommand
  ''' <summary>Stop zoom.</summary>
  [Stop] = 0

  ''' <summary>Tele.</summary>
  Tele = 1

  ''' <summary>Wide.</summary>
  Wide = 2

  ''' <summary>Names the providers use for the same commands.</summary>
  ZoomIn = Tele
  ZoomOut = Wide
  StopZoom = [Stop]
  None = [Stop]
  Halt = [Stop]
End Enum

''' <summary>
''' Focus command.
''' </summary>
Public Enum FocusCommand
  ''' <summary>Stop focus.</summary>
  [Stop] = 0

  ''' <summary>Far.</summary>
  Far = 1

  ''' <summary>Near.</summary>
  Near = 2

  Auto = 3
  Manual = 4

End Enum

''' <summary>
''' Pan/tilt command.
''' </summary>
Public Enum PanTiltCommand
  ''' <summary>Stop pan/tilt.</summary>
  [Stop] = 0

  ''' <summary>Go to home position.</summary>
  Home = 1

  ''' <summary>Up.</summary>
  Up = 10

  ''' <summary>Down.</summary>
  Down = 20

  ''' <summary>Left.</summary>
  Left = 30

  ''' <summary>Right.</summary>
  Right = 40

  ''' <summary>Up left.</summary>
  UpLeft = 50

  ''' <summary>Up right.</summary>
  UpRight = 60

  ''' <summary>Down left.</summary>
  DownLeft = 70

  ''' <summary>Down right.</summary>
  DownRight = 80

  ''' <summary>Names the providers use for the same commands.</summary>
  None = [Stop]
  Halt = [Stop]
  FocusNear = Home
  TiltUp = Up
  TiltDown = Down
  PanLeft = Left
  PanRight = Right
  TiltLeftUp = UpLeft
  TiltRightUp = UpRight
  TiltLeftDown = DownLeft
  TiltRightDown = DownRight
End Enum
