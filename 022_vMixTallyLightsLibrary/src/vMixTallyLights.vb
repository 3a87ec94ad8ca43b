' Connects vMix tally changes to one hardware driver. Open stores the API and keeps the first
' driver whose Create succeeds, in the order RadioFarTally, Metasetz, TallyLightsLLC. Each
' TallyChanged event then rebuilds an eight-slot state array and passes it to that driver.
Imports vMixAPI
Imports System.Threading.Thread

Public Class vMixTallyLights
    Implements IvMixPlugin

    Private WithEvents m_API As IvMixAPI
    ''' <summary>
    ''' One slot per input 1 to 8: 0 idle, 2 preview, 1 output.
    ''' </summary>
    Private m_TallyState(7) As Integer
    Private m_Driver As TallyLightsBase

    Sub Close() Implements IvMixPlugin.Close
        Me.m_API = Nothing
        ' The driver's socket is released here; Open picks a driver again.
        If (TypeOf Me.m_Driver Is RadioFarTally) Then
            CType(Me.m_Driver, RadioFarTally).Close()
        End If
        Me.m_Driver = Nothing
    End Sub

    Sub Open(api As IvMixAPI) Implements IvMixPlugin.Open
        Me.m_API = api
        If (RadioFarTally.Create(Me.m_Driver)) Then
        ElseIf (Metasetz.Create(Me.m_Driver)) Then
        ElseIf (TallyLightsLLC.Create(Me.m_Driver)) Then
        End If
        UpdateTallys()
    End Sub

    Private Sub UpdateTallys()
        Dim t As vMixTallys
        Dim i As Integer
        Dim j As vMixTally
        Dim k As vMixTally
        If (Me.m_API Is Nothing) Or (Me.m_Driver Is Nothing) Then Return
        t = m_API.GetTallys
        If (t.Output Is Nothing) Or (t.Preview Is Nothing) Then Return
        For i = 0 To Me.m_TallyState.Length - 1
            Me.m_TallyState(i) = 0
        Next
        For Each j In t.Preview
            ' Input numbers outside 1 to 8 are ignored.
            If (j.InputNumber > 0 And j.InputNumber <= Me.m_TallyState.Length) Then
                Me.m_TallyState(j.InputNumber - 1) = 2
            End If
        Next
        ' Output is applied after preview, so an input on both reads 1; preview input 3 with
        ' output input 1 gives {1, 0, 2, 0, 0, 0, 0, 0}.
        For Each k In t.Output
            If (k.InputNumber > 0 And k.InputNumber <= Me.m_TallyState.Length) Then
                Me.m_TallyState(k.InputNumber - 1) = 1
            End If
        Next
        Me.m_Driver.Send(Me.m_TallyState)
    End Sub

    Private Sub m_API_TallyChanged(sender As Object, e As EventArgs) Handles m_API.TallyChanged
        ' Exceptions are swallowed so a failing driver never propagates out of the event handler.
        Try
            Me.UpdateTallys()
        Catch ex As Exception
        End Try
    End Sub


End Class
