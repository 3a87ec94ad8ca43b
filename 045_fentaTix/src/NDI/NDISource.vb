' Describes one NDI source by name and address, along with the receive options NDIReceive reads
' from it. It also splits full names of the form "machine (source)" into their two parts.
Namespace NDI
Public Class NDISource
    Public Name As String
    Public IPAddress As String
    Public LowBandwidth As Boolean
    Public AudioOnly As Boolean

    Public ReadOnly Property DisplayName() As String
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property MachineName() As String
        Get
            If (Name IsNot Nothing) Then
                ' For example, "HOST (Cam 1)" gives "HOST"; a name without "(" is returned whole
                ' after trimming.
                Return Name.Split("("c)(0).Trim
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property SourceName() As String
        Get
            If (Name IsNot Nothing) Then
                If (Name.Contains("(") And Name.Contains(")")) Then
                    ' This takes the text after the first "(" up to the last ")", so "HOST (Cam
                    ' 1)" gives "Cam 1".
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

    Public Function Clone() As NDISource
        Dim s As New NDISource
        s.Name = Name
        s.IPAddress = IPAddress
        s.LowBandwidth = LowBandwidth
        s.AudioOnly = AudioOnly
        Return s
    End Function
End Class
End Namespace
