''' <summary>
''' Carries a failed Intel Media SDK status: the message names the MFXERR member, and Result keeps
''' the code for callers to test.
''' </summary>
Class IntelMediaException
    Inherits Exception

    Private m_Result As MFXERR

    Public Sub New(ByVal result As MFXERR)
        MyBase.New("Intel Media SDK error " & result.ToString())
        m_Result = result
    End Sub

    Public ReadOnly Property Result() As MFXERR
        Get
            Return m_Result
        End Get
    End Property
End Class
