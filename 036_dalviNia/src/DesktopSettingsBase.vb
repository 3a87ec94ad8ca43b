''' <summary>
''' Holds capture settings with their defaults: cursor shown, "Loopback" audio device, 30 fps, GPU
''' on, audio-only off. The constructor calls the overridable Load, so a subclass's Load runs before
''' that subclass's own field initializers.
''' </summary>
Public Class DesktopSettingsBase

    Protected m_ShowCursor As Boolean = True
    Protected m_AudioDevice As String = "Loopback"
    ''' <summary>
    ''' The capture server skips its per-frame wait when this is 0 or less.
    ''' </summary>
    Protected m_MaximumFrameRate As Single = 30
    Protected m_Minimise As Boolean = False
    Protected m_GPU As Boolean = True
    Protected m_AudioOnly As Boolean = False

    Public Property GPU As Boolean
        Get
            Return m_GPU
        End Get
        Set(ByVal value As Boolean)
            m_GPU = value
        End Set
    End Property

    Public Property ShowCursor As Boolean
        Get
            Return m_ShowCursor
        End Get
        Set(ByVal value As Boolean)
            m_ShowCursor = value
        End Set
    End Property

    Public Property AudioDevice As String
        Get
            Return m_AudioDevice
        End Get
        Set(ByVal value As String)
            m_AudioDevice = value
        End Set
    End Property

    Public Property MaximumFrameRate As Single
        Get
            Return m_MaximumFrameRate
        End Get
        Set(ByVal value As Single)
            m_MaximumFrameRate = value
        End Set
    End Property

    Public Property Minimise As Boolean
        Get
            Return m_Minimise
        End Get
        Set(ByVal value As Boolean)
            m_Minimise = value
        End Set
    End Property

    Public Property AudioOnly As Boolean
        Get
            Return m_AudioOnly
        End Get
        Set(ByVal value As Boolean)
            m_AudioOnly = value
        End Set
    End Property

    ''' <summary>
    ''' Save and Load are empty here, so settings held by this base type are not persisted.
    ''' </summary>
    Public Overridable Sub Save()
    End Sub

    Public Overridable Sub Load()
    End Sub

    Public Sub New()
        Load()
    End Sub

End Class
