' Collects the fragments of one frame, kept sorted by sequence number, and decides when they can
' be joined. IsComplete requires the lowest fragment to start a partition, the highest to carry
' the marker, and no gaps between them. Assemble then concatenates the payloads in that order.
' IncreaseAge and IsAged let the owner discard groups that stay incomplete.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Linq
Imports VALMEBEX.IceLink

Namespace VP8Custom
    Friend Class Assembler
        Private Fragments As List(Of Fragment)

        Private Age As Integer

        ''' <summary>
        ''' Shared by every Assembler, so changing it affects all pending groups at once.
        ''' </summary>
        Private Shared _MaxAge As Integer = 2
        Public Shared Property MaxAge() As Integer
            Get
                Return _MaxAge
            End Get
            Set(value As Integer)
                _MaxAge = value
            End Set
        End Property

        Public ReadOnly Property IsAged() As Boolean
            Get
                Return Age >= MaxAge
            End Get
        End Property

        Public ReadOnly Property IsComplete() As Boolean
            Get
                ' Fragments is never empty here because the constructor always adds the first
                ' fragment.
                If Not Fragments(0).First Then
                    Return False
                End If
                If Not Fragments(Fragments.Count - 1).Last Then
                    Return False
                End If
                ' Walks the sorted list expecting each number to be one more than the previous;
                ' for example, 10, 11, 13 fails at 13 because 12 was expected.
                Dim lastSequenceNumber As Long = -1
                For Each currentFragment In Fragments
                    If lastSequenceNumber = -1 Then
                        lastSequenceNumber = currentFragment.SequenceNumber
                    Else
                        lastSequenceNumber += 1
                        If lastSequenceNumber <> currentFragment.SequenceNumber Then
                            Return False
                        End If
                    End If
                Next
                Return True
            End Get
        End Property

#Region "Constructors"

        Public Sub New(fragment As Fragment)
            Fragments = New List(Of Fragment)()
            Add(fragment)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Insertion keeps the list in ascending order. A fragment whose number equals an existing
        ''' one is ignored.
        ''' </summary>
        Public Sub Add(fragment As Fragment)
            ' Linear scan: with [5, 7], adding 6 inserts at index 1, adding 9 falls through and is
            ' appended, and adding 7 returns with the list unchanged.
            For i As Integer = 0 To Fragments.Count - 1
                Dim existingFragment = Fragments(i)
                If fragment.SequenceNumber = existingFragment.SequenceNumber Then
                    Return
                End If
                If fragment.SequenceNumber < existingFragment.SequenceNumber Then
                    Fragments.Insert(i, fragment)
                    Return
                End If
            Next
            Fragments.Add(fragment)
        End Sub

        Public Sub IncreaseAge()
            Age += 1
        End Sub

        Public Function Assemble() As DataBuffer
            ' Two passes: total the lengths so the output is allocated once, then copy each
            ' payload at a running offset; fragments of 1200, 1200 and 300 bytes land at 0, 1200
            ' and 2400 in a 2700-byte buffer.
            Dim totalLength As Integer = 0
            For Each currentFragment In Fragments
                totalLength += currentFragment.Buffer.Length
            Next
            Dim currentOffset As Integer = 0
            Dim result = DataBuffer.Allocate(totalLength)
            For Each currentFragment In Fragments
                Dim fragmentBuffer = currentFragment.Buffer
                Dim fragmentBufferLength = fragmentBuffer.Length

                result.Write(fragmentBuffer, currentOffset)
                currentOffset += fragmentBufferLength
            Next
            Return result
        End Function

#End Region
    End Class
End Namespace
