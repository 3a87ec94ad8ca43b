' Example host for PTZ provider plug-ins: does the host program's part of finding, connecting and driving a provider.
Module Program
    ''' <summary>
    ''' Arguments: "friendly name" address command... Without arguments the providers found are listed.
    ''' Commands: pt:&lt;PanTiltCommand&gt;[:speed], zoom:&lt;ZoomCommand&gt;[:speed], focus:&lt;FocusCommand&gt;[:speed],
    ''' set:pan,tilt,zoom[,focus], get, save, restore, tally:off|preview|output, wait:ms.
    ''' </summary>
    Sub Main(args As String())
        ' The host looks in its plug-in folder for classes that carry PTZProviderAttribute.
        Dim providers As New Dictionary(Of String, Type)
        For Each dll In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            For Each t In Assembly.LoadFrom(dll).GetTypes()
                Dim a = CType(Attribute.GetCustomAttribute(t, GetType(PTZProviderAttribute)), PTZProviderAttribute)
                If a IsNot Nothing Then
                    providers(a.FriendlyName) = t
                    If args.Length < 2 Then Console.WriteLine("{0}: {1} ({2})", a.FriendlyName, a.ConnectionName, a.ConnectionDescription)
                End If
            Next
        Next
        If args.Length < 2 Then Return

        Dim provider = CType(Activator.CreateInstance(providers(args(0))), IPTZProvider)
        ' A provider with SetFilter gets the capture device's camera control; here the stand-in one.
        Dim setFilter = provider.GetType().GetMethod("SetFilter")
        If setFilter IsNot Nothing Then setFilter.Invoke(provider, {New PTZCameraSim.CameraControl()})
        provider.Connect(args(1))
        Console.WriteLine("Connected to {0} at {1}", args(0), args(1))

        Dim preset As String = Nothing
        For Each cmd In args.Skip(2)
            Dim p = cmd.Split(":"c)
            Dim speed As Single = If(p.Length > 2, Single.Parse(p(2), Globalization.CultureInfo.InvariantCulture), 0.5F)
            Select Case p(0)
                Case "pt" : provider.PanTilt(CType([Enum].Parse(GetType(PanTiltCommand), p(1), True), PanTiltCommand), speed, speed)
                Case "zoom" : provider.Zoom(CType([Enum].Parse(GetType(ZoomCommand), p(1), True), ZoomCommand), speed)
                Case "focus" : provider.Focus(CType([Enum].Parse(GetType(FocusCommand), p(1), True), FocusCommand), speed)
                Case "set"
                    Dim v = p(1).Split(","c).Select(Function(s) Single.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray()
                    provider.SetPosition(New PTZPosition With {.Pan = v(0), .Tilt = v(1), .Zoom = v(2), .Focus = If(v.Length > 3, v(3), 0)})
                Case "get" : Print(provider.GetPosition())
                Case "save"
                    preset = provider.GetPosition().ToXML()
                    Console.WriteLine("Preset: " & preset)
                Case "restore" : provider.SetPosition(PTZPosition.FromXML(preset))
                Case "tally" : provider.Tally(p(1) = "preview", p(1) = "output")
                Case "wait" : Threading.Thread.Sleep(Integer.Parse(p(1)))
            End Select
        Next
        provider.Disconnect()
    End Sub

    Private Sub Print(p As PTZPosition)
        If p Is Nothing Then
            Console.WriteLine("Position not available")
        Else
            Console.WriteLine("Pan {0:0.000} Tilt {1:0.000} Zoom {2:0.000} Focus {3:0.000}", p.Pan, p.Tilt, p.Zoom, p.Focus)
        End If
    End Sub
End Module
