''' <summary>
''' Formats text with the current time and adds a countdown form: a format item whose spec holds a
''' date, a bar and a pattern shows the time left until that date. Other specs format the argument
''' normally, and any failure returns the input unchanged.
''' </summary>
Public Class TitleFormatter
    Implements ICustomFormatter
    Implements IFormatProvider


    Public Function Format(ByVal format1 As String, ByVal arg As Object, ByVal formatProvider As System.IFormatProvider) As String Implements ICustomFormatter.Format
        If format1 IsNot Nothing AndAlso format1.Contains("|") Then
            Dim a() As String = format1.Split("|")

            Dim d As Date
            If Date.TryParse(a(0), d) Then
                ' The remaining span becomes a Date of that many ticks, formatted with the
                ' pattern, e.g. 90 minutes left with HH:mm:ss gives 01:30:00; a span of a day or
                ' more carries into the date part.
                Dim t As TimeSpan = d.Subtract(Now)

                Dim l As Long = t.Ticks
                ' Once the date has passed, the countdown stays at zero.
                If l < 0 Then l = 0

                Dim v As Date = New Date(l)
                Return v.ToString(a(1))
            End If
        End If

        Return String.Format("{0:" & format1 & "}", arg)
    End Function

    Public Function GetFormat(ByVal formatType As System.Type) As Object Implements System.IFormatProvider.GetFormat
        ' Returning Me for ICustomFormatter makes String.Format send each item through Format.
        If formatType Is GetType(ICustomFormatter) Then
            Return Me
        Else
            Return Nothing
        End If
    End Function

    Public Function GetFormattedText(ByVal input As String) As String
        Try
            ' Supplies Now as argument 0 for every format item.
            Return String.Format(Me, input, Now())
        Catch ex As Exception
            Return input
        End Try
    End Function
End Class
