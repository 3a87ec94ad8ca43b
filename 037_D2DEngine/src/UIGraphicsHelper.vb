' Windows Forms helpers that let a user pick an image file and bind it to a GraphicsBitmapSource,
' plus an operating-system version check.
Imports GraphicsEngine
Imports System.Windows.Forms
Imports System.Diagnostics

Public Class UIGraphicsHelper

    ''' <summary>
    ''' Pairs of description and pattern separated by bars, as OpenFileDialog.Filter expects; the
    ''' second pair allows any file.
    ''' </summary>
    Public Const ImageFilter As String = "Image Files (*.bmp;*.png;*.jpg;*.gif;*.dds)|*.bmp;*.png;*.jpg;*.gif;*.dds|All Files (*.*)|*.*"

    ''' <summary>
    ''' On OK, the chosen path goes through SetBitmapSource, which may replace bmp with a new
    ''' object. On cancel, bmp is left as it was and the function returns False.
    ''' </summary>
    Public Shared Function BrowseBitmap(ByVal c As GraphicsCompositionBase, ByRef bmp As GraphicsBitmap) As Boolean
        Using o As OpenFileDialog = New OpenFileDialog
            o.CheckFileExists = True
            o.Filter = ImageFilter
            If o.ShowDialog = DialogResult.OK Then
                SetBitmapSource(c, bmp, o.FileName)
                Return True
            End If
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Preselects src and returns the chosen path, or Nothing when the dialog is cancelled.
    ''' </summary>
    Public Shared Function BrowseBitmap(ByVal src As String) As String
        Using o As OpenFileDialog = New OpenFileDialog
            o.CheckFileExists = True
            o.FileName = src
            o.Filter = ImageFilter
            If o.ShowDialog = DialogResult.OK Then
                Return o.FileName
            End If
        End Using
        Return Nothing
    End Function

    Public Shared Function GetBitmapSource(ByVal bmp As GraphicsBitmap) As String
        If bmp IsNot Nothing AndAlso TypeOf bmp Is GraphicsBitmapSource Then
            Return DirectCast(bmp, GraphicsBitmapSource).Source
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' ResetAll runs with the new path first. An existing GraphicsBitmapSource is reused; otherwise
    ''' a new one bound to c replaces the caller's variable.
    ''' </summary>
    Public Shared Sub SetBitmapSource(ByVal c As GraphicsCompositionBase, ByRef bmp As GraphicsBitmap, ByVal src As String)
        GraphicsBitmapSource.ResetAll(src)
        If bmp IsNot Nothing AndAlso TypeOf bmp Is GraphicsBitmapSource Then
            DirectCast(bmp, GraphicsBitmapSource).Source = src
        Else
            Dim bt As GraphicsBitmapSource = New GraphicsBitmapSource(c)
            bt.Source = src
            bmp = bt
        End If
    End Sub

    Public Shared Function IsWindows10OrHigher() As Boolean
        ' Reads the product major version of kernel32.dll in the system folder.
        Dim k As FileVersionInfo = FileVersionInfo.GetVersionInfo(String.Concat(Environment.GetFolderPath(Environment.SpecialFolder.System), "\kernel32.dll"))
        If k.ProductMajorPart >= 10 Then
            Return True
        End If
        Return False
    End Function

End Class
