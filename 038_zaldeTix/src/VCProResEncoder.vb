''' <summary>
''' An FFEncoder set up for the prores codec with the YUV422P10 video format.
''' </summary>
Public Class VCProResEncoder
    Inherits FFEncoder

    Public Sub New()
        MyBase.New("prores", _
                   VCVideoFormat.YUV422P10, _
        5)
    End Sub

End Class
