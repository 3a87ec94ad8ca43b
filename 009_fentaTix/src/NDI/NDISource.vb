' Describes one NDI source by its name and address, plus the AudioOnly and LowBandwidth flags that
' NDIReceive reads when connecting. The name can be split into a machine part and a source part.
Namespace NDI
Public Class NDISource
    Public Name As String
    Public IPAddress As String

    Public LowBandwidth As Boolean
    Public AudioOnly As Boolean

    Public ReadOnly Property DisplayName As String
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property MachineName As String
        Get
            If Name IsNot Nothing Then
                ' Example: "HOST (Cam 1)" gives "HOST". A name with no "(" is returned whole,
                ' trimmed.
                Return Name.Split("("c)(0).Trim()
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property SourceName As String
        Get
            If Name IsNot Nothing Then
                If Name.Contains("(") And Name.Contains(")") Then
                    ' The text between the first "(" and the last ")" is taken, so "HOST (Cam 1)"
                    ' gives "Cam 1". A ")" must appear after that "(", or Substring receives -1
                    ' and throws.
                    Dim s As String = Name.Substring(Name.IndexOf("(") + 1)
                    s = s.Substring(0, s.LastIndexOf(")"))
                    Return s
                Else
                    Return Name
                End If
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every field is copied, so changing the copy's bandwidth flags leaves the original untouched.
    ''' </summary>
    Public Function Clone() As NDISource
        Dim r As New NDISource
        r.Name = Name
        r.IPAddress = IPAddress
        r.LowBandwidth = LowBandwidth
        r.AudioOnly = AudioOnly
        Return r
    End Function
End Class
End Namespace
