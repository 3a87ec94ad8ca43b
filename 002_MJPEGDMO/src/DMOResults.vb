''' <summary>
''' HRESULTs the DMO returns. See MediaError.h.
''' </summary>
Module DMOResults
    Public Const S_OK As Integer = 0
    ''' <summary>
    ''' Each DMO_E_ value has its top bit set, so as an Integer it is negative, as every failing
    ''' HRESULT is.
    ''' </summary>
    Public Const DMO_E_INVALIDSTREAMINDEX As Integer = &H80040201
    Public Const DMO_E_INVALIDTYPE As Integer = &H80040202
    Public Const DMO_E_TYPE_NOT_SET As Integer = &H80040203
    Public Const DMO_E_NOTACCEPTING As Integer = &H80040204
    Public Const DMO_E_TYPE_NOT_ACCEPTED As Integer = &H80040205
    Public Const DMO_E_NO_MORE_ITEMS As Integer = &H80040206
End Module
