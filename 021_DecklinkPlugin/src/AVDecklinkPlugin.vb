' Exposes DeckLink cards through the AVSDK device, channel and stream model. DecklinkDevices
' enumerates the cards through the COM iterator on the first GetDeviceCount call, so
' GetDeviceCount must run before GetDevice. Each DecklinkDevice offers at most one input and one
' output channel, depending on which COM interfaces the card implements. DecklinkChannel holds
' per-channel settings and creates streams. A format pushed through SetFormatChanged is latched
' until HasFormatChanged consumes it. Card attributes are read through IDeckLinkAttributes, and
' any failure counts as unsupported.
Imports AVSDK
Imports DecklinkPlugin.DeckLinkAPI
Imports System.Runtime.InteropServices

Public Class DecklinkChannel
    Inherits AVChannel

    ''' <summary>
    ''' Owning device; supplies the name and the native COM object used for attribute queries and
    ''' streams.
    ''' </summary>
    Dim m_Decklink As DecklinkDevice

    Dim m_VideoFormat As AVVideoFormat
	Dim m_AudioFormat As AVAudioFormat
    Dim m_Type As AVChannelType

    Dim m_VideoConnector As AVVideoConnector
    ''' <summary>
    ''' Latch raised by SetFormatChanged and cleared by HasFormatChanged, so each change is reported
    ''' once.
    ''' </summary>
    Dim m_FormatChanged As Boolean
    Friend m_Flags As AVFlags

    ''' <summary>
    ''' 16-bit 48 kHz audio, with as many channels as the card reports (16 or 8).
    ''' </summary>
    Public Sub New(ByVal device As DecklinkDevice, ByVal type As AVChannelType)
        MyBase.New(device)
        m_Decklink = device
        m_Type = type
        ' m_Decklink is assigned first because GetMaximumAudioChannels needs it; without it the
        ' count falls back to 8.
        m_AudioFormat = New AVAudioFormat With {.Channels = GetMaximumAudioChannels(), .BitRate = 16, .SampleRate = 48000, .Float = False}
    End Sub

    ''' <summary>
    ''' Besides raising the latch, this replaces the format that GetVideoFormat returns.
    ''' </summary>
    Friend Sub SetFormatChanged(ByVal v As AVVideoFormat)
        m_VideoFormat = v
        m_FormatChanged = True
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Decklink.Name
        End Get
    End Property

    Public Overrides Function CreateStream() As AVSDK.AVStream
        ' Each call builds a new stream bound to this channel, the native device and the channel's
        ' type.
        Return New DecklinkStream(Me, m_Decklink.NativeDevice, m_Type)
    End Function

    Public Overrides Function GetAudioConnector() As AVSDK.AVAudioConnector
        Return AVAudioConnector.Analog
    End Function

    Public Overrides Function GetAudioFormat() As AVSDK.AVAudioFormat
        Return m_AudioFormat
    End Function


    Public Overrides Function GetSupportedAudioConnectors() As AVSDK.AVAudioConnector()
        Dim cnts(1) As AVAudioConnector
        cnts(0) = AVAudioConnector.Analog
        cnts(1) = AVAudioConnector.AES
        Return cnts
    End Function

    Public Overrides Function GetSupportedVideoConnectors() As AVSDK.AVVideoConnector()
        Dim cnts(5) As AVVideoConnector
        cnts(0) = AVVideoConnector.Auto
        cnts(1) = AVVideoConnector.Component
		cnts(2) = AVVideoConnector.Composite
        cnts(3) = AVVideoConnector.Separate
        cnts(4) = AVVideoConnector.SDI
		cnts(5) = AVVideoConnector.HDMI
        Return cnts
    End Function

    Public Overrides Function GetVideoConnector() As AVSDK.AVVideoConnector
        Return m_VideoConnector
    End Function

    Public Overrides Sub SetVideoConnector(ByVal av As AVSDK.AVVideoConnector)
        m_VideoConnector = av
    End Sub

    Public Overrides Function GetVideoFormat() As AVSDK.AVVideoFormat
        Return m_VideoFormat
    End Function

    Public Overrides Sub SetVideoFormat(ByVal fmt As AVSDK.AVVideoFormat)
        m_VideoFormat = fmt
    End Sub

    Public Overrides ReadOnly Property SignalDetect() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property ChangeDetection() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Consumes the latch: after one SetFormatChanged, the first call returns True with the new
    ''' format, and later calls return False until the next change.
    ''' </summary>
    Public Overrides Function HasFormatChanged(ByRef newFormat As AVSDK.AVVideoFormat) As Boolean
        If (m_FormatChanged) Then
            m_FormatChanged = False
            newFormat = m_VideoFormat
            Return True
        End If

        Return False

    End Function

    Private Function GetMaximumAudioChannels() As Integer
        ' When MTAInvoker reports it is required, the method re-runs itself through
        ' MTAInvoker.Invoke and returns the captured result.
        If MTAInvoker.IsRequired() Then
            Dim result As Integer = 0
            MTAInvoker.Invoke(Sub() result = GetMaximumAudioChannels())
            Return result
        End If

        Try
            If Not m_Decklink Is Nothing Then
                ' Assigning to IDeckLinkAttributes queries the COM object for that interface; a
                ' failure lands in the Catch and yields 8.
                Dim attrib As IDeckLinkAttributes = m_Decklink.NativeDevice

                Dim val As Long = 0
                attrib.GetInt(_BMDDeckLinkAttributeID.BMDDeckLinkMaximumAudioChannels, val)

                ' Values of 16 or more become 16 and everything below becomes 8. For example, 32
                ' gives 16, 16 gives 16 and 12 gives 8.
                If val >= 16 Then
                    Return 16
                End If
            End If
        Catch ex As Exception

        End Try

        Return 8
    End Function

    Public Overrides ReadOnly Property SupportsAlphaChannel() As Boolean
        Get

            Try
                If Not m_Decklink Is Nothing Then
                    Dim attrib As IDeckLinkAttributes = m_Decklink.NativeDevice

                    Dim val As Integer = 0
                    ' Both external keying and HD keying must be reported. The second flag is
                    ' asked only when the first is nonzero, and val is reused for it.
                    attrib.GetFlag(_BMDDeckLinkAttributeID.BMDDeckLinkSupportsExternalKeying, val)
                    If val <> 0 Then
                        attrib.GetFlag(_BMDDeckLinkAttributeID.BMDDeckLinkSupportsHDKeying, val)

                        If val <> 0 Then
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try

            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsConvert8To10Bit() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub SetFlags(ByVal av As AVSDK.AVFlags)
        m_Flags = av
    End Sub

