' Polls a title-graphics host for its playlist every two seconds, mirrors each title's variables
' as host text variables, and sends variable edits and playback commands back as schedule
' messages. Open starts the poller and registers the commands. ReceiveMetaData rebuilds
' m_Variables and m_Titles from a readPlaylist reply. OnValueChanged queues edited variables, and
' SendUpdates sends them out grouped by title unless a BeginUpdateVariables/EndUpdateVariables
' batch is open. ExecuteCommand turns a command string into an action for every title or for one
' title chosen by its playlist index.
Imports System.Xml
Imports System.Threading
Imports NDIPluginAPI

<NDIPluginAttribute("Titler Live", 2, 0)> _
Public Class NewBluePlugin3
    Inherits NDIPluginBase

    ''' <summary>
    ''' Timer callbacks run on thread-pool threads, which is why m_Variables and m_QueuedUpdates are
    ''' only touched under SyncLock.
    ''' </summary>
    Private m_Poller As Timer
    ''' <summary>
    ''' Holds title ids in the order of the last playlist reply. It stays Nothing until the first
    ''' reply, and until then SendUpdates and indexed commands do nothing.
    ''' </summary>
    Private m_Titles() As String
    ''' <summary>
    ''' Holds distinct variables edited since the last send. OnValueChanged checks Contains, so a
    ''' variable edited twice is queued once.
    ''' </summary>
    Private m_QueuedUpdates As New List(Of INDIPluginVariable)
    Private m_Paused As Boolean = False

    Public Overrides Sub Open(ByVal h As NDIPluginAPI.INDIPluginHost)
        MyBase.Open(h)
        ' The first poll fires after 1000 ms, and later polls every 2000 ms after that.
        m_Poller = New Timer(AddressOf TimerCallback, Nothing, 1000, 2000)
        ' These command strings have no comma, so ExecuteCommand sends them with no title
        ' attribute.
        m_Commands.Add(New NDIPluginCommand("AnimateInAll", "Play In", "AnimateIn"))
        m_Commands.Add(New NDIPluginCommand("AnimateOutAll", "Play Out", "AnimateOut"))
        m_Commands.Add(New NDIPluginCommand("AnimateInOutAll", "Play In and Out", "Alert"))

        ' Names count from 1 but the index in the command string counts from 0. For example,
        ' "AnimateIn3" carries "AnimateIn,2", which targets m_Titles(2), the third title. Indexes
        ' past the current playlist length are ignored.
        For i As Integer = 0 To 9
            m_Commands.Add(New NDIPluginCommand("AnimateIn" & (i + 1), "Play In", "AnimateIn," & i))
            m_Commands.Add(New NDIPluginCommand("AnimateOut" & (i + 1), "Play Out", "AnimateOut," & i))
            m_Commands.Add(New NDIPluginCommand("AnimateInOut" & (i + 1), "Play In And Out", "Alert," & i))
        Next
    End Sub

    Private Sub TimerCallback(ByVal state As Object)
        Try
            ' Any exception from the send is swallowed so that it cannot escape on the timer
            ' thread. The reply is handled by the readPlaylist case in ReceiveMetaData.
            m_Host.SendMetaData("<newblue_ext command=""readPlaylist"" sender=""vMix"" />")
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub ReceiveMetaData(ByVal xml As String)
        MyBase.ReceiveMetaData(xml)

        Dim doc As XmlDocument = New XmlDocument
        doc.XmlResolver = Nothing
        ' Wrapping the input in a root element lets a fragment with several top-level elements
        ' parse. Malformed XML still throws from LoadXml.
        doc.LoadXml("<root>" & xml & "</root>")
        ' Only the first newblue_ext element anywhere in the message is processed.
        Dim node As XmlNode = doc.SelectSingleNode("//newblue_ext")

        If Not (node Is Nothing) Then
            Dim attr As XmlNode = node.Attributes.GetNamedItem("command")
            If Not (attr Is Nothing) Then
                Select Case attr.InnerText
                    Case "readPlaylist"
                        Dim VariablesChanged As Boolean = False

                        ' Get current variables
                        Dim vars As New List(Of String)
                        ' Snapshots the existing keys before the update so that variables missing
                        ' from this reply can be found and removed afterwards.
                        SyncLock m_Variables
                            For Each v As String In m_Variables.Keys
                                vars.Add(v)
                            Next
                        End SyncLock

                        Dim changedvars As New List(Of String)
                        Dim ids As New List(Of String)

                        ' Update all the variables for each title
                        For Each tnode As XmlNode In node.SelectNodes("title")
                            Dim tattr As XmlNode = tnode.Attributes.GetNamedItem("name")
                            Dim tidattr As XmlNode = tnode.Attributes.GetNamedItem("id")

                            ' Check for a valid title name attribute
                            If Not (tattr Is Nothing) Then
                                ' Check for a valid title ID attribute
                                If Not (tidattr Is Nothing) Then
                                    Dim id As String = tidattr.InnerText
                                    ids.Add(id)
                                    For Each varnode As XmlNode In tnode.SelectNodes("variables/variable")
                                        Dim varattr As XmlNode = varnode.Attributes.GetNamedItem("name")
                                        ' Check for a valid variable name attribute
                                        If Not (varattr Is Nothing) Then
                                            Dim valattr As XmlNode = varnode.Attributes.GetNamedItem("value")
                                            ' Check for a valid variable value attribute
                                            If Not (valattr Is Nothing) Then
                                                Dim title As String = tattr.InnerText
                                                Dim name As String = varattr.InnerText
                                                Dim value As String = valattr.InnerText
                                                Dim vname As String

                                                ' Position, Scale and Duration are never exposed as
                                                ' variables. Skipping them also leaves them out of
                                                ' changedvars, so any such key already present would
                                                ' be removed.
                                                Select Case name
                                                    Case "Position"
                                                        Continue For
                                                    Case "Scale"
                                                        Continue For
                                                    Case "Duration"
                                                        Continue For
                                                    Case Else
                                                        ' The dictionary key uses the title id, while the
                                                        ' variable's display name uses the title name. For
                                                        ' example, id "7", title "Lower", variable "Text1"
                                                        ' gives the key "7.Text1" and the name
                                                        ' "Lower.Text1".
                                                        vname = id & "." & name
                                                        changedvars.Add(vname)

                                                        SyncLock m_Variables
                                                            ' Check if variable already exists
                                                            If Not (m_Variables.ContainsKey(vname)) Then
                                                                ' Create a new variable
                                                                Dim v As New NewBlueVariable(Me, id, title, name, value)
                                                                m_Variables.Add(vname, v)
                                                                ' Only additions and removals set the flag. Value
                                                                ' updates to existing variables do not call
                                                                ' VariablesChanged.
                                                                VariablesChanged = True
                                                            Else
                                                                ' Update the existing variable
                                                                m_Variables(vname).Value = value
                                                            End If
                                                        End SyncLock
                                                End Select
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next

                        ' Ids are recorded in reply order, including titles whose variables were
                        ' all skipped. This keeps command indexes aligned with the playlist.
                        m_Titles = ids.ToArray

                        ' Remove any missing variables
                        For Each v As String In vars
                            If Not (changedvars.Contains(v)) Then
                                SyncLock m_Variables
                                    m_Variables.Remove(v)
                                End SyncLock
                                VariablesChanged = True
                            End If
                        Next

                        ' The flag is set when a variable is added or removed.
                        If VariablesChanged = True Then
                            m_Host.VariablesChanged()
                        End If
                End Select
            End If
        End If
    End Sub

    Public Overrides Sub Close()
        ' Stops polling before the base class closes, so no timer callback sends through a closed
        ' host.
        If Not (m_Poller Is Nothing) Then
            m_Poller.Dispose()
            m_Poller = Nothing
        End If
        MyBase.Close()
    End Sub

    Public Overrides Sub OnValueChanged(ByVal v As INDIPluginVariable)
        MyBase.OnValueChanged(v)
        SyncLock m_QueuedUpdates
            If Not (m_QueuedUpdates.Contains(v)) Then
                m_QueuedUpdates.Add(v)
            End If
        End SyncLock

        SendUpdates()
    End Sub

    Public Overrides Sub BeginUpdateVariables()
        m_Paused = True
    End Sub

    Public Overrides Sub EndUpdateVariables()
        m_Paused = False
        SendUpdates()
    End Sub

    Private Sub SendUpdates()
        ' While paused, or before any playlist is known, edits stay in the queue and are sent by a
        ' later call.
        If m_Paused = True Then Return
        If m_Titles Is Nothing Then Return

        Dim vars() As INDIPluginVariable = Nothing
        SyncLock m_QueuedUpdates
            ' The queue is copied and cleared under the lock, so the sends below run without
            ' holding it. Edits arriving meanwhile go to the next batch.
            vars = m_QueuedUpdates.ToArray
            m_QueuedUpdates.Clear()
        End SyncLock

        If Not (vars Is Nothing) Then
            ' Builds one message per title, holding only that title's queued variables, which are
            ' matched by ID.
            For Each title As String In m_Titles
                Dim count As Integer = 0
                Dim xml As New Text.StringBuilder()
                ' Escape makes the title id and values safe to use inside double-quoted XML
                ' attributes.
                xml.AppendLine("<newblue_ext command=""schedule"" time=""0"" action=""Update"" title=""" & System.Security.SecurityElement.Escape(title) & """>")
                xml.AppendLine("<data>")

                For Each v As INDIPluginVariable In vars
                    Dim nbv As NewBlueVariable = CType(v, NewBlueVariable)
                    If (nbv.ID = title) Then
                        xml.AppendLine("<variable name=""" & System.Security.SecurityElement.Escape(nbv.OriginalName) & """ value=""" & System.Security.SecurityElement.Escape(nbv.Value) & """ />")
                        count += 1
                    End If
                Next
                xml.AppendLine("</data>")
                xml.AppendLine("</newblue_ext>")

                ' Titles with no queued variables produce no message.
                If (count > 0) Then
                    m_Host.SendMetaData(xml.ToString)
                End If
            Next
        End If
    End Sub

    Public Overrides Sub ExecuteCommand(ByVal c As INDIPluginCommand)
        MyBase.ExecuteCommand(c)
        If Not (c Is Nothing) AndAlso TypeOf c Is NDIPluginCommand Then
            Dim ndic As NDIPluginCommand = CType(c, NDIPluginCommand)
            Dim xml As New Text.StringBuilder()
            ' For example, "AnimateIn,2" splits into two parts and targets one title, while
            ' "AnimateIn" has one part and takes the else branch.
            Dim elements() As String = ndic.Command.Split(New Char() {","c})
            If elements.Length = 2 Then
                ' Copies the array reference, so a playlist reply that swaps m_Titles cannot
                ' change the array between the bounds check and the lookup.
                Dim titles() As String = m_Titles
                Dim index As Integer = 0
                If Integer.TryParse(elements(1), index) Then
                    ' If the index is beyond the current playlist, nothing is sent.
                    If titles IsNot Nothing AndAlso (titles.Length > index) Then
                        xml.AppendLine("<newblue_ext command=""schedule"" time=""0"" action=""" & elements(0) & """ title=""" & System.Security.SecurityElement.Escape(titles(index)) & """>")
                        xml.AppendLine("</newblue_ext>")
                        m_Host.SendMetaData(xml.ToString)
                    End If
                End If
            Else
                ' Without a title attribute, the whole command string is used as the action.
                xml.AppendLine("<newblue_ext command=""schedule"" time=""0"" action=""" & ndic.Command & """>")
                xml.AppendLine("</newblue_ext>")
                m_Host.SendMetaData(xml.ToString)
            End If
        End If
    End Sub
End Class

''' <summary>
''' A text variable that remembers its title id, which SendUpdates uses to group edits by title, and
''' its unprefixed name, which is used in outgoing messages.
''' </summary>
Public Class NewBlueVariable
    Inherits NDIPluginVariable

    Private m_Title As String
    Private m_ID As String
    Private m_OriginalName As String

    Public Sub New(ByVal p As NewBluePlugin3, ByVal szID As String, ByVal szTitle As String, ByVal szName As String, ByVal szValue As String)
        ' The visible name is "title.name". The constructor's szName is stored separately because
        ' the title prefix must not be sent back.
        MyBase.New(p, VariableType.Text, szTitle & "." & szName, szValue)
        m_ID = szID
        m_Title = szTitle
        m_OriginalName = szName
    End Sub

    Public ReadOnly Property ID As String
        Get
            Return m_ID
        End Get
    End Property

    Public ReadOnly Property Title As String
        Get
            Return m_Title
        End Get
    End Property

    Public ReadOnly Property OriginalName As String
        Get
            Return m_OriginalName
        End Get
    End Property
End Class
