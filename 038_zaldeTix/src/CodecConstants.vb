''' <summary>
''' Media Foundation transform results the codec code tests for.
''' </summary>
Public Class CodecConstants
    Public Const MF_E_TRANSFORM_NEED_MORE_INPUT As Integer = &HC00D6D72
    Public Const MF_E_TRANSFORM_STREAM_CHANGE As Integer = &HC00D6D61
End Class
