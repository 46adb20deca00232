' Declares a placeholder script at version 0, marked as in development, whose body does nothing;
' through the XXSqlScript base it neither stores nor reads any version or semaphore.
Imports System.Data.SqlClient

Partial Public MustInherit Class DatabaseSchemaManagement

    Private NotInheritable Class XXSqlScriptXX
        Inherits XXSqlScript
        Public Overrides ReadOnly Property SqlScriptVersion As Integer
            Get
                Return 0
            End Get
        End Property
        Public Overrides ReadOnly Property InDevelopment As Boolean
            Get
                Return True
            End Get
        End Property
        Protected Overrides Sub ExecuteSQLScriptStub()
            ' No code required ... this is just a stub
        End Sub
    End Class

End Class