End Class


Public Class DecklinkDevice
    Inherits AVDevice
    Dim m_Device As IDeckLink
    Dim m_Name As String
    Dim m_Index As Integer

    Public ReadOnly Property NativeDevice() As IDeckLink
        Get
            Return m_Device
        End Get
    End Property

    Dim m_InputSupport As Boolean = False
    Dim m_OutputSupport As Boolean = False

    Public Sub New(ByVal d As IDeckLink, ByVal index As Integer)
        m_Device = d
        d.GetDisplayName(m_Name)
        m_Index = index
        ' TypeOf on a COM object queries for the interface, so input and output support come from
        ' what the card implements.
        If TypeOf d Is IDeckLinkOutput Then
            m_OutputSupport = True
        End If
        If TypeOf d Is IDeckLinkInput Then
            m_InputSupport = True
        End If
    End Sub

    Public Overrides Function GetChannel(ByVal index As Integer, ByVal type As AVSDK.AVChannelType) As AVSDK.AVChannel
        ' Each device exposes one channel per type, at index 0. Each call builds a fresh channel,
        ' so settings are not shared between returned channels.
        If index > 0 Then
            Throw New DecklinkException("Invalid Channel Index")
        End If

        Return New DecklinkChannel(Me, type)
    End Function

    Public Overrides Function GetChannelCount(ByVal type As AVSDK.AVChannelType) As Integer

        ' Type 0 is paired with input support and type 1 with output support. Other values, or
        ' unsupported directions, give 0.
        If type = 0 And m_InputSupport Then
            Return 1
        End If
        If type = 1 And m_OutputSupport Then
            Return 1
        End If

        Return 0

    End Function


    Public Overrides ReadOnly Property Name() As String
        Get
            ' Appends the 1-based enumeration ordinal so identical cards get distinct names; index
            ' 0 gives the display name followed by " 1".
            Return m_Name & " " & (m_Index + 1)
        End Get
    End Property
End Class

Public Class DecklinkDevices
    Inherits AVDevices

    Dim m_Devices As List(Of DecklinkDevice) = New List(Of DecklinkDevice)()

    Public Overrides Function GetDevice(ByVal index As Integer) As AVSDK.AVDevice
        ' The list is not filled here; if GetDeviceCount has not run, every index throws.
        If index >= m_Devices.Count Then
            Throw New DecklinkException("Invalid Device Index")
        End If

        Return m_Devices(index)
    End Function

    Public Overrides Function GetDeviceCount() As Integer
        ' Enumeration is lazy. If it finds no cards, each later call tries again.
        If m_Devices.Count = 0 Then
            _FillDevices()
        End If

        Return m_Devices.Count
    End Function

    Private Sub _FillDevices()
        Try
            Dim it As CDeckLinkIterator = New CDeckLinkIterator()

            Dim ctr As Integer = 0

            Try
                While (True)
                    Dim dl As IDeckLink = Nothing
                    ' Next leaves dl as Nothing when the iterator is exhausted, which ends the
                    ' loop; ctr becomes each device's ordinal.
                    it.Next(dl)

                    If (dl Is Nothing) Then
                        Exit While
                    End If

                    m_Devices.Add(New DecklinkDevice(dl, ctr))
                    ctr = ctr + 1
                End While
            Finally
                ' The iterator is released even on error. The outer Catch swallows failures and
                ' keeps the devices added so far.
                Marshal.ReleaseComObject(it)
            End Try
        Catch ex As Exception

        End Try

    End Sub


End Class

''' <summary>
''' Bits of AVFlags that SetFlags passes to the stream.
''' </summary>
<Flags>
Public Enum DecklinkOptionFlags
    DecklinkConvert10bit = 1
    DecklinkAlphaChannel = 2
End Enum

''' <summary>
''' Thrown for out-of-range device and channel indices.
''' </summary>
Public Class DecklinkException

    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
