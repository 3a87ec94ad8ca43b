' Stand-in for a UVC camera's DirectShow IAMCameraControl: absolute pan, tilt and zoom with ranges and values.
Public Class CameraControl
    Implements IAMCameraControl

    Private Const E_PROP_ID_UNSUPPORTED As Integer = &H80070490
    ''' <summary>Min, Max, Stepping, Default and current value of each supported property.</summary>
    Public ReadOnly Values As New Dictionary(Of CameraControlProperty, Integer()) From {
        {CameraControlProperty.Pan, {-100, 100, 1, 0, 0}},
        {CameraControlProperty.Tilt, {-100, 100, 1, 0, 0}},
        {CameraControlProperty.Zoom, {0, 100, 1, 0, 0}}}

    Public Function GetRange(p As CameraControlProperty, ByRef pMin As Integer, ByRef pMax As Integer, ByRef pSteppingDelta As Integer, ByRef pDefault As Integer, ByRef pCapsFlags As CameraControlFlags) As Integer Implements IAMCameraControl.GetRange
        If Not Values.ContainsKey(p) Then Return E_PROP_ID_UNSUPPORTED
        Dim v = Values(p)
        pMin = v(0) : pMax = v(1) : pSteppingDelta = v(2) : pDefault = v(3) : pCapsFlags = CameraControlFlags.Manual
        Return 0
    End Function

    ''' <summary>
    ''' Flags is ignored, so Auto is never entered and Get always reports Manual. On
    ''' IAMCameraControl that flag hands the property to automatic control.
    ''' </summary>
    Public Function [Set](p As CameraControlProperty, lValue As Integer, Flags As CameraControlFlags) As Integer Implements IAMCameraControl.Set
        If Not Values.ContainsKey(p) Then Return E_PROP_ID_UNSUPPORTED
        SyncLock Values
            Values(p)(4) = Math.Max(Values(p)(0), Math.Min(Values(p)(1), lValue))
        End SyncLock
        Return 0
    End Function

    Public Function [Get](p As CameraControlProperty, ByRef lValue As Integer, ByRef Flags As CameraControlFlags) As Integer Implements IAMCameraControl.Get
        If Not Values.ContainsKey(p) Then Return E_PROP_ID_UNSUPPORTED
        lValue = Values(p)(4) : Flags = CameraControlFlags.Manual
        Return 0
    End Function
End Class
