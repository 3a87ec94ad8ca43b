' Example of the host's part of the plug-in API: a state model behind IvMixAPI and a loader for IvMixPlugin types.
Public Class Host
    Implements IvMixAPI

    ''' <summary>
    ''' Execute raises this and TallyChanged together, once for each command it accepts, and raises
    ''' neither for an unknown Function.
    ''' </summary>
    Public Event StateChanged(sender As Object, e As EventArgs) Implements IvMixAPI.StateChanged
    Public Event TallyChanged(sender As Object, e As EventArgs) Implements IvMixAPI.TallyChanged

    ''' <summary>
    ''' New Integer(3) {} gives four overlay slots: index 0 to 3 for OverlayInput1 to OverlayInput4,
    ''' where 0 means the slot is empty.
    ''' </summary>
    Private m_State As New vMixState With {.Inputs = 8, .Output = 1, .Preview = 2, .Overlays = New Integer(3) {}}
    Private m_Fader As Integer = 0

    ' Applies Function (Input, Value) to the state and tells the plug-ins.
    Public Sub Execute(cmd As NameValueCollection) Implements IvMixAPI.Execute
        ' Every key of the command is logged, even when the Function turns out to be unknown.
        Console.WriteLine("Execute " & String.Join(" ", cmd.AllKeys.Select(Function(k) k & "=" & cmd(k))))
        Dim n As Integer = 0
        ' A missing or non-numeric Input leaves n at 0, because TryParse writes 0 whenever it
        ' fails.
        Integer.TryParse(cmd("Input"), n)
        ' A missing Function becomes "", which falls through to Case Else.
        Dim f As String = If(cmd("Function"), "")
        SyncLock Me
            Select Case f
                Case "CutDirect"
                    m_State.Output = n
                Case "PreviewInput"
                    m_State.Preview = n
                ' All three functions swap program and preview at once: program 1 with preview 2
                ' becomes program 2 with preview 1.
                Case "Cut", "Transition1", "Transition2"
                    Dim i As Integer = m_State.Output
                    m_State.Output = m_State.Preview
                    m_State.Preview = i
                Case "FadeToBlack"
                    m_State.FTB = Not m_State.FTB
                Case "SetFader"
                    ' The field is passed ByRef, so an unparsable Value resets the fader to 0
                    ' instead of keeping the old value.
                    Integer.TryParse(cmd("Value"), m_Fader)
                Case "OverlayInput1", "OverlayInput2", "OverlayInput3", "OverlayInput4"
                    ' The same input again takes the overlay off.
                    Dim c As Integer = CInt(f.Substring(12)) - 1
                    ' "OverlayInput" is 12 characters, so "OverlayInput3" gives slot 2. If slot 2
                    ' holds 5, input 5 clears it and input 6 replaces it; input 0 always leaves
                    ' the slot empty.
                    m_State.Overlays(c) = If(m_State.Overlays(c) = n, 0, n)
                Case Else
                    ' Returning here inside the lock skips both events, so an unknown function
                    ' changes nothing and notifies no one.
                    Return
            End Select
        End SyncLock
        ' The events are raised after End SyncLock, so handlers run without the lock held.
        RaiseEvent StateChanged(Me, EventArgs.Empty)
        RaiseEvent TallyChanged(Me, EventArgs.Empty)
    End Sub

    Public Function GetState(withXML As Boolean) As vMixState Implements IvMixAPI.GetState
        SyncLock Me
            Dim s As vMixState = m_State
            s.Overlays = CType(m_State.Overlays.Clone(), Integer())
            Return s
        End SyncLock
    End Function

    ' On air: program and the overlays shown; preview: the preview input.
    Public Function GetTallys() As vMixTallys Implements IvMixAPI.GetTallys
        SyncLock Me
            Dim t As New vMixTallys
            ' The program input comes first, then the non-empty overlay slots in slot order.
            ' Program 1 with overlays {0,5,0,3} gives on-air tallies 1, 5, 3, and duplicates are
            ' kept.
            t.Output = {m_State.Output}.Concat(m_State.Overlays.Where(Function(i) i > 0)).Select(Function(i) New vMixTally With {.InputNumber = i}).ToArray()
            t.Preview = {New vMixTally With {.InputNumber = m_State.Preview}}
            Return t
        End SyncLock
    End Function
End Class

Module PluginHost

    ' Creates each plug-in named by its type from the assemblies beside this program.
    Function Load(szType As String) As IvMixPlugin
        ' The files are tried in the order GetFiles returns them. The first assembly that defines
        ' the type and implements IvMixPlugin wins.
        For Each szFile As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            Dim t As Type = Assembly.LoadFrom(szFile).GetType(szType)
            ' Activator.CreateInstance(Type) needs a public parameterless constructor on the
            ' plug-in type.
            If (t IsNot Nothing AndAlso GetType(IvMixPlugin).IsAssignableFrom(t)) Then Return CType(Activator.CreateInstance(t), IvMixPlugin)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 1 when no plug-in types are given and 0 after a normal run.
    ''' </summary>
    Function Main(args() As String) As Integer
        If (args.Length = 0) Then
            Console.WriteLine("PluginHost <plug-in type> [...], e.g. vMixTallyLightsLibrary.vMixTallyLights vMixControlSurfaceLibrary.vMixControlSurface")
            Return 1
        End If
        Dim host As New Host
        Dim plugins As New List(Of IvMixPlugin)
        For Each szType As String In args
            Dim p As IvMixPlugin = Load(szType)
            If (p Is Nothing) Then
                Console.WriteLine(szType & ": not found")
                Continue For
            End If
            Try
                p.Open(host)
                Console.WriteLine(szType & ": open")
            Catch ex As Exception
                Console.WriteLine(szType & ": Open failed: " & ex.GetType().Name & ": " & ex.Message)
            End Try
            ' A plug-in whose Open threw is still added to the list, so it is also closed at the
            ' end.
            plugins.Add(p)
        Next

        Console.WriteLine("Commands: <Function> [Input], e.g. CutDirect 3, PreviewInput 4, OverlayInput1 5, Cut, FadeToBlack; empty line ends.")
        Dim szLine As String = Console.ReadLine()
        ' A blank or whitespace line ends the loop, and so does the end of input, where ReadLine
        ' returns Nothing.
        While (Not String.IsNullOrWhiteSpace(szLine))
            ' The line is split on single spaces. "CutDirect 3" gives Function=CutDirect and
            ' Input=3, and any words after the second are ignored. Two spaces give an empty Input,
            ' which Execute reads as 0.
            Dim a() As String = szLine.Split(" "c)
            Dim cmd As New NameValueCollection From {{"Function", a(0)}}
            If (a.Length > 1) Then cmd.Add("Input", a(1))
            host.Execute(cmd)
            szLine = Console.ReadLine()
        End While

        ' Plug-ins are closed in the order they were loaded.
        For Each p As IvMixPlugin In plugins
            p.Close()
        Next
        Return 0
    End Function
End Module
