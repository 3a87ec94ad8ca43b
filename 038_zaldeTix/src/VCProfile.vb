''' <summary>
''' This abstract class is designed to help abstract certain aspects of the Codecs.  Since each codec has different
''' settings and "advanced settings", there is no clear way of defining what settings are available in the codec.  The
''' instance of this class simply stores some data that the instance is set for.  For instance, they may
''' define an X264 profile with certain settings, and the user chooses which VCProfile they wish to use.
''' This way, each codec can implement it's VCProfile how ever it wants.
''' </summary>
Public Class VCProfile
    ''' <summary>
    ''' Name shown to the user when choosing a profile. ToString returns it, so list controls
    ''' display the profile by name.
    ''' </summary>
    Private m_Name As String

    ''' <summary>
    ''' The name is not validated; Nothing is accepted.
    ''' </summary>
    Public Sub New(ByVal szName As String)
        m_Name = szName
    End Sub

    ''' <summary>
    ''' Gets the name displayed to the user when choosing a VCProfile 
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property


    Public Overrides Function ToString() As String
        Return m_Name
    End Function

End Class
