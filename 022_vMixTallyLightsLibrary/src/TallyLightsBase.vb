''' <summary>
''' Drivers receive one integer per input, filled by vMixTallyLights.UpdateTallys.
''' </summary>
Friend MustInherit Class TallyLightsBase
    Public MustOverride Sub Send(ByVal state() As Integer)
End Class
