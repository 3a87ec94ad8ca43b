' These are the immutable argument objects raised for meeting events. Each class takes all its
' values in its constructor and exposes them through read-only properties, with no validation or
' conversion. Classes about a single participant derive from ZoomMeetingEventArgs, whose
' constructor stores the numeric user id; the subclasses pass that id through MyBase.New before
' setting their own fields. The remaining classes derive directly from EventArgs. Error, status
' and test results are kept as plain integers and are not mapped to enums.
#Region " General "

Public Class ZoomWindowEventArgs

    Inherits EventArgs

    ''' <summary>
    ''' The handle is stored as Int64 rather than IntPtr, so the value has the same width whatever
    ''' the process bitness.
    ''' </summary>
    Private m_Handle As Int64

    Public Sub New(ByVal h As Int64)
        m_Handle = h
    End Sub

    Public ReadOnly Property Handle() As Int64
        Get
            Return m_Handle
        End Get
    End Property

End Class

Public Class ZoomExceptionEventArgs

    Inherits EventArgs

    ''' <summary>
    ''' Holding the typed exception lets handlers read ZoomSource to tell which operation failed.
    ''' </summary>
    Private m_Exception As ZoomException

    Public Sub New(ByVal ex As ZoomException)
        m_Exception = ex
    End Sub

    Public ReadOnly Property Exception() As ZoomException
        Get
            Return m_Exception
        End Get
    End Property

End Class

Public Class ZoomMeetingInfoEventArgs

    Inherits EventArgs

    ''' <summary>
    ''' Before passing these on, the server callback replaces each missing native string with an
    ''' empty string.
    ''' </summary>
    Private m_Password As String
    Private m_Url As String

    Public Sub New(ByVal pass As String, ByVal url As String)
        m_Password = pass
        m_Url = url
    End Sub

    Public ReadOnly Property Password() As String
        Get
            Return m_Password
        End Get
    End Property

    Public ReadOnly Property URL() As String
        Get
            Return m_Url
        End Get
    End Property

End Class

Public Class ZoomErrorEventArgs

    Inherits EventArgs

    ''' <summary>
    ''' This is a plain Integer code, and nothing here maps it to a named error.
    ''' </summary>
    Private m_Error As Integer

    Public Sub New(ByVal r As Integer)
        m_Error = r
    End Sub

    Public ReadOnly Property [Error]() As Integer
        Get
            Return m_Error
        End Get
    End Property

End Class

Public Class ZoomStatusEventArgs

    Inherits EventArgs

    Private m_Type As ZoomStatusType
    ''' <summary>
    ''' Status is kept as an uninterpreted Integer, so reading it requires knowing which Type was
    ''' asked for.
    ''' </summary>
    Private m_Status As Integer

    Public Sub New(ByVal t As ZoomStatusType, ByVal r As Integer)
        m_Type = t
        m_Status = r
    End Sub

    Public ReadOnly Property Type() As ZoomStatusType
        Get
            Return m_Type
        End Get
    End Property

    Public ReadOnly Property Status() As Integer
        Get
            Return m_Status
        End Get
    End Property

End Class

Public Class ZoomTestEventArgs

    Inherits EventArgs

    ''' <summary>
    ''' The server's Test forwards the native return value here without checking whether it signals
    ''' success.
    ''' </summary>
    Private m_Result As Integer

    Public Sub New(ByVal r As Integer)
        m_Result = r
    End Sub

    Public ReadOnly Property Result() As Integer
        Get
            Return m_Result
        End Get
    End Property

End Class

Public Class ZoomMeetingEventArgs

    Inherits EventArgs

    ''' <summary>
    ''' This is the numeric meeting user id. The server's shared-audio path passes 1 here instead of
    ''' a native id.
    ''' </summary>
    Private m_UserId As UInteger

    Public Sub New(ByVal uID As UInteger)
        m_UserId = uID
    End Sub

    Public ReadOnly Property UserId() As UInteger
        Get
            Return m_UserId
        End Get
    End Property

End Class

#End Region

#Region " LanguageAvailable "

