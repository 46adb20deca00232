' Adds a base for legacy scripts, plus helpers that build CREATE TABLE and DROP TABLE text and
' pass it to the inherited Execute. Each shared helper builds a nested operation object and fills
' in its Table and column text. DropTable and CreateTemporaryTable run at once, while CreateTable
' returns the object so the caller can pick the filegroup clause.
Partial Public MustInherit Class DatabaseSchemaManagement
    ''' <summary>
    ''' Subclasses must state both application versions as text; nothing in this class reads either
    ''' value.
    ''' </summary>
    Public MustInherit Class CsSqlLegacyScript
        Inherits CsSqlScript
        Public MustOverride ReadOnly Property FromApplicationVersion As String
        Public MustOverride ReadOnly Property ToApplicationVersion As String
        Protected Class SQLCreateTableOperation
            Inherits CsSqlScript.SQLOperation

            Private m_Columns As String()
            Private m_Constraint As String

            Public Property Columns As String()
                Get
                    Return m_Columns
                End Get
                Set(value As String())
                    m_Columns = value
                End Set
            End Property

            Public Property [Constraint] As String
                Get
                    Return m_Constraint
                End Get
                Set(value As String)
                    m_Constraint = value
                End Set
            End Property

            Private Sub ExecuteCreateTable(postOnPrimary As String)
                Dim sqlStatement = New System.Text.StringBuilder

                sqlStatement.AppendLine(String.Format("CREATE TABLE {0}  (", Me.Table))

                ' Every column line ends in a comma, so the constraint appended next closes the
                ' list; e.g. columns "Id INT" and "Name NVARCHAR(50)" with constraint "CONSTRAINT
                ' PK PRIMARY KEY (Id)" give those three lines, then ") ON [PRIMARY]".
                For Each column As String In Columns
                    sqlStatement.AppendLine(String.Format("  {0},", column))
                Next
                sqlStatement.AppendLine([Constraint])
                sqlStatement.AppendLine(") ON [PRIMARY]" & postOnPrimary)

                Execute(sqlStatement.ToString)
            End Sub

            Public Sub OnPrimary()
                ExecuteCreateTable(String.Empty)
            End Sub
            Public Sub OnPrimaryTextImageOnPrimary()
                ExecuteCreateTable(" TEXTIMAGE_ON [PRIMARY]")
            End Sub
            Public Sub CreateTemporaryTable()
                Dim sqlStatement = New System.Text.StringBuilder

                sqlStatement.AppendLine(String.Format("CREATE TABLE {0}  (", Me.Table))

                For Each column As String In Columns
                    ' Strings are compared by reference against Columns.Last, so the final element
                    ' gets a closing parenthesis instead of a comma; no constraint or ON clause is
                    ' added.
                    If column IsNot Columns.Last Then
                        sqlStatement.AppendLine(String.Format("  {0},", column))
                    Else
                        sqlStatement.AppendLine(String.Format("  {0})", column))
                    End If
                Next

                Execute(sqlStatement.ToString)

            End Sub
        End Class

        Protected Class SQLDropTableOperation
            Inherits CsSqlScript.SQLOperation
            Public Sub DropTable()
                Execute(String.Format("DROP TABLE {0}", Me.Table))
            End Sub
        End Class

        ''' <summary>
        ''' Only builds the operation; nothing runs until OnPrimary or OnPrimaryTextImageOnPrimary
        ''' is called on the result.
        ''' </summary>
        Protected Shared Function CreateTable(tableName As String, columns As String(), constraint As String) As SQLCreateTableOperation
            Return New SQLCreateTableOperation With {.Table = tableName, .Columns = columns, .Constraint = constraint}
        End Function
        Protected Shared Sub DropTable(tableName As String)
            Dim sqlDropTable = New SQLDropTableOperation With {.Table = tableName}
            sqlDropTable.DropTable()
        End Sub

        ''' <summary>
        ''' Constraint is left unset because CreateTemporaryTable never reads it.
        ''' </summary>
        Protected Shared Sub CreateTemporaryTable(tableName As String, columns As String())
            Dim sqlCreateTempTable = New SQLCreateTableOperation With {
                .Table = tableName,
                .Columns = columns
                }
            sqlCreateTempTable.CreateTemporaryTable()
        End Sub
    End Class

End Class
