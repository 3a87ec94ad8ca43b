' Enumerations that classify frame kinds and name pixel formats by unsigned 32-bit code.
Imports System.Drawing.Imaging

Namespace NDI

#Region "Enumerations"

    Public Enum NDIFrameType
        None = 0
        Video = 1
        Audio = 2
        Metadata = 3
        ''' <summary>
        ''' Brackets let the reserved word Error serve as a member name.
        ''' </summary>
        [Error] = 4
    End Enum

    Public Enum NDIFourCC As UInteger
        UYVY = &H59565955UI
        BGRA = &H41524742UI
        BGRX = &H58524742UI
    End Enum


#End Region

End Namespace