Public Class ZoomLanguageEventArgs

    Inherits EventArgs

    Private m_ID As Integer
    Private m_Name As String

    ''' <summary>
    ''' The server callback forwards a language only when its name pointer is non-null, using Param1
    ''' as the id.
    ''' </summary>
    Public Sub New(ByVal iID As Integer, ByVal szName As String)
        m_ID = iID
        m_Name = szName
    End Sub

    Public ReadOnly Property ID() As Integer
        Get
            Return m_ID
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

End Class

#End Region

#Region " GenericEvent "

Public Class ZoomGenericEventArgs

    Inherits ZoomMeetingEventArgs

    ''' <summary>
    ''' The server callback raises generic events only for the active-speaker and active-video
    ''' notice names, with the notice text as this name.
    ''' </summary>
    Private m_EventName As String
    Private m_Status As Integer

    Public Sub New(ByVal uID As UInteger, ByVal szName As String, ByVal iStatus As Integer)
        MyBase.New(uID)
        m_EventName = szName
        m_Status = iStatus
    End Sub

    Public ReadOnly Property Status() As Integer
        Get
            Return m_Status
        End Get
    End Property

    Public ReadOnly Property EventName() As String
        Get
            Return m_EventName
        End Get
    End Property

End Class

#End Region

#Region " User "

Public Class ZoomUserEventArgs

    Inherits ZoomMeetingEventArgs

    Private m_UserName As String
    Private m_Avatar As String
    ''' <summary>
    ''' This is the string form of the identity. The server callback falls back to the numeric id as
    ''' text when the native unique id is missing or empty.
    ''' </summary>
    Private m_UniqueID As String
    Private m_Updated As Boolean

    ''' <summary>
    ''' In the parameter order, the unique id comes before the display name, unlike the field order
    ''' above. Since both are strings, swapping them compiles and silently mislabels the values.
    ''' </summary>
    Public Sub New(ByVal uID As UInteger, ByVal uniqID As String, ByVal szName As String, ByVal szAvatar As String, ByVal updated As Boolean)
        MyBase.New(uID)
        m_UserName = szName
        m_Avatar = szAvatar
        m_UniqueID = uniqID
        m_Updated = updated
    End Sub

    Public ReadOnly Property Updated() As Boolean
        Get
            Return m_Updated
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            Return m_UserName
        End Get
    End Property

    Public ReadOnly Property Avatar() As String
        Get
            Return m_Avatar
        End Get
    End Property

    Public ReadOnly Property UniqueID() As String
        Get
            Return m_UniqueID
        End Get
    End Property

End Class

#End Region

#Region " Q&A "

Public Class ZoomQAEventArgs

    Inherits EventArgs

    Private m_Question As String
    Private m_Sender As String
    Private m_Answer As String

    ''' <summary>
    ''' The arguments are sender, question, answer, in that order, which differs from the field
    ''' order. All three are strings, so a positional mix-up goes unnoticed.
    ''' </summary>
    Public Sub New(ByVal s As String, ByVal q As String, ByVal a As String)
        m_Sender = s
        m_Question = q
        m_Answer = a
    End Sub

    Public ReadOnly Property Question() As String
        Get
            Return m_Question
        End Get
    End Property

    Public ReadOnly Property Sender() As String
        Get
            Return m_Sender
        End Get
    End Property

    Public ReadOnly Property Answer() As String
        Get
            Return m_Answer
        End Get
    End Property

End Class

#End Region

#Region " Chat "

Public Class ZoomChatEventArgs

    Inherits ZoomMeetingEventArgs

    Private m_Message As String

    Public ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

    Public Sub New(ByVal uID As UInteger, ByVal szMessage As String)
        MyBase.New(uID)
        m_Message = szMessage
    End Sub

End Class

#End Region

#Region " Notice "

Public Class ZoomNoticeEventArgs

    Inherits EventArgs

    Private m_Message As String
    Private m_Type As ZoomNoticeType

    ''' <summary>
    ''' The notice type comes first here. The server's GetNotice raises a notice only when the
    ''' native lookup returns a non-null pointer.
    ''' </summary>
    Public Sub New(ByVal typ As ZoomNoticeType, ByVal msg As String)
        m_Message = msg
        m_Type = typ
    End Sub

    Public ReadOnly Property Type() As ZoomNoticeType
        Get
            Return m_Type
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

End Class

#End Region
