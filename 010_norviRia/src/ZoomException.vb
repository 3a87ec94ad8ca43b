''' <summary>
''' An exception tagged with the operation that failed, exposed as ZoomSource. One constructor
''' accepts a stack trace captured elsewhere; the others leave it empty, and the StackTrace override
''' then falls back to the base trace.
''' </summary>
Public Class ZoomException

    Inherits Exception

    Private m_Source As ZoomExceptionSource
    Private m_StackTrace As String

    Public Sub New(ByVal message As String, ByVal stackTrace As String, ByVal src As ZoomExceptionSource)
        MyBase.New(message)
        m_Source = src
        m_StackTrace = stackTrace
    End Sub

    Public Sub New(ByVal message As String, ByVal src As ZoomExceptionSource)
        MyBase.New(message)
        m_Source = src
        m_StackTrace = ""
    End Sub

    Public Sub New(ByVal innerException As Exception, ByVal src As ZoomExceptionSource)
        ' Copies the inner exception's message and keeps that exception as InnerException.
        MyBase.New(innerException.Message, innerException)
        m_Source = src
        m_StackTrace = ""
    End Sub

    Public Overrides ReadOnly Property StackTrace() As String
        Get
            If String.IsNullOrEmpty(m_StackTrace) Then Return MyBase.StackTrace
            Return m_StackTrace
        End Get
    End Property

    Public ReadOnly Property ZoomSource() As ZoomExceptionSource
        Get
            Return m_Source
        End Get
    End Property

End Class
