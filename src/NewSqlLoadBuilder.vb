Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Linq.Expressions

''' <summary>
''' Common class to encapsulate the commonalities (and dynamics) required for a SQL Select statement.
''' </summary>
''' <typeparam name="TBusinessEntity">The type of the business entity categorising the table data being loaded.</typeparam>
''' <remarks>Use a single load builder object to load data into a single TBusinessEntity collection object (and its decendents).  If the target table is decendent (or polymorphic) from two or more hierarchies of TBusinessEntity classes, then a new load builder object will be required to separately load into each of these hierarchies!</remarks>
Public MustInherit Class NewSqlLoadBuilder(Of TBusinessEntity As BusinessEntityBase)

  Private ReadOnly m_Columns As New List(Of SqlLoadBuilderColumn)
  Private m_LoadedItems As List(Of TBusinessEntity)
  Private m_BusinessEntityConstructorFunction As Func(Of Object, TBusinessEntity)
  Private m_BusinessEntityConstructorFunctionColumn As SqlLoadBuilderColumn
  Private m_DataVersionColumn As SqlLoadBuilderColumn
  ''' <summary>
  ''' These five lists are filled together by AddLoadBuilder, with one entry per linked builder in
  ''' the same order. Nothing means there are no linked builders.
  ''' </summary>
  Private m_LoadBuilderGetQueryFunctions As List(Of Func(Of String))
  Private m_LoadBuilderGetCommandParametersFunctions As List(Of Func(Of List(Of SqlParameter)))
  Private m_LoadBuilderValidateActions As List(Of Action(Of Boolean))
  Private m_LoadBuilderInvokeLoadActions As List(Of Action(Of SqlDataReader))
  Private m_LoadBuilderCleanupActions As List(Of Action)

  Private m_WhereBuilder As SqlWhereBuilder
  Private m_PreLoadQueryBuilder As SqlQueryBuilder
  Private m_CteQueryBuilder As SqlQueryBuilder


  Private Shared ReadOnly DataVersionColumnDescriptor As New BusinessEntityPropertyDescriptor("m_DataVersion", SqlDbType.Timestamp) With {.DatabaseColumnName = "DataVersion"}

  Protected Sub New()
    BeginLoadEntity = True
    EndLoadEntity = True
  End Sub

  Public Property SqlTable As String

  ''' <summary>
  ''' Join query that occurs between the FROM and WHERE clauses.
  ''' </summary>
  ''' <remarks>
  ''' Because the SqlTableJoinQuery follows the FROM clause it becomes necessary to prefix the SqlTable with a SqlTableAlias.  For example:
  ''' SELECT t.MyColumns <br />
  ''' FROM MyTable t <br />
  ''' ...<br />
  ''' Join query follows"
  ''' DEFAULT VALUE: "t"  i.e. SELECT t.MyColumns FROM MyTable t...JoinQuery
  ''' </remarks>
  Public Property SqlTableAlias As String = "t"

  Public Property SqlTableJoinQuery As String

  ''' <summary>
  ''' Primary function for constructing a business entity based upon a particular data type.
  ''' </summary>
  Public Property BusinessEntityConstructorFunction As Func(Of TBusinessEntity)

  ''' <summary>
  ''' SQL command timeout in seconds.
  ''' </summary>
  ''' <remarks>
  ''' When this property is Nothing (default), then the underlying SqlClient defaults apply. <para />
  ''' With semi-synchronous database replication, command timeouts can occur under normal operational conditions. <para />
  ''' When this property is 0 then no timeout occurs. <para />
  ''' </remarks>
  Public Property CommandTimeout As Integer?

  ''' <summary>
  ''' Get the list of loaded items.
  ''' </summary>
  Public ReadOnly Property LoadedItems() As List(Of TBusinessEntity)
    Get
      Return m_LoadedItems
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets the option to begin loading the business entity when using the load builder.  Default is True.
  ''' </summary>
  Public Property BeginLoadEntity As Boolean

  ''' <summary>
  ''' Gets or sets the option to end loading the business entity when using the load builder.  Default is True.
  ''' </summary>
  Public Property EndLoadEntity As Boolean

  ''' <summary>
  ''' This allows for cooperative cancellation between threads.
  ''' </summary>
  ''' <remarks>While this component supports parallelism, the properties should not be set by multiple threads instantiate the load builder.</remarks>
  Public Property CancellationToken As CancellationToken?

  ''' <summary>
  ''' This is used to enable the link between BusinessEntityLookupDictionary key dictionary lookup
  ''' </summary>
  Public Property BusinessEntityPrimaryKeyColumn As SqlLoadBuilderColumn

  ''' <summary>
  ''' lookup dictionary to get Business Entity instance matching given PrimaryKey value
  ''' </summary>
  Public Property BusinessEntityLookupDictionary As IDictionary

  ''' <summary>
  ''' When set, loaded rows are merged into this collection. New entities are added, and held ones
  ''' with no matching row are removed.
  ''' </summary>
  Public Property ReloadPersistenceCollection As BusinessEntityCollection(Of TBusinessEntity)

  ''' <summary>
  ''' This is used to control the WHERE clause information used for the SQL Statement.
  ''' </summary>
  Public Property WhereBuilder As SqlWhereBuilder
    Get
      ' Reading this property creates an empty builder, which then counts as a filter. It blocks
      ' a ReloadPersistenceCollection and conflicts with WhereCommandText, so internal code
      ' checks m_WhereBuilder instead.
      If m_WhereBuilder Is Nothing Then
        m_WhereBuilder = New SqlWhereBuilder
      End If
      Return m_WhereBuilder

    End Get
    Set(value As SqlWhereBuilder)
      m_WhereBuilder = value
    End Set
  End Property

  ''' <summary>
  ''' This is used to specify the WHERE clause in the SQL Statement.
  ''' </summary>
  Public Property WhereCommandText As String

  ''' <summary>
  ''' This is used to specify SQL Commands before querying non Aggegate data
  ''' </summary>
  Public ReadOnly Property PreLoadQueryBuilder As SqlQueryBuilder
    Get
      If m_PreLoadQueryBuilder Is Nothing Then
        m_PreLoadQueryBuilder = New SqlQueryBuilder
      End If
      Return m_PreLoadQueryBuilder

    End Get
  End Property

  ''' <summary>
  ''' Using a sql common table expression as the basis of the query.  This is useful for recursive-hierarchichal business entities.
  ''' </summary>
  Public ReadOnly Property CommonTableEntityQueryBuilder As SqlQueryBuilder
    Get
      If m_CteQueryBuilder Is Nothing Then
        m_CteQueryBuilder = New SqlQueryBuilder
      End If
      Return m_CteQueryBuilder
    End Get
  End Property

  ''' <summary>
  ''' Defines how the SqlDataReader provided values relate to their corresponding property in the associated business entity.
  ''' </summary>
  Public Function AddColumn(Of TEntity As TBusinessEntity, TDatabaseValue)(propertyDescriptor As BusinessEntityPropertyDescriptor, action As Action(Of TEntity, TDatabaseValue)) As SqlLoadBuilderColumn

    ' Registering the same descriptor again reuses the column and appends the action. Actions
    ' run in the order added, and the entity type and include flag stay those from the first
    ' call.
    Dim column = Me.m_Columns.FirstOrDefault(Function(c) c.PropertyDescriptor Is propertyDescriptor)

    If column Is Nothing Then
      column = SqlLoadBuilderColumn.GetInstance(Of TEntity, TDatabaseValue)(action, propertyDescriptor)
      Me.m_Columns.Add(column)
    Else
      column.AddLoadAction(Of TEntity, TDatabaseValue)(action)
    End If

    Return column

  End Function

  ''' <summary>
  ''' Defines how the SqlDataReader provided values relate to their corresponding property in the associated business entity.
  ''' </summary>
  Public Function AddUtcDateColumn(Of TEntity As TBusinessEntity)(propertyDescriptor As BusinessEntityPropertyDescriptor, action As Action(Of TEntity, Date?)) As SqlLoadBuilderColumn

    Return AddColumn(propertyDescriptor, Sub(entity As TEntity, valueFromDatabase As Date?)

                                           Dim newValue As Date? = Nothing

                                           If valueFromDatabase.HasValue Then
                                             ' ToLocalTime treats a value of Unspecified kind as
                                             ' UTC. For example, 12:00 read from the database
                                             ' becomes 13:00 in a UTC+1 zone.
                                             newValue = valueFromDatabase.Value.ToLocalTime
                                           End If

                                           action.Invoke(entity, newValue)

                                         End Sub)
  End Function

  Public Function AddLoadBuilder(Of TEntity As BusinessEntityBase)(loadBuilder As NewSqlLoadBuilder(Of TEntity)) As NewSqlLoadBuilder(Of TEntity)

    If m_LoadBuilderGetQueryFunctions Is Nothing Then m_LoadBuilderGetQueryFunctions = New List(Of Func(Of String))
    If m_LoadBuilderGetCommandParametersFunctions Is Nothing Then m_LoadBuilderGetCommandParametersFunctions = New List(Of Func(Of List(Of SqlParameter)))
    If m_LoadBuilderInvokeLoadActions Is Nothing Then m_LoadBuilderInvokeLoadActions = New List(Of Action(Of SqlDataReader))
    If m_LoadBuilderValidateActions Is Nothing Then m_LoadBuilderValidateActions = New List(Of Action(Of Boolean))
    If m_LoadBuilderCleanupActions Is Nothing Then m_LoadBuilderCleanupActions = New List(Of Action)

    m_LoadBuilderGetQueryFunctions.Add(
      Function() loadBuilder.GetSqlCommandText())

    m_LoadBuilderGetCommandParametersFunctions.Add(
      Function() loadBuilder.GetSqlCommandParameters())

    ' Linked builders validate with True, which makes them reject a ReloadPersistenceCollection.
    m_LoadBuilderValidateActions.Add(
      Sub(islinkedToParentLoadBuilder As Boolean) loadBuilder.ValidateSelfAndLinkedLoadBuilders(islinkedToParentLoadBuilder))

    m_LoadBuilderCleanupActions.Add(
      Sub() loadBuilder.CleanupSelfAndLinkedLoadBuilders())

    m_LoadBuilderInvokeLoadActions.Add(
      Sub(dataReader As SqlDataReader)
        ' The parent's token is copied when the load runs, not when the builder is added, so a
        ' token set later still reaches linked builders.
        loadBuilder.CancellationToken = CancellationToken
        loadBuilder.LoadWithReader(dataReader)
      End Sub)

    ' This makes the linked builder's own LoadWithReader skip its EndLoadEntity pass.
    loadBuilder.EndLoadEntity = False

    Return loadBuilder

  End Function

  Public Function AddLoadBuilder(Of TLinkableLoadBuilder As LinkableSqlLoadBuilderWithDataContext)(loadBuilder As TLinkableLoadBuilder) As TLinkableLoadBuilder

    If m_LoadBuilderGetQueryFunctions Is Nothing Then m_LoadBuilderGetQueryFunctions = New List(Of Func(Of String))
    If m_LoadBuilderGetCommandParametersFunctions Is Nothing Then m_LoadBuilderGetCommandParametersFunctions = New List(Of Func(Of List(Of SqlParameter)))
    If m_LoadBuilderInvokeLoadActions Is Nothing Then m_LoadBuilderInvokeLoadActions = New List(Of Action(Of SqlDataReader))
    If m_LoadBuilderValidateActions Is Nothing Then m_LoadBuilderValidateActions = New List(Of Action(Of Boolean))
    If m_LoadBuilderCleanupActions Is Nothing Then m_LoadBuilderCleanupActions = New List(Of Action)

    m_LoadBuilderGetQueryFunctions.Add(
      Function() loadBuilder.GetSqlCommandTextForNewSqlLoadBuilderLink())

    m_LoadBuilderGetCommandParametersFunctions.Add(
      Function() loadBuilder.GetSqlCommandParametersForNewSqlLoadBuilderLink())

    m_LoadBuilderValidateActions.Add(
      Sub(islinkedToParentLoadBuilder As Boolean)
        loadBuilder.ValidateSelfAndLinkedLoadBuildersForNewSqlLoadBuilderLink()
      End Sub)

    m_LoadBuilderInvokeLoadActions.Add(
      Sub(dataReader As SqlDataReader)
        loadBuilder.SetCancellationToken(CancellationToken)
        loadBuilder.LoadWithReaderForNewSqlLoadBuilderLink(dataReader)
      End Sub)

    loadBuilder.SetEndLoadData(False)

    Return loadBuilder

  End Function

  <CLSCompliant(False)>
  Public Function SetDataVersionColumn(Of TEntity As TBusinessEntity)(action As Action(Of TEntity, ULong)) As SqlLoadBuilderColumn

    If m_DataVersionColumn IsNot Nothing Then
      Throw New Exception("Cannot set the DataVersion column more than once.")
    End If

    ' The DataVersion column is mapped through a fixed descriptor, so the table needs a
    ' rowversion column named DataVersion.
    m_DataVersionColumn = AddColumn(Of TEntity, Byte())(DataVersionColumnDescriptor, Sub(tbe As TEntity, ValueFromDatabase As Byte())
                                                                                       ' SQL Server returns a rowversion as 8 big-endian
                                                                                       ' bytes, while BitConverter.ToUInt64 reads in
                                                                                       ' machine order, which is little-endian on .NET
                                                                                       ' Framework. Reversing first gives the numeric
                                                                                       ' value: bytes 00 00 00 00 00 00 01 02 become 258.
                                                                                       ' The reverse changes the array in place.
                                                                                       Array.Reverse(ValueFromDatabase)
                                                                                       action.Invoke(tbe, BitConverter.ToUInt64(ValueFromDatabase, 0))
                                                                                     End Sub)
    Return m_DataVersionColumn

  End Function

  ''' <summary>
  ''' Typically used when the concrete type of the business entity can only be determined by some part of the column data.
  ''' </summary>
  ''' <typeparam name="TDatabaseValue">The data type used to determine the concrete type the business entity.</typeparam>
  ''' <param name="columnDescriptor">The column that contains the value used to determine the concrete type of the business entity.</param>
  ''' <param name="constructorFunction">The function used to construct the concrete type of the business entity.</param>
  Public Function SetBusinessEntityConstructorFunction(Of TDatabaseValue)(columnDescriptor As BusinessEntityPropertyDescriptor, constructorFunction As Func(Of TDatabaseValue, TBusinessEntity)) As SqlLoadBuilderColumn

    m_BusinessEntityConstructorFunction = Function(valueFromDatabase As Object)
                                            Return constructorFunction.Invoke(CType(valueFromDatabase, TDatabaseValue))
                                          End Function

    ' This column is kept apart from m_Columns and is only used to find the ordinal of the
    ' type-deciding value, so its Nothing load action never runs.
    m_BusinessEntityConstructorFunctionColumn = SqlLoadBuilderColumn.GetInstance(Of TBusinessEntity, Object)(Nothing, columnDescriptor)

    Return m_BusinessEntityConstructorFunctionColumn

  End Function

  ''' <summary>
  ''' This builds one batch: pre-load statements, an optional WITH clause, then SELECT, FROM and
  ''' WHERE, then each linked builder's statement after ";". For example, "WITH c AS (...) SELECT
  ''' t.[Id] FROM Orders t WHERE ...;" is followed by the next SELECT.
  ''' </summary>
  Private Function GetSqlCommandText() As String

    Dim commandBuilder As New StringBuilder(256)

    If m_PreLoadQueryBuilder IsNot Nothing Then
      PreLoadQueryBuilder.AppendQueries(commandBuilder, ";"c, True)
    End If

    If m_CteQueryBuilder IsNot Nothing Then
      commandBuilder.AppendLine.Append("WITH ")
      CommonTableEntityQueryBuilder.AppendQueries(commandBuilder, ","c, False)
    End If

    AppendSelectSqlCommandText(commandBuilder)
    AppendFromSqlCommandText(commandBuilder)
    AppendWhereSqlCommandText(commandBuilder)

    If m_LoadBuilderGetQueryFunctions IsNot Nothing Then

      For Each p In m_LoadBuilderGetQueryFunctions
        commandBuilder.AppendLine(";").AppendLine(p.Invoke)
      Next

    End If

    Return commandBuilder.ToString

  End Function

  Private Sub AppendSelectSqlCommandText(commandBuilder As StringBuilder)

    commandBuilder.Append("SELECT ")

    Dim tidiedColumns As New List(Of SqlLoadBuilderColumn)
    tidiedColumns.AddRange(Me.m_Columns)
    tidiedColumns = tidiedColumns.Where(Function(c) c.IncludeColumnInLoad).ToList

    Dim tableAlias As String

    'If we're instantiating a ConstructorFunctionColumn, then add it here!
    If m_BusinessEntityConstructorFunctionColumn IsNot Nothing Then

      ' The constructor column is selected first and without an alias. An empty TableAlias falls
      ' back to SqlTableAlias.
      tableAlias = If(String.IsNullOrEmpty(m_BusinessEntityConstructorFunctionColumn.TableAlias), Me.SqlTableAlias, m_BusinessEntityConstructorFunctionColumn.TableAlias)
      commandBuilder.Append(tableAlias).Append(".").Append(m_BusinessEntityConstructorFunctionColumn.ColumnName)

      If tidiedColumns.Any Then
        commandBuilder.Append(", ")
      End If

    End If

    For Each column In tidiedColumns

      tableAlias = If(String.IsNullOrEmpty(column.TableAlias), Me.SqlTableAlias, column.TableAlias)
      commandBuilder.Append(tableAlias).Append(".").Append(column.ColumnName)

      If Not String.IsNullOrEmpty(column.ColumnAlias) Then
        commandBuilder.Append(" AS ").Append(column.ColumnAlias)
      End If

      ' The column is compared by reference with the last one, so only the final column is
      ' followed by a space instead of a comma.
      commandBuilder.Append(If(column Is tidiedColumns.Last, " ", ", "))

    Next

    commandBuilder.AppendLine()

  End Sub

  Private Sub AppendFromSqlCommandText(commandBuilder As StringBuilder)

    commandBuilder.Append("FROM ").Append(Me.SqlTable).Append(" ").Append(Me.SqlTableAlias)

    If Not String.IsNullOrWhiteSpace(Me.SqlTableJoinQuery) Then
      commandBuilder.Append(" ").Append(Me.SqlTableJoinQuery)
    End If

    commandBuilder.AppendLine()

  End Sub

  Private Sub AppendWhereSqlCommandText(commandBuilder As StringBuilder)

    If Not String.IsNullOrWhiteSpace(Me.WhereCommandText) Then

      ' WhereCommandText takes precedence and gets "WHERE " prepended; the builder's Parse
      ' output is appended as it is.
      commandBuilder.Append("WHERE ").AppendLine(Me.WhereCommandText)

    ElseIf m_WhereBuilder IsNot Nothing Then
      commandBuilder.AppendLine(Me.WhereBuilder.Parse)

    End If

  End Sub

  ''' <summary>
  ''' Parameters from every builder in the batch go into one SqlCommand, so their names must be
  ''' unique across all linked builders.
  ''' </summary>
  Private Function GetSqlCommandParameters() As List(Of SqlParameter)

    Dim commandParameters As New List(Of SqlClient.SqlParameter)

    If m_PreLoadQueryBuilder IsNot Nothing Then
      commandParameters.AddRange(PreLoadQueryBuilder.GetQueryParameters)
    End If

    If m_CteQueryBuilder IsNot Nothing Then
      commandParameters.AddRange(CommonTableEntityQueryBuilder.GetQueryParameters)
    End If

    If m_WhereBuilder IsNot Nothing Then
      commandParameters.AddRange(m_WhereBuilder.GetWhereParameters)
    End If

    If m_LoadBuilderGetCommandParametersFunctions IsNot Nothing Then
      m_LoadBuilderGetCommandParametersFunctions.ForEach(Sub(p)
                                                           commandParameters.AddRange(p.Invoke)
                                                         End Sub)
    End If

    Return commandParameters

  End Function

  Private Sub ValidateSelfAndLinkedLoadBuilders(isLinkedToParentLoadBuilder As Boolean)

    If String.IsNullOrWhiteSpace(Me.SqlTable) Then
      Throw New Exception("Load Builder's Sql Table cannot be empty.")
    End If

    ' Exactly one construction path is allowed: either the parameterless function or the one set
    ' by SetBusinessEntityConstructorFunction.
    If Me.BusinessEntityConstructorFunction Is Nothing And m_BusinessEntityConstructorFunction Is Nothing Then
      Throw New Exception("Load Builder requires a BusinessEntityConstructorFunction.")
    End If

    If Me.BusinessEntityConstructorFunction IsNot Nothing And m_BusinessEntityConstructorFunction IsNot Nothing Then
      Throw New Exception("Load Builder can only have a single BusinessEntityConstructorFunction.")
    End If

    If Not String.IsNullOrWhiteSpace(Me.WhereCommandText) And Me.m_WhereBuilder IsNot Nothing Then
      Throw New Exception("Cannot use both WhereCommandText and a WhereBuilder.")
    End If

    If Me.ReloadPersistenceCollection IsNot Nothing Then

      ' Rows left out by a filter would be treated as gone and removed from the collection, so a
      ' reload must read the whole table.
      If Me.m_WhereBuilder IsNot Nothing Then
        Throw New Exception("Cannot reload a filtered list.")
      End If

      If Not String.IsNullOrWhiteSpace(Me.WhereCommandText) Then
        Throw New Exception("Cannot reload a filtered list.")
      End If

      If Me.BusinessEntityLookupDictionary Is Nothing Then
        Throw New Exception("Cannot persist a reload collection when BusinessEntityLookupDictionary is nothing.")
      End If

      If Me.BusinessEntityPrimaryKeyColumn Is Nothing Then
        Throw New Exception("Cannot persist a reload collection when BusinessEntityPrimaryKeyColumn is nothing.")
      End If

      If isLinkedToParentLoadBuilder Then
        Throw New Exception("Cannot persist a reload collection when linked to another load builder.")
      End If

      If CancellationToken.HasValue Then
        Throw New Exception("Cannot cancel a persisted reload.")
      End If

    End If

    If m_DataVersionColumn IsNot Nothing Then

      If Me.ReloadPersistenceCollection Is Nothing Then
        Throw New Exception("Cannot use a DataVersion column when ReloadPersistenceCollection is nothing.")
      End If

      ' A non-Nothing list here means AddLoadBuilder was called at least once.
      If m_LoadBuilderValidateActions IsNot Nothing Then
        Throw New Exception("Cannot use a DataVersion column when linked with other load builders.")
      End If

    End If

    ' The lookup dictionary and the primary key column are only valid as a pair.
    If Me.BusinessEntityLookupDictionary IsNot Nothing And Me.BusinessEntityPrimaryKeyColumn Is Nothing Then
      Throw New Exception("Cannot reload when BusinessEntityPrimaryKeyColumn is nothing.")
    End If

    If Me.BusinessEntityPrimaryKeyColumn IsNot Nothing And Me.BusinessEntityLookupDictionary Is Nothing Then
      Throw New Exception("Cannot reload when BusinessEntityLookupDictionary is nothing.")
    End If

    If m_LoadBuilderValidateActions IsNot Nothing Then
      m_LoadBuilderValidateActions.ForEach(Sub(validateAction)
                                             validateAction.Invoke(True)
                                           End Sub)
    End If

  End Sub

  ''' <summary>
  ''' This runs after every Load and clears the table, columns and linked builders, so a builder
  ''' is single-use. A second Load fails validation on the empty SqlTable.
  ''' </summary>
  Private Sub CleanupSelfAndLinkedLoadBuilders()

    Me.m_Columns.ForEach(Sub(c) c.Discard())
    Me.m_Columns.Clear()

    Me.m_WhereBuilder = Nothing
    Me.SqlTable = Nothing
    Me.SqlTableAlias = Nothing
    Me.SqlTableJoinQuery = Nothing
    Me.WhereCommandText = Nothing
    Me.BusinessEntityConstructorFunction = Nothing
    Me.BusinessEntityLookupDictionary = Nothing
    Me.BusinessEntityPrimaryKeyColumn = Nothing
    Me.ReloadPersistenceCollection = Nothing

    If m_LoadBuilderGetQueryFunctions IsNot Nothing Then m_LoadBuilderGetQueryFunctions.Clear()
    m_LoadBuilderGetQueryFunctions = Nothing

    If m_LoadBuilderGetCommandParametersFunctions IsNot Nothing Then m_LoadBuilderGetCommandParametersFunctions.Clear()
    m_LoadBuilderGetCommandParametersFunctions = Nothing

    If m_LoadBuilderInvokeLoadActions IsNot Nothing Then m_LoadBuilderInvokeLoadActions.Clear()
    m_LoadBuilderInvokeLoadActions = Nothing

    If m_LoadBuilderValidateActions IsNot Nothing Then m_LoadBuilderValidateActions.Clear()
    m_LoadBuilderValidateActions = Nothing

    If m_LoadBuilderCleanupActions IsNot Nothing Then
      m_LoadBuilderCleanupActions.ForEach(Sub(cleanupAction)
                                            cleanupAction.Invoke
                                          End Sub)
      m_LoadBuilderCleanupActions.Clear()
    End If
    m_LoadBuilderCleanupActions = Nothing

  End Sub

  Private Function GetNewBusinessEntity(dataRecord As IDataRecord) As TBusinessEntity

    'Construct the entity
    If Me.BusinessEntityConstructorFunction IsNot Nothing Then
      Return Me.BusinessEntityConstructorFunction.Invoke
    Else
      Dim constructor = m_BusinessEntityConstructorFunction
      Dim constructorColumnOrdinal = m_BusinessEntityConstructorFunctionColumn.Ordinal
      ' DBNull becomes Nothing before the constructor function runs. The CType in
      ' SetBusinessEntityConstructorFunction then gives the default value for a value-type
      ' TDatabaseValue.
      Dim valueFromDatabase As Object = dataRecord.GetValue(constructorColumnOrdinal)
      If valueFromDatabase Is DBNull.Value Then valueFromDatabase = Nothing
      Return constructor.Invoke(valueFromDatabase)
    End If

  End Function

  Private Function ShouldLoadFromDatabase(databaseConnection As SqlConnection, databaseTransaction As SqlTransaction) As Boolean

    ' A token that is already cancelled skips the query, and Load then returns Nothing.
    If Me.CancellationToken IsNot Nothing AndAlso CancellationToken.Value.IsCancellationRequested Then Return False

    If m_DataVersionColumn Is Nothing Then
      'No DataVersion column implies that any retrieval from the database should be considered a valid load!
      Return True

    Else

      'Build a quick sql query to get the contiguous number of entities stored in the database and the maximum DataVersion value.
      Dim dataVersionHighSql As String = String.Format("SELECT COUNT({0}) AS {1}, MAX({0}) AS {0} FROM {2}", DataVersionColumnDescriptor.DatabaseColumnName, "RecordCount", SqlTable)

      'Get a data reader for the dataVersionHighSql query
      Using dataVersionCommand As New SqlCommand(dataVersionHighSql, databaseConnection, databaseTransaction) With {.CommandTimeout = If(CommandTimeout, .CommandTimeout)}
        Using dataVersionReader As SqlDataReader = dataVersionCommand.ExecuteReader()

          ' An aggregate without GROUP BY always yields exactly one row, so a single Read is
          ' enough even for an empty table. For a table Orders the statement is SELECT
          ' COUNT(DataVersion) AS RecordCount, MAX(DataVersion) AS DataVersion FROM Orders.
          dataVersionReader.Read()

          'Get the pre-existing ReloadPersistenceCollection entities
          Dim existingBusinessEntities As List(Of TBusinessEntity) = Me.ReloadPersistenceCollection.Where(Function(be) be.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created).ToList

          'Test the number of records in the database against the number in our collection.
          Dim databaseRecordCount As Integer = dataVersionReader.GetInt32(dataVersionReader.GetOrdinal("RecordCount"))
          ' The count to match is the entities not in the Unchanged state plus the deleted
          ' objects. It is compared against COUNT(DataVersion) from the table, and any
          ' difference forces a full load.
          Dim existingRecordCount As Integer = existingBusinessEntities.Count + ReloadPersistenceCollection.DeletedObjects.Count

          Dim databaseDataVersionOrdinal As Integer = dataVersionReader.GetOrdinal(DataVersionColumnDescriptor.DatabaseColumnName)

          If Not databaseRecordCount = existingRecordCount Then
            'We absolutely need to reload the table from the database.
            Return True
          Else
            'The number of existing business entities in our reload collection is the same as the number in the database.
            'We need to test the two highest data versions look into if any data has changed.

            'An empty table has no data version to compare.
            If dataVersionReader.IsDBNull(databaseDataVersionOrdinal) Then
              ' A NULL maximum with equal counts means an empty table and nothing held, so no
              ' load is needed.
              Return False
            End If

            'Get the value for the DataVersion column range from the database
            Dim databaseDataVersionValueBytes As Byte() = CType(dataVersionReader.GetValue(databaseDataVersionOrdinal), Byte())
            ' This is the same byte-order reversal as the DataVersion column, so database and
            ' entity values compare as the same number. For example, 00 00 00 00 00 00 07 D1
            ' gives 2001.
            Array.Reverse(databaseDataVersionValueBytes)
            Dim databaseDataVersionValue As ULong = BitConverter.ToUInt64(databaseDataVersionValueBytes, 0)

            'Get the range of data versions found in the pre-existing ReloadPersistenceCollection's business entities (including orphaned/deleted objects) 
            Dim existingDataVersionValue As ULong = CULng(existingBusinessEntities.Union(ReloadPersistenceCollection.DeletedObjects).Max(Function(be) m_DataVersionColumn.GetPropertyGetFunction.Invoke(be)))

            ' Only a strictly higher database maximum forces a load. With equal counts and a
            ' maximum no higher than the held one, the query is skipped and the collection is
            ' left as it is.
            If databaseDataVersionValue > existingDataVersionValue Then
              'The data version among the business entities in our reload collection is different.
              Return True
            End If

          End If

        End Using
      End Using

      'We tested the integrity of the collection against the database record and they are equal!
      Return False

    End If

  End Function

  Public Function Load(databaseConnection As SqlConnection, Optional databaseTransaction As SqlTransaction = Nothing) As List(Of TBusinessEntity)

    If databaseConnection Is Nothing Then
      Throw New Exception("Database Connection cannot be nothing.")
    End If

    If databaseConnection.State <> ConnectionState.Open Then
      Throw New Exception("Database connection must be open.")
    End If

    ' Validation, including that of linked builders, runs before any database call.
    ValidateSelfAndLinkedLoadBuilders(isLinkedToParentLoadBuilder:=False)

    If ShouldLoadFromDatabase(databaseConnection, databaseTransaction) Then

      ' When CommandTimeout is Nothing the SqlCommand default is kept; 0 means no timeout.
      Using command As New SqlCommand(Me.GetSqlCommandText, databaseConnection, databaseTransaction) With {.CommandTimeout = If(CommandTimeout, .CommandTimeout)}

        Me.GetSqlCommandParameters.ForEach(Sub(p) command.Parameters.Add(p))

        Using dataReader As SqlDataReader = command.ExecuteReader

          Me.LoadWithReader(dataReader)

        End Using

      End Using

    End If

    CleanupSelfAndLinkedLoadBuilders()

    If Me.CancellationToken IsNot Nothing AndAlso CancellationToken.Value.IsCancellationRequested Then
      ' After a cancellation the caller gets Nothing rather than a partial list.
      Me.m_LoadedItems = Nothing
    End If

    Return Me.LoadedItems

  End Function

  Private Sub LoadWithReader(dataReader As SqlDataReader)

    ' A Static local is created once per instance. The lambda reads the CancellationToken
    ' property on every call, so a token set after the first load is still seen.
    Static isCancellationRequested As Func(Of Boolean) = Function() CancellationToken.HasValue AndAlso CancellationToken.Value.IsCancellationRequested

    Dim tidiedColumns As List(Of SqlLoadBuilderColumn) = m_Columns.Where(Function(c) c.IncludeColumnInLoad).ToList

    tidiedColumns.ForEach(Sub(_Column)
                            _Column.InitialiseOrdinal(dataReader)
                          End Sub)

    If m_BusinessEntityConstructorFunctionColumn IsNot Nothing Then
      m_BusinessEntityConstructorFunctionColumn.InitialiseOrdinal(dataReader)
    End If

    ' This is PLINQ without AsOrdered, so LoadedItems does not keep the row order of the query.
    ' Constructor functions and load actions run on several threads at once.
    Dim dataReaderAsParallel As ParallelQuery(Of IDataRecord) = dataReader.OfType(Of IDataRecord).AsParallel

    If Me.CancellationToken IsNot Nothing Then
      ' With a token, ToList throws OperationCanceledException, which the empty Catch below
      ' absorbs. m_LoadedItems then keeps whatever it held before, which is Nothing on a first
      ' load.
      dataReaderAsParallel = dataReaderAsParallel.WithCancellation(CancellationToken.Value)
    End If

    Try

      Me.m_LoadedItems = dataReaderAsParallel.Select(
        Function(record As IDataRecord) As TBusinessEntity

          Dim businessEntity As TBusinessEntity = Nothing
          Dim primaryKeyValueFromDataBase As Object = Nothing

          If Me.BusinessEntityPrimaryKeyColumn IsNot Nothing Then
            primaryKeyValueFromDataBase = record.GetValue(Me.BusinessEntityPrimaryKeyColumn.Ordinal)
          End If

          If isCancellationRequested.Invoke Then
            Return Nothing
          End If

          ' A key already in the lookup dictionary reuses the held entity instead of
          ' constructing one. primaryKeyValueFromDataBase is Nothing only when no primary key
          ' column is set, because a SQL NULL arrives as DBNull.Value.
          If BusinessEntityLookupDictionary IsNot Nothing AndAlso BusinessEntityLookupDictionary.Contains(primaryKeyValueFromDataBase) Then
            businessEntity = CType(BusinessEntityLookupDictionary(primaryKeyValueFromDataBase), TBusinessEntity)
          ElseIf Me.ReloadPersistenceCollection Is Nothing Or primaryKeyValueFromDataBase Is Nothing Then
            businessEntity = GetNewBusinessEntity(record)
          ElseIf Not Me.ReloadPersistenceCollection.DeletedObjects.Any(Function(be) Me.BusinessEntityPrimaryKeyColumn.GetPropertyGetFunction.Invoke(be).Equals(primaryKeyValueFromDataBase)) Then
            businessEntity = GetNewBusinessEntity(record)
          End If

          ' Rows cut short by cancellation, or matching a deleted object, return Nothing and are
          ' dropped by the Where after the Select.
          If isCancellationRequested.Invoke OrElse businessEntity Is Nothing Then
            Return Nothing
          End If

          Dim concreteTypeOfBusinessEntity As Type = businessEntity.GetType

          If BeginLoadEntity Then
            ' Entities in the Created state start a fresh load; any other state goes through
            ' BeginReloadEntity.
            If businessEntity.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
              businessEntity.BeginLoadEntity()
            Else
              businessEntity.BeginReloadEntity()
            End If
          End If

          ' A column applies only when the entity's concrete type is the column's entity type or
          ' derives from it. Columns registered for one subtype are therefore skipped for its
          ' siblings and its base.
          Dim columnsFilteredFurtherForLinkedLoadBuilders As IEnumerable(Of SqlLoadBuilderColumn) = tidiedColumns.Where(Function(c) concreteTypeOfBusinessEntity Is c.BusinessEntityType Or concreteTypeOfBusinessEntity.IsSubclassOf(c.BusinessEntityType))

          If businessEntity.IsReloading Then
            ' During a reload, only properties whose descriptor has ReloadWhenLoading set are
            ' overwritten.
            columnsFilteredFurtherForLinkedLoadBuilders = columnsFilteredFurtherForLinkedLoadBuilders.Where(Function(c) c.PropertyDescriptor.ReloadWhenLoading)
          End If

          If isCancellationRequested.Invoke Then
            Return Nothing
          End If

          For Each column In columnsFilteredFurtherForLinkedLoadBuilders
            Dim valueFromDatabase As Object = record.GetValue(column.Ordinal)
            If valueFromDatabase Is DBNull.Value Then
              valueFromDatabase = Nothing
            End If
            ' DBNull is turned into Nothing before the load actions run. Their CType then yields
            ' the default for value types, such as 0 for Integer, and Nothing for nullable
            ' types.
            column.LoadActions.ForEach(Sub(loadAction) loadAction.Invoke(businessEntity, valueFromDatabase))
          Next

          Return businessEntity

        End Function).Where(Function(businessEntity) businessEntity IsNot Nothing).ToList

    Catch cc As OperationCanceledException

    End Try

    ' This reconciliation reads the IsLoading and IsReloading flags set during the row pass, so
    ' it stays ahead of the EndLoadEntity pass at the end of the method.
    If Me.ReloadPersistenceCollection IsNot Nothing Then

      Dim remberRaiseListChangedEventsState = Me.ReloadPersistenceCollection.RaiseListChangedEvents

      ' List change events are held back while entities are added and removed, then the previous
      ' setting is restored. ResetBindings at the end raises a single reset instead.
      Me.ReloadPersistenceCollection.RaiseListChangedEvents = False

      'Add any unknown (ie. NOT WASRELOADING) new business entities loaded from the database into the persistence collection!
      For Each entity In Me.LoadedItems.Where(Function(b) b.IsLoading)
        Me.ReloadPersistenceCollection.AddFromDataBase(entity)
      Next

      'If an entity is not loaded, then clearly that entity should not be considered as existing anymore!
      'Remove all trace of entities that are neither loaded, created for add or in the middle of reload!
      For Each entity In (From b As TBusinessEntity In Me.ReloadPersistenceCollection
                          Where Not (b.IsLoading Or b.IsReloading Or b.PersistenceState = IPersistenceState.PersistenceStateEnum.Created)).ToList
        ' Held entities that no row touched and that are not Created are dropped from both the
        ' list and DeletedObjects. This is why validation refuses a reload with any filter.
        Me.ReloadPersistenceCollection.Remove(entity)
        Me.ReloadPersistenceCollection.DeletedObjects.Remove(entity)
      Next

      Me.ReloadPersistenceCollection.RaiseListChangedEvents = remberRaiseListChangedEventsState

    End If

    ' Each linked builder consumes the next result set in the order it was added. This matches
    ' the order its statement was appended after ";" in GetSqlCommandText. Those two lists must
    ' stay aligned, or a builder reads another builder's rows.
    If m_LoadBuilderInvokeLoadActions IsNot Nothing Then

      For Each a In m_LoadBuilderInvokeLoadActions
        If Not isCancellationRequested.Invoke Then
          ' NextResult moves off the current result set before the linked builder reads. Once
          ' cancelled, later builders are skipped and their result sets are left unread.
          dataReader.NextResult()
          a.Invoke(dataReader)
        End If
      Next

    End If

    'Remove any orphaned entities from the reload list.
    If isCancellationRequested.Invoke AndAlso Me.ReloadPersistenceCollection IsNot Nothing Then

      Dim remberRaiseListChangedEventsState = Me.ReloadPersistenceCollection.RaiseListChangedEvents
      Me.ReloadPersistenceCollection.RaiseListChangedEvents = False
      ReloadPersistenceCollection.ToList.ForEach(Sub(entity)
                                                   If entity.IsLoading Then ReloadPersistenceCollection.Remove(entity)
                                                 End Sub)
      Me.ReloadPersistenceCollection.RaiseListChangedEvents = remberRaiseListChangedEventsState
    End If

    If Me.LoadedItems IsNot Nothing And EndLoadEntity Then
      Parallel.ForEach(Me.LoadedItems, Sub(businessEntity)
                                         businessEntity.EndLoadEntity()
                                       End Sub)
    End If

    If Me.ReloadPersistenceCollection IsNot Nothing Then
      Me.ReloadPersistenceCollection.ResetBindings()
    End If

  End Sub

  ''' <summary>
  ''' Defines how the SqlDataReader provided values relate to their corresponding property in the associated business entity.
  ''' </summary>
  Public Function AddProperty(Of TEntity As TBusinessEntity, TDatabaseValue)(lambda As Expression(Of Action(Of TEntity, TDatabaseValue))) As SqlLoadBuilderColumn
    Return AddColumn(Of TEntity, TDatabaseValue)(GetPropertyDescriptorFromActionLambda(Of TDatabaseValue, TEntity)(lambda), lambda.Compile)
  End Function

  ''' <summary>
  ''' Defines how the SqlDataReader provided values relate to their corresponding property in the associated business entity.
  ''' </summary>
  ''' <remarks>This type is now obsolete, please use AddColumn instead.</remarks>
  <Obsolete("Use AddColumn instead.")>
  Public Function AddMethod(Of TEntity As TBusinessEntity, TDatabaseValue)(actionLambda As Action(Of TEntity, TDatabaseValue), propertyDescriptor As BusinessEntityPropertyDescriptor) As SqlLoadBuilderColumn
    Return AddColumn(Of TEntity, TDatabaseValue)(propertyDescriptor, actionLambda)
  End Function

  ''' <summary>
  ''' Currently Uses Expression.  This will be slow, and when using a lot, will degrade performance!  Future releases will reduce and eventually remove use of this function.
  ''' </summary>
  Private Shared PropertyDescriptorInternalFunction As Func(Of Type, String, BusinessEntityPropertyDescriptor)

  Private Shared Function GetPropertyDescriptorFromActionLambda(Of TPropertyType, TEntity As TBusinessEntity)(lambda As Expression(Of Action(Of TEntity, TPropertyType))) As BusinessEntityPropertyDescriptor

    Dim actionLambda As LambdaExpression = lambda
    Dim tbeProperty As PropertyInfo = Nothing
    Dim tbeTypeInProperty As Type = lambda.Parameters.First.Type

    'If the action is tested for property value then we need to use a different pathway through the LambdaExpression.
    If TypeOf (lambda.Body) Is InvocationExpression Then
      ' When the action lambda wraps a call to another lambda, the inner lambda holds the member
      ' access to inspect.
      actionLambda = DirectCast(DirectCast(lambda.Body, InvocationExpression).Expression, LambdaExpression)
    End If

    Dim methodExpression As MethodCallExpression = DirectCast(actionLambda.Body, MethodCallExpression)

    ' Two lambda shapes are recognised. One is a call on a dictionary-like object whose last
    ' argument names the property; the other is a property setter call whose method name starts
    ' with "set_".
    If methodExpression.Object.Type.GetInterface(GetType(IDictionary).FullName) IsNot Nothing Then
      Dim propertyExpression As MemberExpression = DirectCast(methodExpression.Arguments.Last, MemberExpression)
      tbeProperty = tbeTypeInProperty.GetProperty(propertyExpression.Member.Name)
    Else
      'assuming a mutator function.
      tbeProperty = tbeTypeInProperty.GetProperty(methodExpression.Method.Name.Replace("set_", String.Empty))
    End If

    ' The compiled call into the non-public descriptor lookup is built once and cached in a
    ' Shared field, one per closed generic type.
    If PropertyDescriptorInternalFunction Is Nothing Then
      Dim typeExpression As ParameterExpression = Expression.Parameter(GetType(Type))
      Dim propertyNameExpression As ParameterExpression = Expression.Parameter(GetType(String))
      PropertyDescriptorInternalFunction = Expression.Lambda(Of Func(Of Type, String, BusinessEntityPropertyDescriptor)) _
                                           (
                                             Expression.Call(
                                               GetType(BusinessEntityPropertyDescriptor).GetMethod("GetPropertyDescriptorFromTypeAndPropertyName", BindingFlags.Public Or BindingFlags.Static),
                                               typeExpression,
                                               propertyNameExpression),
                                             {typeExpression, propertyNameExpression}
                                           ).Compile()
    End If

    Return PropertyDescriptorInternalFunction.Invoke(tbeTypeInProperty, tbeProperty.Name)

  End Function

  Public Class SqlLoadBuilderColumn

    Private m_PropertyDescriptor As BusinessEntityPropertyDescriptor
    Private ReadOnly m_PropertyLoadActions As New List(Of Action(Of TBusinessEntity, Object))
    Private m_PropertyGetFunction As Func(Of TBusinessEntity, Object)
    Private m_BusinessEntityType As Type
    Private m_Ordinal As Integer
    Private m_IncludeColumnInLoad As Boolean

    Private Sub New()
    End Sub

    Public ReadOnly Property PropertyDescriptor As BusinessEntityPropertyDescriptor
      Get
        Return m_PropertyDescriptor
      End Get
    End Property

    Public ReadOnly Property IncludeColumnInLoad As Boolean
      Get
        Return m_IncludeColumnInLoad
      End Get
    End Property

    Public ReadOnly Property ColumnName As String
      Get
        ' Brackets let reserved words and names with spaces serve as column names.
        Return "[" & m_PropertyDescriptor.DatabaseColumnName & "]"
      End Get
    End Property

    ''' <summary>
    ''' Defines how the SqlDataReader provided values relate to their corresponding property in the associated business entity.
    ''' </summary>
    Public ReadOnly Property LoadActions As List(Of Action(Of TBusinessEntity, Object))
      Get
        Return m_PropertyLoadActions
      End Get
    End Property

    Public ReadOnly Property BusinessEntityType As Type
      Get
        Return m_BusinessEntityType
      End Get
    End Property

    Public ReadOnly Property Ordinal As Integer
      Get
        Return m_Ordinal
      End Get
    End Property

    Public Sub AddLoadAction(Of TEntity As TBusinessEntity, TDatabasePropertyType)(loadAction As Action(Of TEntity, TDatabasePropertyType))
      m_PropertyLoadActions.Add(Sub(tbe As TBusinessEntity, ValueFromDatabase As Object)
                                  loadAction.Invoke(CType(tbe, TEntity), CType(ValueFromDatabase, TDatabasePropertyType))
                                End Sub)
    End Sub


    Public Function GetPropertyGetFunction() As Func(Of TBusinessEntity, Object)

      ' The getter is compiled once per column and cached. It reads the property or field named
      ' by the descriptor.
      If m_PropertyGetFunction Is Nothing Then
        Dim entityParameterExpression As ParameterExpression = Expression.Parameter(GetType(TBusinessEntity))
        Dim propertyExpression As UnaryExpression = Expression.Convert(Expression.PropertyOrField(entityParameterExpression, PropertyDescriptor.Name), GetType(Object))
        m_PropertyGetFunction = Expression.Lambda(Of Func(Of TBusinessEntity, Object))(propertyExpression, {entityParameterExpression}).Compile
      End If

      Return m_PropertyGetFunction

    End Function

    Public Property OnlyLoadOnce As Boolean

    Public Property ColumnAlias As String

    Public Property TableAlias As String

    Public Sub InitialiseOrdinal(dataRecord As IDataRecord)

      ' The ordinal is looked up by the alias when one is set, otherwise by the bare column
      ' name. GetOrdinal throws IndexOutOfRangeException when the name is absent from the
      ' result.
      If String.IsNullOrEmpty(Me.ColumnAlias) Then
        m_Ordinal = dataRecord.GetOrdinal(Me.PropertyDescriptor.DatabaseColumnName)
      Else
        m_Ordinal = dataRecord.GetOrdinal(Me.ColumnAlias)
      End If

    End Sub

    Public Sub Discard()

      m_BusinessEntityType = Nothing
      m_PropertyDescriptor = Nothing
      m_PropertyLoadActions.Clear()
      Me.TableAlias = Nothing

    End Sub

    Public Shared Function GetInstance(Of TEntity As TBusinessEntity, TDatabasePropertyType)(action As Action(Of TEntity, TDatabasePropertyType), propertyDescriptor As BusinessEntityPropertyDescriptor) As SqlLoadBuilderColumn

      Dim entityType As Type = GetType(TEntity)
      Dim column As New SqlLoadBuilderColumn()
      column.AddLoadAction(Of TEntity, TDatabasePropertyType)(action)
      column.m_PropertyDescriptor = propertyDescriptor
      column.m_BusinessEntityType = GetType(TEntity)
      ' Columns whose property is not used for persistence in the entity type are left out of
      ' both the SELECT list and the row load.
      column.m_IncludeColumnInLoad = Not GetType(BusinessEntityBase).IsAssignableFrom(entityType) OrElse BusinessEntityBase.IsPropertyUsedInClass(entityType, propertyDescriptor, BusinessEntityBase.IsPropertyUsedIntentEnum.Persistence)

      Return column

    End Function

  End Class

End Class
