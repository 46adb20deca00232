' Holds SQL text together with the parameters meant to accompany it.
Imports System.Data.SqlClient

Public Class SqlStringWithParameters

   Public Sub New()
      _SqlParameters = New List(Of SqlParameter)
   End Sub

   Public Property SqlString As String

   Public Property SqlParameters As List(Of SqlParameter)

End Class
