' Abstract base for data sources that keeps its settings as child elements of one small XML
' document, polls on a timer and reports to one registered callback. Configure with a Uri stores a
' url element and the Uri. Configure with an XML string replaces the whole state and reads url
' back from it, which GetStateXML makes possible. SetCallback with a sink starts the timer, whose
' ticks run OnTick under the SyncRoot lock; passing Nothing stops it. Subclasses supply the tables
' and override OnTick, calling OnTableChanged when data moves.
Imports System.Data
Imports System
Imports System.Xml
Imports System.Threading
Imports System.Data.OleDb
Public MustInherit Class DataSourceBase
Implements IDataSource 

    Private m_Events As IDataSourceEvents = Nothing

    Private m_TimerMilliseconds As Integer
    Private m_State As XmlDocument
    ''' <summary>
    ''' Lock held during each tick; subclasses can take it through SyncRoot to keep their own work
    ''' from overlapping the polling.
    ''' </summary>
    Private m_Sync As New Object
    Private m_URL As Uri = Nothing

    Public Const FIRST_ROW_COLUMN_NAMES as String = "FirstRowColumnNames"

    Public MustOverride Function GetTable(ByVal szName As String) As DataTable Implements IDataSource.GetTable
    Public MustOverride Function GetTableNames() As String() Implements IDataSource.GetTableNames
    Public Sub New(ByVal timerTickMilliseconds As Integer)
        Me.m_TimerMilliseconds = timerTickMilliseconds
        m_State = new XmlDocument
        ' No resolver, so external resources named in the XML are not resolved.
        m_State.XmlResolver = Nothing
        ' Root element under which every setting is stored as a child element.
        m_State.LoadXml("<xml></xml>") 
    End Sub
    Public Overridable Sub Configure(ByVal url as Uri) Implements IDataSource.Configure
        SetString("url",url.ToString())
        m_URL = Url 
    End sub
    Protected ReadOnly Property URL() As URI
        Get
            Return m_URL
        End Get
    End Property
    Protected ReadOnly Property SyncRoot() As Object
        Get
            Return m_Sync
        End Get
    End Property
    Protected Function GetString(ByVal name As String, ByVal defaultValue As String) As String
        ' The name is evaluated as an XPath relative to the root, so a plain name selects the
        ' first child element with that tag.
        Dim name_Node As XmlNode = m_State.DocumentElement.SelectSingleNode(name)
        If (name_Node IsNot Nothing) Then Return name_Node.InnerText
        Return defaultValue
    End Function

    Protected Sub SetString(ByVal name As String, ByVal value As String)
        Dim name_Node As XmlNode = m_State.DocumentElement.SelectSingleNode(name)
        If (name_Node Is Nothing) Then
            name_Node = m_State.CreateElement(name)
            name_Node.InnerText = value
            m_State.DocumentElement.AppendChild(name_Node)
        Else
            name_Node.InnerText = value
        End If

    End Sub

    Public Overridable Sub Configure(ByVal xmlState as String) Implements IDataSource.Configure
        ' Null or empty input leaves the current state as it was.
        If (Not String.IsNullOrEmpty(xmlState)) Then
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.LoadXml(xmlState)
            m_State = doc

            ' The url is adopted only if it parses as an absolute Uri; otherwise m_URL keeps its
            ' previous value even though the state was replaced.
            Dim szURL As String = GetString("url",Nothing )
            If (Not String.IsNullOrEmpty(szURL) ) Then 
                Dim u As Uri = Nothing 
                If (Uri.TryCreate( szURL, UriKind.Absolute, u )) Then
                    m_URL = u 
                End If
            End If
        End If
    End Sub

    Public Overridable Function GetStateXML() As String Implements IDataSource.GetStateXML
        Return m_State.OuterXml
    End Function

    Public Sub SetCallback(ByVal e As IDataSourceEvents) Implements IDataSource.SetCallback
        If (e IsNot Nothing) Then
            m_Events = e
            ' Later calls with a sink only swap the sink and leave the running timer alone.
            If (m_Timer Is Nothing) Then
                ' First tick after 1000 ms, then one every m_TimerMilliseconds.
                m_Timer = New Threading.Timer(New Threading.TimerCallback(AddressOf TimerTick), Nothing, 1000, Me.m_TimerMilliseconds)
            End If
        Else
            m_Events = Nothing
            If (m_Timer IsNot Nothing) Then
                m_Timer.Dispose()
                m_Timer = Nothing
            End If
        End If
    End Sub

    Public Property TimerMilliseconds() As Integer 
        Get
            Return m_TimerMilliseconds 
        End Get
        Set
            If ( m_TimerMilliseconds <> Value) Then
                 If ( m_Timer IsNot Nothing ) Then 
                    ' The due time is reset as well, so after a change from 5000 to 2000 the next
                    ' tick comes 2000 ms later.
                    m_Timer.Change(Value,Value)
                End If 
                m_TimerMilliseconds = Value 
            End If
        End Set
    End Property

    Private m_Timer As Threading.Timer = Nothing

    Private Sub TimerTick(ByVal state As Object)
        ' If the previous tick still holds the lock, this tick is skipped rather than queued, so
        ' OnTick calls never overlap.
        If (Monitor.TryEnter(Me.m_Sync)) Then
            Try
                OnTick()
            Catch ex As Exception
                ' Errors from OnTick are passed to the sink instead of escaping on the timer
                ' thread.
                OnUpdateError(ex)
            Finally
                Monitor.Exit(Me.m_Sync)
            End Try
        End If
    End Sub

    Protected Overridable Sub OnTableChanged(ByVal szName As String)
        ' Read into a local so that a concurrent SetCallback(Nothing) cannot clear it between the
        ' check and the call.
        Dim e As IDataSourceEvents = m_Events
        If (e IsNot Nothing) Then
            e.OnTableChanged(Me, New DataSourceEventArgs(szName))
        End If
    End Sub

    Protected Overridable Sub OnTick()
      
    End Sub

    Protected Sub OnUpdateError(ByVal ex As Exception) 
        Dim e As IDataSourceEvents = m_Events
        If (e IsNot Nothing) Then
            e.OnUpdateError(Me, New DataSourceEventArgs(ex))
        End If
    End Sub

    Public Function GetURL() As Uri Implements IDataSource.GetURL
        Return m_URL
    End Function

    ' Properties access
    Public Overridable Function GetProperty(ByVal szName As String) As String Implements IDataSource.GetProperty
        ' A missing setting reads as an empty string.
        Return GetString(szName, "")
    End Function

    Public Overridable Function GetPropertyNames() As String() Implements IDataSource.GetPropertyNames
        Return New String() {}
    End Function

    Public Overridable Sub SetProperty(ByVal szName As String, ByVal value As String) Implements IDataSource.SetProperty
        SetString(szName, value)
    End Sub

    ' Useful settings 
    Protected ReadOnly Property FirstRowColumnNames() As Boolean
        Get
            Dim v As Boolean = False 
            ' True only when the text parses as a Boolean true, such as "True" or "true"; missing,
            ' empty or other text gives False.
            If ( Boolean.TryParse(GetProperty( FIRST_ROW_COLUMN_NAMES ), v)) Then
                Return v
            End If
            Return False
        End Get
    End Property

End Class
