' Builds one SQL batch that selects rows for a business entity type and maps each row to an entity
' through a key-based entity factory and registered column actions. Further builders can be
' chained, and their queries run in the same batch. Load validates the connection and every linked
' builder, then composes the text: pre-load queries, CTEs, SELECT, FROM, WHERE, and then each
' linked query after a semicolon. It collects the parameters in the same order and reads the first
' result set in parallel. Each linked builder then reads the next result set in the order it was
' linked, so the text, the parameters and the reader actions must stay aligned. An optional
' cancellation token is passed down to linked builders and decides whether the loaded entities are
' cancelled or ended and whether Load returns Nothing.
Imports System.Data.SqlClient
Imports System.Threading

''' <summary>
''' Exposes the builder operations without the entity type parameter, so code that does not know a
''' builder's entity type can still handle it; the derived class implements each member by
''' delegating to its private counterpart.
''' </summary>
Public MustInherit Class LinkableSqlLoadBuilderWithDataContext

    Protected Friend MustOverride Function GetSqlCommandTextForNewSqlLoadBuilderLink() As String
    Protected Friend MustOverride Function GetSqlCommandParametersForNewSqlLoadBuilderLink() As List(Of SqlParameter)
    Protected Friend MustOverride Sub SetEndLoadData(ByVal value As Boolean)
    Protected Friend MustOverride Sub SetCancellationToken(ByVal value As CancellationToken?)
    Protected Friend MustOverride Sub ValidateSelfAndLinkedLoadBuildersForNewSqlLoadBuilderLink()
    Protected Friend MustOverride Sub LoadWithReaderForNewSqlLoadBuilderLink(ByVal dataReader As SqlDataReader)

End Class

Public Class SqlLoadBuilderWithContext(Of TBusinessEntity As BusinessEntityBase) : Inherits LinkableSqlLoadBuilderWithDataContext

#Region "Properties"

    Public Property DatabaseTable As String
    ''' <summary>
    ''' Used in the FROM clause and as the prefix of every selected column that has no TableAlias of
    ''' its own, so join text and WHERE text should refer to the main table by this alias.
    ''' </summary>
    Public Property DatabaseTableAlias As String = "t"
    ''' <summary>
    ''' Appended verbatim after the table alias in the FROM clause; a blank or whitespace-only value
    ''' adds nothing.
    ''' </summary>
    Public Property DatabaseTableJoinQuery As String
    ''' <summary>
    ''' Nothing keeps the SqlCommand's own timeout; a value is passed through as CommandTimeout in
    ''' seconds.
    ''' </summary>
    Public Property CommandTimeout As Integer?

    ''' <summary>
    ''' Created on first read, so merely reading this property makes Load emit the parsed clause and
    ''' its parameters; assigning Nothing drops it until the next read recreates it.
    ''' </summary>
    Public Property WhereBuilder As SqlWhereBuilder
        Get
            If m_WhereBuilder Is Nothing Then
                m_WhereBuilder = New SqlWhereBuilder()
            End If
            Return m_WhereBuilder
        End Get
        Set(ByVal value As SqlWhereBuilder)
            m_WhereBuilder = value
        End Set
    End Property
    ''' <summary>
    ''' Created lazily like WhereBuilder; once it exists, its queries are written first in the
    ''' batch, separated by semicolons, and its parameters also come first.
    ''' </summary>
    Public ReadOnly Property PreLoadQueryBuilder As SqlQueryBuilder
        Get
            If m_PreLoadQueryBuilder Is Nothing Then
                m_PreLoadQueryBuilder = New SqlQueryBuilder()
            End If
            Return m_PreLoadQueryBuilder
        End Get
    End Property
    ''' <summary>
    ''' Once it exists, its queries follow "WITH " separated by commas, ahead of the main SELECT, so
    ''' the FROM or join text can refer to them.
    ''' </summary>
    Public ReadOnly Property CommonTableEntityQueryBuilder As SqlQueryBuilder
        Get
            If m_CteQueryBuilder Is Nothing Then
                m_CteQueryBuilder = New SqlQueryBuilder()
            End If
            Return m_CteQueryBuilder
        End Get
    End Property
    ''' <summary>
    ''' When True, each entity gets BeginLoadEntity or BeginReloadEntity before its columns are
    ''' populated.
    ''' </summary>
    Public Property BeginLoadEntity As Boolean = True
    ''' <summary>
    ''' Only consulted after a cancelled load: True makes Load call CancelLoadEntity on every loaded
    ''' entity, while False lets the EndLoadData branch run instead. AddLoadBuilder sets it on both
    ''' ends of a link.
    ''' </summary>
    Public Property CancelLoadData As Boolean
    ''' <summary>
    ''' When True, and the cancel branch did not apply, Load calls EndLoadEntity on every entity it
    ''' loaded.
    ''' </summary>
    Public Property EndLoadData As Boolean = True
    ''' <summary>
    ''' Nothing means the load can't be cancelled; linked builders receive this value just before
    ''' they read.
    ''' </summary>
    Public Property CancellationToken As CancellationToken?

    ''' <summary>
    ''' Columns are matched by property descriptor instance and value type; AddColumn merges further
    ''' actions into a matching entry instead of selecting the column twice.
    ''' </summary>
    Private ReadOnly m_Columns As New List(Of SqlLoadBuilderColumn(Of TBusinessEntity))
    ''' <summary>
    ''' Must be set before Load, because its columns start the SELECT list and it supplies the
    ''' entity for each record.
    ''' </summary>
    Private m_EntityFactory As LoadBuilderEntityFactory(Of TBusinessEntity)
    ''' <summary>
    ''' The four lists are created together by AddLoadBuilder and grow in step, so entry i of each
    ''' belongs to the i-th linked builder; Nothing means no builders are linked.
    ''' </summary>
    Private m_LoadBuilderGetQueryFunctions As List(Of Func(Of String))
    Private m_LoadBuilderGetCommandParametersFunctions As List(Of Func(Of List(Of SqlParameter)))
    Private m_LoadBuilderValidateActions As List(Of Action)
    Private m_LoadBuilderInvokeLoadActions As List(Of Action(Of SqlDataReader))
    Private m_WhereBuilder As SqlWhereBuilder
    Private m_PreLoadQueryBuilder As SqlQueryBuilder
    Private m_CteQueryBuilder As SqlQueryBuilder

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Creates a factory keyed on one column, installs it as the current factory and returns it for
    ''' further setup; useDataContext decides whether newly created entities are registered with
    ''' DataContext after loading.
    ''' </summary>
    Public Function GetAndSetEntityFactory(Of TKey)(ByVal getNewEntityFunction As Func(Of TBusinessEntity), Optional ByVal useDataContext As Boolean = True) As LoadBuilderEntityFactory(Of DataKey(Of TKey), TBusinessEntity)
        Return SetEntityFactory(Of DataKey(Of TKey))(getNewEntityFunction, useDataContext)
    End Function

    ''' <summary>
    ''' Same as the single-key overload, but with a two-part key.
    ''' </summary>
    Public Function GetAndSetEntityFactory(Of TKey1, TKey2)(ByVal getNewEntityFunction As Func(Of TBusinessEntity), Optional ByVal useDataContext As Boolean = True) As LoadBuilderEntityFactory(Of DataKey(Of TKey1, TKey2), TBusinessEntity)
        Return SetEntityFactory(Of DataKey(Of TKey1, TKey2))(getNewEntityFunction, useDataContext)
    End Function

    Public Function GetAndSetEntityFactory(Of TKey1, TKey2, TKey3)(ByVal getNewEntityFunction As Func(Of TBusinessEntity), Optional ByVal useDataContext As Boolean = True) As LoadBuilderEntityFactory(Of DataKey(Of TKey1, TKey2, TKey3), TBusinessEntity)
        Return SetEntityFactory(Of DataKey(Of TKey1, TKey2, TKey3))(getNewEntityFunction, useDataContext)
    End Function

    Private Function SetEntityFactory(Of TDataKey As {New, DataKey})(ByVal getNewEntityFunction As Func(Of TBusinessEntity), ByVal useDataContext As Boolean) As LoadBuilderEntityFactory(Of TDataKey, TBusinessEntity)
        Dim entityFactory As New LoadBuilderEntityFactory(Of TDataKey, TBusinessEntity)() With {
            .GetNewEntityFunction = getNewEntityFunction,
            .UseDataContext = useDataContext
        }
        SetEntityFactory(entityFactory)
        Return entityFactory
    End Function

    ''' <summary>
    ''' Replaces any earlier factory; the last one set before Load is the one used.
    ''' </summary>
    Public Sub SetEntityFactory(ByVal entityFactory As LoadBuilderEntityFactory(Of TBusinessEntity))
        m_EntityFactory = entityFactory
    End Sub

    ''' <summary>
    ''' Looks for a column with the same descriptor instance and the same TDatabaseValue. For
    ''' example, two calls for one descriptor with Integer share a single column whose LoadActions
    ''' holds both actions, so the value is selected once and both actions run; a call with Long for
    ''' that descriptor adds a separate column.
    ''' </summary>
    Public Function AddColumn(Of TDatabaseValue)(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal action As Action(Of TBusinessEntity, TDatabaseValue)) As SqlLoadBuilderColumn(Of TBusinessEntity, TDatabaseValue)
        Dim loadBuilderColumn As SqlLoadBuilderColumn(Of TBusinessEntity, TDatabaseValue) = m_Columns.OfType(Of SqlLoadBuilderColumn(Of TBusinessEntity, TDatabaseValue))().FirstOrDefault(Function(c) c.PropertyDescriptor Is propertyDescriptor)
        If loadBuilderColumn Is Nothing Then
            loadBuilderColumn = SqlLoadBuilderColumn(Of TBusinessEntity, TDatabaseValue).GetInstance(propertyDescriptor, action)
            m_Columns.Add(loadBuilderColumn)
        Else
            loadBuilderColumn.LoadActions.Add(action)
        End If
        Return loadBuilderColumn
    End Function

    ''' <summary>
    ''' Wraps the action so it runs only for entities of TInheritingBusinessEntity; for other
    ''' entities the column is still read but the action is skipped, which lets one builder load a
    ''' mixed set of subtypes.
    ''' </summary>
    Public Function AddColumn(Of TDatabaseValue, TInheritingBusinessEntity As TBusinessEntity)(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal action As Action(Of TInheritingBusinessEntity, TDatabaseValue)) As SqlLoadBuilderColumn(Of TBusinessEntity, TDatabaseValue)
        Return AddColumn(Of TDatabaseValue)(propertyDescriptor, Sub(be As TBusinessEntity, v As TDatabaseValue)
                                                                    Dim entity As TInheritingBusinessEntity = TryCast(be, TInheritingBusinessEntity)
                                                                    If entity IsNot Nothing Then
                                                                        action.Invoke(entity, v)
                                                                    End If
                                                                End Sub)
    End Function

    ''' <summary>
    ''' Converts a non-null value with ToLocalTime before handing it on; a value whose Kind is
    ''' Unspecified is treated as UTC, so 12:00 becomes 14:00 on a machine at UTC+2, and Nothing
    ''' passes through unchanged.
    ''' </summary>
    Public Function AddUtcDateColumn(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal action As Action(Of TBusinessEntity, DateTime?)) As SqlLoadBuilderColumn
        Return AddColumn(Of DateTime?, TBusinessEntity)(propertyDescriptor, Sub(entity As TBusinessEntity, valueFromDatabase As DateTime?)
                                                                                Dim valueLocal As DateTime? = Nothing
                                                                                If valueFromDatabase IsNot Nothing Then
                                                                                    valueLocal = valueFromDatabase.Value.ToLocalTime()
                                                                                End If
                                                                                action.Invoke(entity, valueLocal)
                                                                            End Sub)
    End Function

    ''' <summary>
    ''' Links another builder whose query is appended to this batch and whose rows come from a later
    ''' result set. The four delegates are added together so their order stays aligned, and a linked
    ''' builder's own links nest depth-first in both the text and the reading.
    ''' </summary>
    Public Function AddLoadBuilder(Of TEntity As BusinessEntityBase)(ByVal loadBuilder As SqlLoadBuilderWithContext(Of TEntity)) As SqlLoadBuilderWithContext(Of TEntity)
        If m_LoadBuilderGetQueryFunctions Is Nothing Then
            m_LoadBuilderGetQueryFunctions = New List(Of Func(Of String))()
        End If
        If m_LoadBuilderGetCommandParametersFunctions Is Nothing Then
            m_LoadBuilderGetCommandParametersFunctions = New List(Of Func(Of List(Of SqlParameter)))()
        End If
        If m_LoadBuilderInvokeLoadActions Is Nothing Then
            m_LoadBuilderInvokeLoadActions = New List(Of Action(Of SqlDataReader))()
        End If
        If m_LoadBuilderValidateActions Is Nothing Then
            m_LoadBuilderValidateActions = New List(Of Action)()
        End If

        m_LoadBuilderGetQueryFunctions.Add(Function() loadBuilder.GetSqlCommandText())
        m_LoadBuilderGetCommandParametersFunctions.Add(Function() loadBuilder.GetSqlCommandParameters())
        m_LoadBuilderValidateActions.Add(Sub() loadBuilder.ValidateSelfAndLinkedLoadBuilders())
        ' The token is copied when the reader reaches this builder, not at link time, so a token
        ' set on this builder after linking still reaches the linked one.
        m_LoadBuilderInvokeLoadActions.Add(Sub(dataReader As SqlDataReader)
                                               loadBuilder.CancellationToken = Me.CancellationToken
                                               loadBuilder.LoadWithReader(dataReader)
                                           End Sub)
        ' Marks both builders to cancel their entities on a cancelled load, and stops the linked
        ' builder from ending its entities if its own Load is called.
        Me.CancelLoadData = True
        loadBuilder.CancelLoadData = True
        loadBuilder.EndLoadData = False
        Return loadBuilder
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Builds the batch in this order: pre-load queries, the optional WITH block, SELECT, FROM,
    ''' WHERE, then each linked builder's complete text after a semicolon line. The linked order
    ''' must match m_LoadBuilderInvokeLoadActions so that each NextResult lands on the right
    ''' builder.
    ''' </summary>
    Private Function GetSqlCommandText() As String
        Dim commandBuilder As New Text.StringBuilder(256)

        ' Tests the field rather than the property, so an untouched builder is not created just to
        ' append nothing.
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
            For Each q In m_LoadBuilderGetQueryFunctions
                ' Each linked text already contains that builder's own linked queries, so a chain
                ' of links flattens into consecutive statements.
                commandBuilder.AppendLine(";").AppendLine(q.Invoke())
            Next
        End If

        Return commandBuilder.ToString()
    End Function

    ''' <summary>
    ''' Lists the factory's columns first, then this builder's columns, keeping only those with
    ''' IncludeColumnInLoad. For example, alias "t", key column Id and a Name column aliased N give
    ''' "SELECT t.[Id], t.[Name] AS N " followed by a line break.
    ''' </summary>
    Private Sub AppendSelectSqlCommandText(ByVal commandBuilder As Text.StringBuilder)
        commandBuilder.Append("SELECT ")

        Dim selectColumns As New List(Of SqlLoadBuilderColumn)()
        selectColumns.AddRange(m_EntityFactory.GetEntityFactoryColumns())
        selectColumns.AddRange(m_Columns)
        selectColumns = selectColumns.Where(Function(c) c.IncludeColumnInLoad).ToList()

        For Each selectColumn In selectColumns
            ' A column's own TableAlias, when set, points it at a joined table instead of the main
            ' alias.
            commandBuilder.Append(If(String.IsNullOrEmpty(selectColumn.TableAlias), Me.DatabaseTableAlias, selectColumn.TableAlias)).
                           Append(".[").Append(selectColumn.PropertyDescriptor.DatabaseColumnName).Append("]")

            If Not String.IsNullOrEmpty(selectColumn.ColumnAlias) Then
                commandBuilder.Append(" AS ").Append(selectColumn.ColumnAlias)
            End If
            ' Compares by reference with the last filtered column, writing a space instead of a
            ' comma after it.
            commandBuilder.Append(If(selectColumn Is selectColumns.Last, " ", ", "))
        Next
        commandBuilder.AppendLine()
    End Sub

    ''' <summary>
    ''' With table "Orders", alias "t" and join text "JOIN Lines l ON l.OrderId = t.Id", this writes
    ''' "FROM Orders t JOIN Lines l ON l.OrderId = t.Id".
    ''' </summary>
    Private Sub AppendFromSqlCommandText(ByVal commandBuilder As Text.StringBuilder)
        commandBuilder.Append("FROM ").Append(Me.DatabaseTable).Append(" ").Append(Me.DatabaseTableAlias)
        If Not String.IsNullOrWhiteSpace(DatabaseTableJoinQuery) Then
            commandBuilder.Append(" ").Append(DatabaseTableJoinQuery)
        End If
        commandBuilder.AppendLine()
    End Sub

    ''' <summary>
    ''' Nothing is written unless the where builder was created; its Parse output goes in as its own
    ''' line.
    ''' </summary>
    Private Sub AppendWhereSqlCommandText(ByVal commandBuilder As Text.StringBuilder)
        If m_WhereBuilder IsNot Nothing Then
            commandBuilder.AppendLine(WhereBuilder.Parse())
        End If
    End Sub

    ''' <summary>
    ''' Collects parameters in the same order the text was built, including every linked builder's
    ''' parameters, because they all go into the one SqlCommand that runs the batch.
    ''' </summary>
    Private Function GetSqlCommandParameters() As List(Of SqlParameter)
        Dim queryParameters As New List(Of SqlParameter)()
        If m_PreLoadQueryBuilder IsNot Nothing Then
            queryParameters.AddRange(PreLoadQueryBuilder.GetQueryParameters())
        End If
        If m_CteQueryBuilder IsNot Nothing Then
            queryParameters.AddRange(CommonTableEntityQueryBuilder.GetQueryParameters())
        End If

        If m_WhereBuilder IsNot Nothing Then
            queryParameters.AddRange(m_WhereBuilder.GetWhereParameters())
        End If

        If m_LoadBuilderGetCommandParametersFunctions IsNot Nothing Then
            m_LoadBuilderGetCommandParametersFunctions.ForEach(Sub(p)
                                                                   queryParameters.AddRange(p.Invoke())
                                                               End Sub)
        End If
        Return queryParameters
    End Function

    ''' <summary>
    ''' Throws on a blank DatabaseTable, then validates each linked builder recursively in link
    ''' order, so a bad link fails before any command is sent.
    ''' </summary>
    Private Sub ValidateSelfAndLinkedLoadBuilders()
        If [String].IsNullOrWhiteSpace(Me.DatabaseTable) Then
            Throw New Exception("Load Builder's Database Table cannot be empty.")
        End If

        If m_LoadBuilderValidateActions IsNot Nothing Then
            m_LoadBuilderValidateActions.ForEach(Sub(validateAction) validateAction.Invoke())
        End If
    End Sub

    ''' <summary>
    ''' Without a token, the load is never treated as cancelled.
    ''' </summary>
    Private Function IsLoadTokenCancelled() As Boolean
        Return If(Me.CancellationToken Is Nothing, False, Me.CancellationToken.Value.IsCancellationRequested)
    End Function

