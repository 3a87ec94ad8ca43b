''' <summary>
''' Defines the contract between a host and plugins loaded from DLLs. NDIPlugins scans a folder for
''' classes that implement INDIPlugin and carry NDIPluginAttribute, then builds instances on demand.
''' The host passes itself to Open, reads variables and commands, and runs commands. NDIPluginBase
''' holds the host reference, a name-keyed variable dictionary and a command list, and gives empty
''' defaults for the rest. NDIPluginVariable reports value changes back to its owning plugin through
''' OnValueChanged.
''' </summary>
Public Enum VariableType
   [Text]
   Image
End Enum

Public Interface INDIPluginVariable
   ReadOnly Property Type As VariableType
   ReadOnly Property Name() As String
   Property Value() As String
End Interface

Public Interface INDIPluginCommand
   ReadOnly Property DisplayName() As String
   ReadOnly Property Description() As String
End Interface

Public Interface INDIPlugin
   Sub Open(h As INDIPluginHost)
   Sub Close()
   Sub Save()
   Sub ReceiveMetaData(xml As String)
   Function GetVariables() As INDIPluginVariable()
   Function GetCommands() As INDIPluginCommand()
   Sub ExecuteCommand(c As INDIPluginCommand)
   Sub BeginUpdateVariables()
   Sub EndUpdateVariables()
End Interface

Public Interface INDIPluginHost
   Function GetSetting(name As String) As String
   Sub SetSetting(name As String, value As String)
   Sub SendMetaData(xml As String)
   Sub VariablesChanged()
End Interface

''' <summary>
''' Marks a plugin class with a short name and a minimum major/minor version. GetPlugins fills Type
''' with the class the attribute was found on, and Create relies on it.
''' </summary>
Public Class NDIPluginAttribute
   Inherits Attribute

  Public Property Type As Type

   Public Sub New(shortName As String, minVersionMajor As Integer, minVersionMinor As Integer)
      m_ShortName = shortName
      m_MinVersionMajor = minVersionMajor
      m_MinVersionMinor = minVersionMinor
   End Sub

   Public ReadOnly Property ShortName As String
      Get
         Return m_ShortName
      End Get
   End Property

   Public ReadOnly Property MinVersionMajor As Integer
      Get
         Return m_MinVersionMajor
      End Get
   End Property

   Public ReadOnly Property MinVersionMinor As Integer
      Get
         Return m_MinVersionMinor
      End Get
   End Property

   Private m_ShortName As String
   Private m_MinVersionMajor As Integer
   Private m_MinVersionMinor As Integer

End Class

Public Class NDIPlugins
   Public Shared Function GetPlugins(szPath As String) As NDIPluginAttribute()
      ' The result is cached after the first call. Later calls return the same array whatever
      ' szPath they pass, including an empty array if the folder did not exist.
      If m_Plugins Is Nothing Then
         Dim results = New List(Of NDIPluginAttribute)()
         If IO.Directory.Exists(szPath) Then
            For Each plugin In IO.Directory.GetFiles(szPath)
               ' The extension comparison is case-sensitive, so only names ending exactly in
               ' ".dll" are loaded.
               If IO.Path.GetExtension(plugin) = ".dll" Then
                  ' Any exception while loading a file or enumerating its types is swallowed. That
                  ' file contributes no plugins, and the scan moves on to the next file.
                  Try
                     Dim assembly = System.Reflection.Assembly.LoadFile(plugin)
                     For Each t In assembly.GetTypes()
                        ' Only types that implement INDIPlugin and declare the attribute
                        ' themselves (inherit is False) are kept. If several attributes are
                        ' present, the first is used.
                        If GetType(INDIPlugin).IsAssignableFrom(t) Then
                           Dim o = t.GetCustomAttributes(GetType(NDIPluginAttribute), False)
                           If o IsNot Nothing AndAlso o.Length > 0 Then
                              Dim a = CType(o(0), NDIPluginAttribute)
                              a.Type = t
                              results.Add(a)
                           End If
                        End If
                     Next
                  Catch ex As Exception

                  End Try
               End If
            Next
         End If
         m_Plugins = results.ToArray()
      End If
      Return m_Plugins
   End Function

   Public Shared Function Create(a As NDIPluginAttribute) As INDIPlugin
      ' The class needs a public parameterless constructor, or Activator throws. Each call returns
      ' a new instance.
      Return CType(Activator.CreateInstance(a.Type), INDIPlugin)
   End Function

   Private Shared m_Plugins As NDIPluginAttribute()
End Class

