' Event data carrying either a table name for change notices or an exception for update errors;
' each constructor sets one of them and leaves the other Nothing.
Option Explicit On
Option Strict On
Public Class DataSourceEventArgs

   Dim m_TableName As String
    Dim m_Exception As Exception

    Public Sub New(ByVal szTableName As String)
        Me.m_TableName = szTableName
    End Sub
    Public Sub New(byval ex as Exception )
        m_Exception = ex
    End Sub

   Public ReadOnly Property TableName() As String
      Get
         Return m_TableName
      End Get
   End Property
   
    Public ReadOnly Property Exception() As Exception
        Get
            Return m_Exception
        End Get
    End Property

   
End Class