#End Region

#Region "Private Friend Methods (called by this class or linked SqlLoadBuilders)"

    ''' <summary>
    ''' Each override forwards to the private member with the same purpose, so a builder reached
    ''' through the base type behaves exactly as one called directly.
    ''' </summary>
    Protected Friend Overrides Function GetSqlCommandTextForNewSqlLoadBuilderLink() As String
        Return GetSqlCommandText()
    End Function

    Protected Friend Overrides Function GetSqlCommandParametersForNewSqlLoadBuilderLink() As List(Of SqlParameter)
        Return GetSqlCommandParameters()
    End Function

    Protected Friend Overrides Sub SetCancellationToken(ByVal value As CancellationToken?)
        Me.CancellationToken = value
    End Sub

    Protected Friend Overrides Sub SetEndLoadData(ByVal value As Boolean)
        Me.EndLoadData = value
    End Sub

    Protected Friend Overrides Sub ValidateSelfAndLinkedLoadBuildersForNewSqlLoadBuilderLink()
        ValidateSelfAndLinkedLoadBuilders()
    End Sub

    Protected Friend Overrides Sub LoadWithReaderForNewSqlLoadBuilderLink(ByVal dataReader As SqlDataReader)
        LoadWithReader(dataReader)
    End Sub

#End Region

