''' <summary>
''' Tracks a pointer drag and turns positions into whole-unit movement steps. Begin starts timing
''' and records the start point, Move reports rounded deltas from the last accepted position, and
''' End reports whether any step was nonzero.
''' </summary>
Public Class GraphicsDrag
    Private m_Drag As Boolean = False
    Private m_DragLast As GraphicsVector2
    Private m_Moved As Boolean = False
    Private m_SW As Stopwatch
    Private m_Wait As Integer = 0
    Private Const THRESHOLD_MS As Integer = 100
    Public Sub Begin(v As GraphicsVector2, wait As Boolean)
        ' Calls while a drag is active are ignored, so the original start point and delay are
        ' kept.
        If Not m_Drag Then
            If wait Then
                m_Wait = THRESHOLD_MS
            Else
                m_Wait = 0
            End If
            m_SW = Stopwatch.StartNew
            m_Drag = True
            m_DragLast = v
            m_Moved = False
        End If
    End Sub
    Public Function Move(v As GraphicsVector2) As GraphicsVector2
        If m_Drag Then
            ' With wait set, moves in the first 100 ms report zero and leave the last position
            ' unchanged.
            If m_SW.ElapsedMilliseconds < m_Wait Then
                Return GraphicsVector2.Zero
            End If

            ' Deltas are rounded with Math.Round, which rounds halves to even. With the last
            ' position at 10, a move to 10.4 reports 0 and keeps 10, and a move to 10.6 reports 1
            ' and stores 11.
            Dim dx As Single = CSng(Math.Round(v.X - m_DragLast.X))
            Dim dy As Single = CSng(Math.Round(v.Y - m_DragLast.Y))
            If dx <> 0 Or dy <> 0 Then
                m_Moved = True
                ' Only the rounded step is added, so remainders carry over: from 10, moves to 10.4
                ' and then 10.8 report 0 and then 1.
                m_DragLast = New GraphicsVector2(m_DragLast.X + dx, m_DragLast.Y + dy)
            End If
            Return New GraphicsVector2(dx, dy)
        End If
        Return Nothing
    End Function
    Public Function [End]() As Boolean
        If m_Drag Then
            m_Drag = False
            Return m_Moved
        End If
        Return False
    End Function
    Public ReadOnly Property Dragging() As Boolean
        Get
            Return m_Drag
        End Get
    End Property
End Class
