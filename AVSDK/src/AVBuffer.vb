''' <summary>
''' One video frame or one block of audio in memory the plug-in owns.
''' </summary>
Public Class AVBuffer
    Public VideoFormat As AVVideoFormat
    Public AudioFormat As AVAudioFormat
    Public MemoryPtr As IntPtr
    Public MemorySize As Integer
    ''' <summary>
    ''' Bytes of MemoryPtr that hold data.
    ''' </summary>
    Public ValidMemorySize As Integer
    ''' <summary>
    ''' Audio sample frames per channel.
    ''' </summary>
    Public Samples As Integer
    ''' <summary>
    ''' 100 ns units.
    ''' </summary>
    Public Timestamp As Long
End Class

''' <summary>
''' Stride is bytes per row: 2 per pixel for YUV (UYVY), 4 for RGB (BGRA).
''' </summary>
Public Structure AVVideoFormat
    Public Dimensions As Size
    Public FrameRate As Single
    Public FieldFormat As AVFieldFormat
    Public ColorSpace As AVColorSpace
    Public Stride As Integer
End Structure

''' <summary>
''' BitRate is bits per sample (16 or 32).
''' </summary>
Public Structure AVAudioFormat
    Public Channels As Integer
    Public BitRate As Integer
    Public SampleRate As Integer
    Public Float As Boolean
End Structure