#Region "Public Methods - Load"

    ''' <summary>
    ''' Requires an open connection; validation, text and parameters are all prepared before the
    ''' command runs, and the transaction, if given, is attached to the command.
    ''' </summary>
    Public Function Load(ByVal databaseConnection As SqlConnection, Optional ByVal databaseTransaction As SqlTransaction = Nothing) As List(Of TBusinessEntity)
        Dim entities As List(Of TBusinessEntity) = Nothing
        If databaseConnection Is Nothing Then
            Throw New Exception("Database Connection cannot be nothing.")
        End If
        If databaseConnection.State <> ConnectionState.Open Then
            Throw New Exception("Database connection must be open.")
        End If
        ValidateSelfAndLinkedLoadBuilders()

        Using command As New SqlCommand(GetSqlCommandText(), databaseConnection, databaseTransaction)
            ' Nothing leaves the command's default of 30 seconds.
            command.CommandTimeout = If(Me.CommandTimeout, command.CommandTimeout)
            GetSqlCommandParameters().ForEach(Sub(p) command.Parameters.Add(p))
            Try
                Using dataReader As SqlDataReader = command.ExecuteReader()
                    entities = LoadWithReader(dataReader)
                End Using
            Catch ex As SqlException
                ' Only SqlException is traced, with the full batch text, before being rethrown;
                ' other exceptions propagate without tracing.
                LogFile.EnterTrace("LoadBuilder.Load", command.CommandText)
                Throw ex
            Finally
                ' The builder keeps its parameters, so they are freed for the next Load.
                command.Parameters.Clear()
            End Try
        End Using
        ' And does not short-circuit, so both checks run; if the token is cancelled but
        ' CancelLoadData is False, the EndLoadData branch can still end the entities. The calls
        ' run in parallel, so CancelLoadEntity and EndLoadEntity must tolerate concurrent calls on
        ' different entities.
        If IsLoadTokenCancelled() And Me.CancelLoadData Then
            Parallel.ForEach(entities, Sub(businessEntity) businessEntity.CancelLoadEntity())
        ElseIf Me.EndLoadData Then
            Parallel.ForEach(entities, Sub(businessEntity) businessEntity.EndLoadEntity())
        End If

        ' A cancelled load returns Nothing even though the entities were already cancelled or
        ' ended above, so callers must handle a Nothing result.
        If Not IsLoadTokenCancelled() Then
            Return entities
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads the current result set into entities in parallel, then hands each following result set
    ''' to the linked builders in link order; Load calls it directly, and a parent builder calls it
    ''' through the linked delegates.
    ''' </summary>
    Private Function LoadWithReader(ByVal dataReader As SqlDataReader) As List(Of TBusinessEntity)
        ' PLINQ runs without AsOrdered, so the list order need not follow the row order. Records
        ' seen after cancellation become Nothing and are filtered out, and Distinct removes
        ' repeats when the factory returns the same instance for several records.
        Dim result As List(Of TBusinessEntity) =
             dataReader.OfType(Of IDataRecord)().AsParallel().Select(
                Function(record As IDataRecord) As TBusinessEntity
                    If IsLoadTokenCancelled() Then
                        Return Nothing
                    End If
                    Dim entity As TBusinessEntity = m_EntityFactory.GetEntity(record)
                    If Me.BeginLoadEntity Then
                        ' Several records may map to one entity on different threads, so the lock
                        ' and the IsLoading/IsReloading checks make the begin call happen once per
                        ' entity; Created entities are begun as loads, all others as reloads.
                        SyncLock entity
                            If entity.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
                                If Not entity.IsLoading Then entity.BeginLoadEntity()
                            Else
                                If Not entity.IsReloading Then entity.BeginReloadEntity()
                            End If
                        End SyncLock
                    End If
                    ' Cancellation is checked before each column; a cancelled entity is marked
                    ' with CancelLoadEntity and still returned with whatever columns were already
                    ' set.
                    For Each column In m_Columns.Where(Function(c) c.CanPopulateEntity(entity))
                        If IsLoadTokenCancelled() Then
                            entity.CancelLoadEntity()
                            Exit For
                        End If
                        column.PopulateEntityFromDataRecord(entity, record)
                    Next
                    ' Only entities still in the Created state are registered, and whatever
                    ' instance RegisterEntity returns is the one that ends up in the result.
                    If m_EntityFactory.UseDataContext And entity.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
                        entity = DataContext.RegisterEntity(entity)
                    End If
                    Return entity
                End Function).Where(Function(e) e IsNot Nothing).Distinct().ToList()

        ' NextResult advances to the next result set before each linked builder reads, matching
        ' the order in which their texts were appended. After cancellation, the remaining linked
        ' builders are skipped and their result sets are left unread, and the linked builders'
        ' entity lists are not part of this result.
        If m_LoadBuilderInvokeLoadActions IsNot Nothing Then
            For Each loadBuilderAction In m_LoadBuilderInvokeLoadActions
                If Not IsLoadTokenCancelled() Then
                    dataReader.NextResult()
                    loadBuilderAction.Invoke(dataReader)
                End If
            Next
        End If

        Return result
    End Function

#End Region

End Class
