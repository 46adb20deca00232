''' <summary>
''' Load options for rows of one code table, keyed by domain number and code number in addition to
''' the standard key.
''' </summary>
Public Class CodeLoadOptions
  Inherits BusinessEntityLoadOptions

#Region "Class-scoped fields"

  Private _DomainNumber As System.Nullable(Of Integer) = Nothing
  Private _CodeNumber As System.Nullable(Of Integer) = Nothing
  Private _CodeDatabaseTableName As String = Nothing

#End Region

#Region "Properties/methods/events unique to CodeLoadOptions"

  Public Property DomainNumber() As System.Nullable(Of Integer)
    Get
      Return _DomainNumber
    End Get
    Set(value As System.Nullable(Of Integer))
      _DomainNumber = value
    End Set
  End Property

  Public Property CodeNumber() As System.Nullable(Of Integer)
    Get
      Return _CodeNumber
    End Get
    Set(value As System.Nullable(Of Integer))
      _CodeNumber = value
    End Set
  End Property

  Public Property CodeDatabaseTableName() As String
    Get
      Return _CodeDatabaseTableName
    End Get
    Set(value As String)
      _CodeDatabaseTableName = value
    End Set
  End Property

#End Region

#Region "Default method and event overrides for CodeLoadOptions"

  ''' <summary>
  ''' Throws NullReferenceException when CodeDatabaseTableName is null or empty, since there is no
  ''' default table to fall back on.
  ''' </summary>
  Protected Overrides Function GetPopulatedQueryBuilder() As FenvoRix.Foundation.BusinessEntityLoadOptions.LoadOptionsQueryBuilder

    'Start with the standard fields returned for all business entities.
    Dim qb As LoadOptionsQueryBuilder = MyBase.GetPopulatedQueryBuilder

    'Add the additional primary key columns added on this class.
    qb.PrimaryKeyColumns.Add(CodeBase.DomainNumberDescriptor)
    qb.PrimaryKeyColumns.Add(CodeBase.CodeNumberDescriptor)

    'Determine which table we're actually reading for this particular code.
    'This is required.  We won't assume any particular default.
    If String.IsNullOrEmpty(Me.CodeDatabaseTableName) Then Throw New NullReferenceException("The property ""CodeDatabaseTableName"" cannot be nothing.")

    'Add the name of the code table to the query.
    qb.PrimaryTable = New LoadOptionsQueryBuilderTable
    qb.PrimaryTable.TableName = Me.CodeDatabaseTableName
    qb.PrimaryTable.TableAlias = "c"

    'If no values are specified, load all rows.
    'Otherwise, filter on each value that was specified.
    If Me.DomainNumber.HasValue Then _
      qb.AddEqualityFilter(CodeBase.DomainNumberDescriptor, Me.DomainNumber.Value)
    ' The filters are independent: with only DomainNumber set, every code in that domain is
    ' returned; with neither set, every row is returned.
    If Me.CodeNumber.HasValue Then _
      qb.AddEqualityFilter(CodeBase.CodeNumberDescriptor, Me.CodeNumber.Value)

    'Return the query builder.
    Return qb

  End Function

  Protected Overrides Function GetSqlCommand() As System.Data.SqlClient.SqlCommand
    Dim cmd As New System.Data.SqlClient.SqlCommand
    ' Fixed at 30 seconds for every code-table load; callers cannot change it through these
    ' options.
    cmd.CommandTimeout = 30
    Return cmd
  End Function

#End Region

End Class
