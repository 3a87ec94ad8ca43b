''' <summary>
''' Holds the name, address and bandwidth preferences of one NDI source, and splits a name of the
''' form "HOST (Camera 1)" into its machine and source parts.
''' </summary>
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

    ''' <summary>
    ''' Returns the trimmed text before the first "(": "HOST (Camera 1)" gives "HOST". A name
    ''' without "(" is returned whole and trimmed, and null gives an empty string.
    ''' </summary>
    Public ReadOnly Property MachineName As String
        Get
            If Name IsNot Nothing Then
                Return Name.Split("("c)(0).Trim
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property SourceName As String
        Get
            If Name IsNot Nothing Then
                ' Takes the text between the first "(" and the last ")": "HOST (Camera 1)" gives
                ' "Camera 1". If either parenthesis is missing, the full name is returned.
                If Name.Contains("(") And Name.Contains(")") Then
                    Dim s As String = Name.Substring(Name.IndexOf("(") + 1)
                    s = s.Substring(0, s.LastIndexOf(")"))
                    Return s
                Else
                    Return Name
                End If
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Copies all four fields into a new instance, so changing the clone leaves this instance
    ''' untouched.
    ''' </summary>
    Public Function Clone() As NDISource
        Return New NDISource() With {
            .Name = Name,
            .IPAddress = IPAddress,
            .LowBandwidth = LowBandwidth,
            .AudioOnly = AudioOnly
        }
    End Function

End Class
