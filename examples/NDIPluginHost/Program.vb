''' <summary>
''' Does the host's part for the NDI plug-in API: finds the plug-ins beside this program, opens
''' "Titler Live" and carries metadata between it and a titler stand-in.
''' </summary>
Module Program
    Sub Main()
        Dim titler As New TitlerStandIn()
        Dim host As New Host(titler)
        Dim dir As String = IO.Path.GetDirectoryName(GetType(Program).Assembly.Location)
        For Each a As NDIPluginAttribute In NDIPlugins.GetPlugins(dir)
            Console.WriteLine("Plug-in: " & a.ShortName & " (" & a.MinVersionMajor & "." & a.MinVersionMinor & ")")
        Next
        ' First throws if no plug-in has the ShortName "Titler Live".
        Dim plugin As INDIPlugin = NDIPlugins.Create(NDIPlugins.GetPlugins(dir).First(Function(a) a.ShortName = "Titler Live"))
        titler.Plugin = plugin
        plugin.Open(host)

        ' The plug-in asks for the playlist one second after Open.
        Threading.Thread.Sleep(1500)
        For Each v As INDIPluginVariable In plugin.GetVariables()
            Console.WriteLine("Variable: " & v.Name & " = " & v.Value)
        Next
        plugin.GetVariables().First().Value = "Jane Doe"
        Dim cmd As INDIPluginCommand = plugin.GetCommands().First(Function(c) c.DisplayName = "AnimateIn1")
        Console.WriteLine("Command: " & cmd.DisplayName & " (" & cmd.Description & ")")
        plugin.ExecuteCommand(cmd)
        plugin.Close()

        ' Commands holds every message that was not a playlist request, in the order it arrived.
        For Each xml As String In titler.Commands
            ' Line breaks are removed so each XML message prints on one line.
            Console.WriteLine("Titler got: " & xml.Replace(vbCrLf, "").Replace(vbLf, ""))
        Next
    End Sub

    Private Class Host
        Implements INDIPluginHost

        Private m_Titler As TitlerStandIn
        ''' <summary>
        ''' Kept only in memory, so settings do not survive the process.
        ''' </summary>
        Private m_Settings As New Dictionary(Of String, String)

        Public Sub New(titler As TitlerStandIn)
            m_Titler = titler
        End Sub

        Public Function GetSetting(name As String) As String Implements INDIPluginHost.GetSetting
            Dim value As String = Nothing
            ' TryGetValue leaves value as Nothing when the name was never set, and that is what
            ' GetSetting returns.
            m_Settings.TryGetValue(name, value)
            Return value
        End Function

        Public Sub SetSetting(name As String, value As String) Implements INDIPluginHost.SetSetting
            m_Settings(name) = value
        End Sub

        Public Sub SendMetaData(xml As String) Implements INDIPluginHost.SendMetaData
            m_Titler.Receive(xml)
        End Sub

        Public Sub VariablesChanged() Implements INDIPluginHost.VariablesChanged
            Console.WriteLine("Host: variables changed")
        End Sub
    End Class
End Module

' Stand-in for the titler program at the other end of the NDI metadata: answers readPlaylist, records schedule commands.
Class TitlerStandIn
    Public Plugin As INDIPlugin
    Public ReadOnly Commands As New List(Of String)

    Public Sub Receive(xml As String)
        ' Matches a substring of the raw XML rather than parsing it, so any message containing
        ' that attribute text gets the canned playlist.
        If xml.Contains("command=""readPlaylist""") Then
            Plugin.ReceiveMetaData("<newblue_ext command=""readPlaylist""><title name=""Lower Third"" id=""1"">" &
                "<variables><variable name=""Name"" value=""John Smith""/><variable name=""Role"" value=""Presenter""/></variables></title></newblue_ext>")
        Else
            ' SyncLock serializes additions if the plug-in sends from more than one thread.
            SyncLock Commands
                Commands.Add(xml)
            End SyncLock
        End If
    End Sub
End Class
