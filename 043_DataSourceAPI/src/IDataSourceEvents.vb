''' <summary>
''' Callback receiving table-change and update-error notices, each with the sending source.
''' </summary>
Public interface IDataSourceEvents
    Sub OnTableChanged ( sender as Object, e as DataSourceEventArgs ) 
    Sub OnUpdateError ( sender as Object, e as DataSourceEventArgs ) 
End Interface
