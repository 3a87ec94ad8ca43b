Imports System.IO
Imports System.Threading
Imports NDIPluginAPI
Imports Xunit

Public Class NewBluePluginTests
    Implements INDIPluginHost

    Private ReadOnly m_Sent As New List(Of String)
    Private m_VariablesChanged As Integer

    ''' <summary>
    ''' Lower Third carries three variables, but the tests expect only Name and Role from it, so
    ''' Position is not exposed as a variable. Variables are named "Title.Variable", while sent
    ''' commands refer to titles by their id (T1, T2).
    ''' </summary>
    Private Const PLAYLIST As String = "<newblue_ext command=""readPlaylist"">" &
        "<title name=""Lower Third"" id=""T1""><variables><variable name=""Name"" value=""Ann""/>" &
        "<variable name=""Position"" value=""0,0""/><variable name=""Role"" value=""CEO""/></variables></title>" &
        "<title name=""Score"" id=""T2""><variables><variable name=""Home"" value=""1""/></variables></title></newblue_ext>"

    Public Function GetSetting(name As String) As String Implements INDIPluginHost.GetSetting
        Return Nothing
    End Function
    Public Sub SetSetting(name As String, value As String) Implements INDIPluginHost.SetSetting
    End Sub
    Public Sub SendMetaData(xml As String) Implements INDIPluginHost.SendMetaData
        ' Locked because a test can read the list while the plugin is still sending, such as the
        ' readPlaylist request the first test waits for.
        SyncLock m_Sent
            m_Sent.Add(xml)
        End SyncLock
    End Sub
    Public Sub VariablesChanged() Implements INDIPluginHost.VariablesChanged
        ' Tests compare exact totals, so each notification the plugin raises must count once.
        m_VariablesChanged += 1
    End Sub

    Private Function Schedules() As String()
        SyncLock m_Sent
            ' Keeps only schedule commands, which carry both variable updates and animations, and
            ' returns an array so later sends don't change what a test holds.
            Return m_Sent.Where(Function(x) x.Contains("command=""schedule""")).ToArray()
        End SyncLock
    End Function

    Private Function OpenTitler() As INDIPlugin
        Dim dir As String = Path.GetDirectoryName(GetType(NewBluePluginTests).Assembly.Location)
        ' Single fails unless exactly one plugin in the test output directory has this ShortName.
        ' The plugin is opened with this host before it is fed the playlist, so the host already
        ' receives its callbacks during the load.
        Dim plugin As INDIPlugin = NDIPlugins.Create(NDIPlugins.GetPlugins(dir).Single(Function(a) a.ShortName = "Titler Live"))
        plugin.Open(Me)
        plugin.ReceiveMetaData(PLAYLIST)
        Return plugin
    End Function

    Private Shared Function Variable(p As INDIPlugin, name As String) As INDIPluginVariable
        ' Single fails the test if the flattened name is missing or appears twice.
        Return p.GetVariables().Single(Function(v) v.Name = name)
    End Function

    <Fact>
    Public Sub PollsThePlaylistAndKeepsItsVariables()
        Dim p As INDIPlugin = OpenTitler()
        Try
            Assert.Equal({"Lower Third.Name", "Lower Third.Role", "Score.Home"}, p.GetVariables().Select(Function(v) v.Name).OrderBy(Function(n) n).ToArray())
            Assert.Equal("CEO", Variable(p, "Lower Third.Role").Value)
            ' Loading one playlist raises exactly one change notification.
            Assert.Equal(1, m_VariablesChanged)

            ' The second playlist changes Role and removes Score's only variable, so Score.Home
            ' must disappear rather than keep its old value.
            p.ReceiveMetaData(PLAYLIST.Replace("value=""CEO""", "value=""CFO""").Replace("<variable name=""Home"" value=""1""/>", ""))
            Assert.Equal({"Lower Third.Name", "Lower Third.Role"}, p.GetVariables().Select(Function(v) v.Name).OrderBy(Function(n) n).ToArray())
            Assert.Equal("CFO", Variable(p, "Lower Third.Role").Value)
            ' The host is told when a variable goes away.
            Assert.Equal(2, m_VariablesChanged)

            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' Waits up to 5 s for the plugin's own poll request and leaves as soon as one appears;
            ' on timeout the assert below fails.
            While Not m_Sent.Any(Function(x) x.Contains("command=""readPlaylist""")) AndAlso sw.ElapsedMilliseconds < 5000
                Thread.Sleep(50)
            End While
            Assert.Contains(m_Sent.ToArray(), Function(x) x.Contains("<newblue_ext command=""readPlaylist"""))
        Finally
            p.Close()
        End Try
    End Sub

    <Fact>
    Public Sub VariableChangesAreSentAsUpdatesPerTitle()
        Dim p As INDIPlugin = OpenTitler()
        Try
            Variable(p, "Score.Home").Value = "2"
            ' A set outside a batch is sent at once as one schedule for that title.
            Assert.Single(Schedules())
            Assert.Contains("action=""Update"" title=""T2""", Schedules()(0))
            Assert.Contains("<variable name=""Home"" value=""2"" />", Schedules()(0))

            ' Sets between Begin and EndUpdateVariables are held back; End sends one schedule per
            ' changed title, here both T1 variables together.
            p.BeginUpdateVariables()
            Variable(p, "Lower Third.Name").Value = "Bob & Co"
            Variable(p, "Lower Third.Role").Value = "CTO"
            Assert.Single(Schedules())
            p.EndUpdateVariables()
            Assert.Equal(2, Schedules().Length)
            Assert.Contains("title=""T1""", Schedules()(1))
            ' The ampersand is XML-escaped in the sent value.
            Assert.Contains("<variable name=""Name"" value=""Bob &amp; Co"" />", Schedules()(1))
            Assert.Contains("<variable name=""Role"" value=""CTO"" />", Schedules()(1))
        Finally
            p.Close()
        End Try
    End Sub

    <Fact>
    Public Sub CommandsAnimateOneTitleOrAll()
        Dim p As INDIPlugin = OpenTitler()
        Try
            Dim commands As INDIPluginCommand() = p.GetCommands()
            p.ExecuteCommand(commands.Single(Function(c) c.DisplayName = "AnimateIn2"))
            p.ExecuteCommand(commands.Single(Function(c) c.DisplayName = "AnimateOutAll"))
            ' The trailing number picks a title by position: 2 is Score (T2), and 3 matches no
            ' title, so only two schedules are sent. AnimateOutAll's schedule has no title
            ' attribute.
            p.ExecuteCommand(commands.Single(Function(c) c.DisplayName = "AnimateInOut3"))
            Assert.Equal(2, Schedules().Length)
            Assert.StartsWith("<newblue_ext command=""schedule"" time=""0"" action=""AnimateIn"" title=""T2"">", Schedules()(0))
            Assert.StartsWith("<newblue_ext command=""schedule"" time=""0"" action=""AnimateOut"">", Schedules()(1))
        Finally
            p.Close()
        End Try
    End Sub
End Class
