' Contract for a configurable data source: set up from a Uri or from saved XML state, it exposes
' named tables and string properties and reports changes through a callback.
Imports System.Data
Public Interface IDataSource

    Sub Configure(ByVal url as Uri ) 
    Sub Configure(ByVal xmlState as String ) 
    Function GetStateXML() as string

    Function GetURL() as Uri 
    Function GetTableNames() As String()
    Function GetTable(ByVal szName As String) As DataTable
    Function GetPropertyNames() As String()
    Function GetProperty(ByVal szName As String) As String
    Sub SetProperty(ByVal szName As String, ByVal value As String)
    Sub SetCallback(ByVal e As IDataSourceEvents )
End Interface
