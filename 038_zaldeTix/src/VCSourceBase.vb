''' <summary>
''' Represents a VC source.  This class defines the common functions all sources have.
''' </summary>
Public MustInherit Class VCSourceBase
    Inherits VCBase


    ''' <summary>
    ''' Gets the next available frame
    ''' </summary>
    ''' <param name="p">Frame that was retieved, Nothing if no frame is available.</param>
    ''' <returns>The status</returns>
    Public MustOverride Function GetNextFrame(ByRef p As VCFrame) As VCSourceStatus

    ''' <summary>
    ''' Gets the duration of the source in file ticks.
    ''' </summary>
    ''' <returns>The duration in file ticks.  Live sources should return VCTimespan.MaxValue.</returns>
    Public MustOverride Function GetDuration() As Long

    ''' <summary>
    ''' Gets the current position of the current source.
    ''' </summary>
    ''' <returns>The position</returns>
    Public MustOverride Function GetPosition() As Long

    ''' <summary>
    ''' Sets the position of the current source.  For live sources, this function will be ignored.
    ''' For mediafiles, you can seek to a specific time.
    ''' </summary>
    ''' <param name="pos">The new position</param>
    Public MustOverride Sub SetPosition(ByVal pos As Long)

    ''' <summary>
    ''' Returns the streams that the sources contains.  For cameras or still images, this would be just
    ''' one stream, but mediafiles can contain multiple streams.
    ''' </summary>
    ''' <returns>The streams this source contains</returns>
    Public MustOverride Function GetStreams() As VCInfo()

    ''' <summary>
    ''' Only subclasses create sources. Durations and positions are Long values, and live sources
    ''' report VCTimespan.MaxValue as their duration.
    ''' </summary>
    Protected Sub New()

    End Sub

End Class
