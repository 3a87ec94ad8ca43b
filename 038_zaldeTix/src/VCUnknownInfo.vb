''' <summary>
''' A stream description that carries only a stream index, tagged with the Unknown frame type.
''' </summary>
Public Class VCUnknownInfo
    Inherits VCInfo

    Public Sub New(ByVal indx As Integer)
        MyBase.New(VCFrameType.Unknown, indx)
    End Sub

End Class
