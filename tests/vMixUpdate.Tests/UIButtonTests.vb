Imports System.Drawing
Imports Xunit

Public Class UIButtonTests

    <Fact>
    Public Sub CompatibleTextRenderingPaintsTextInForeColor()
        ' Red "WWW" on an 80x30 button, drawn with compatible text rendering.
        Using b As New vMixUpdate.UIButton With {.UseCompatibleTextRendering = True, .ForeColor = Color.Red, .Text = "WWW", .Size = New Size(80, 30)}
            Using bmp As New Bitmap(80, 30)
                b.DrawToBitmap(bmp, New Rectangle(0, 0, 80, 30))
                Dim red As Integer = 0
                For x As Integer = 0 To 79
                    For y As Integer = 0 To 29
                        Dim c As Color = bmp.GetPixel(x, y)
                        ' Counts near-red pixels (R above 200, G and B below 80), which allows for
                        ' antialiased edges; one is enough to pass.
                        If c.R > 200 AndAlso c.G < 80 AndAlso c.B < 80 Then red += 1
                    Next
                Next
                Assert.True(red > 0)
            End Using
        End Using
    End Sub
End Class