Public Class NDIPluginCommand
   Implements INDIPluginCommand

   Public Sub New(szDisplayName As String, szDescription As String, szCommand As String)
      m_DisplayName = szDisplayName
      m_Description = szDescription
      m_Command = szCommand
   End Sub

   ''' <summary>
   ''' Command is not part of INDIPluginCommand, so code holding only the interface must cast to
   ''' NDIPluginCommand to read it.
   ''' </summary>
   Public ReadOnly Property Command As String
      Get
         Return m_Command
      End Get
   End Property

   Public ReadOnly Property Description As String Implements INDIPluginCommand.Description
      Get
         Return m_Description
      End Get
   End Property

   Public ReadOnly Property DisplayName As String Implements INDIPluginCommand.DisplayName
      Get
         Return m_DisplayName
      End Get
   End Property

   Private m_DisplayName As String
   Private m_Description As String
   Private m_Command As String
End Class

Public Class NDIPluginVariable
   Implements INDIPluginVariable

   ''' <summary>
   ''' p receives OnValueChanged whenever Value is set to a different string, so it must not be
   ''' Nothing if Value will change.
   ''' </summary>
   Public Sub New(p As NDIPluginBase, vType As VariableType, szName As String, szValue As String)
      m_Type = vType
      m_Name = szName
      m_Value = szValue
      m_Plugin = p
   End Sub

   Public ReadOnly Property Type As VariableType Implements INDIPluginVariable.Type
      Get
         Return m_Type
      End Get
   End Property

   Public ReadOnly Property Name As String Implements INDIPluginVariable.Name
      Get
         Return m_Name
      End Get
   End Property

   Public Property Value As String Implements INDIPluginVariable.Value
      Get
         Return m_Value
      End Get
      Set
         ' VB string inequality treats Nothing and "" as equal. Setting "" over Nothing, or "a"
         ' over "a", therefore does not notify the plugin.
         If m_Value <> value Then
            m_Value = value
            m_Plugin.OnValueChanged(Me)
         End If
      End Set
   End Property

   Private m_Name As String
   Private m_Type As VariableType
   Private m_Value As String
   Private m_Plugin As NDIPluginBase
End Class

Public Class NDIPluginBase
   Implements INDIPlugin

   Protected m_Host As INDIPluginHost
   ''' <summary>
   ''' Subclasses fill this dictionary, keyed by variable name, so each name maps to exactly one
   ''' variable.
   ''' </summary>
   Protected m_Variables As New Dictionary(Of String, INDIPluginVariable)()
   Protected m_Commands As New List(Of INDIPluginCommand)()

   ''' <summary>
   ''' After Close, m_Host is Nothing until the next Open.
   ''' </summary>
   Public Overridable Sub Close() Implements INDIPlugin.Close
      m_Host = Nothing
   End Sub

   Public Overridable Sub Open(h As INDIPluginHost) Implements INDIPlugin.Open
      m_Host = h
   End Sub

   Public Overridable Sub Save() Implements INDIPlugin.Save

   End Sub

   Public Overridable Sub ReceiveMetaData(xml As String) Implements INDIPlugin.ReceiveMetaData
   End Sub

   ''' <summary>
   ''' Copies the variables into a new array, so callers cannot alter the dictionary. The order
   ''' follows the dictionary's enumeration.
   ''' </summary>
   Public Overridable Function GetVariables() As INDIPluginVariable() Implements INDIPlugin.GetVariables
      Dim results = New List(Of INDIPluginVariable)()
      For Each k In m_Variables.Keys
         Dim v = m_Variables(k)
         results.Add(v)
      Next
      Return results.ToArray()
   End Function

   ''' <summary>
   ''' Unlike the other members this is not Overridable. Subclasses expose commands by adding them
   ''' to m_Commands.
   ''' </summary>
   Public Function GetCommands() As INDIPluginCommand() Implements INDIPlugin.GetCommands
      Return m_Commands.ToArray()
   End Function

   ''' <summary>
   ''' Called from the NDIPluginVariable setter. The base version does nothing, so the host is not
   ''' informed of a change unless an override calls m_Host.VariablesChanged or similar.
   ''' </summary>
   Public Overridable Sub OnValueChanged(v As INDIPluginVariable)
   End Sub

   Public Overridable Sub ExecuteCommand(c As INDIPluginCommand) Implements INDIPlugin.ExecuteCommand
   End Sub

   ''' <summary>
   ''' Together with EndUpdateVariables, this brackets a batch of variable updates. Both are empty
   ''' in the base class.
   ''' </summary>
   Public Overridable Sub BeginUpdateVariables() Implements INDIPlugin.BeginUpdateVariables
   End Sub

   Public Overridable Sub EndUpdateVariables() Implements INDIPlugin.EndUpdateVariables
   End Sub
End Class
