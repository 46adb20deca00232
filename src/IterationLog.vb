' Persists one run of a logged process: start and end times, a trimmed description, an error flag,
' and the event collections that a subclass supplies for each event type. Subclasses call
' StartIteration and later FinishIteration. Until StartIteration or Load sets the times, reading
' IterationStart or IterationEnd throws. Saving goes through GetSaveBuilder for the log row, then
' SaveDependencies for each non-null event collection. End-save and cancel-save are passed on to
' those same collections. Shared methods load logs through a filter table and prune old logs
' together with their events.
Imports System.Text

Partial Public MustInherit Class IterationLog
   Inherits BusinessEntityBaseWithSavePattern

#Region " Database Table "

   ''' <summary>
   ''' Default table for storage of iteration log details
   ''' </summary>
   Public Const DEFAULT_ITERATION_LOG_DATABASE_TABLE As String = "IterationLog"

   ''' <summary> 
   ''' Schema name to be used for operational purposes 
   ''' </summary> 
   Public Const GATEWAY_SCHEMA As String = "dbo"

#End Region

#Region "Descriptors"

   ''' <summary>
   ''' Passed to the late-load helper as the connectivity used when event collections are loaded on
   ''' demand.
   ''' </summary>
   Protected MustOverride Function GetGatewayConnectivity() As ConnectivitySqlConnection

   ''' <summary>
   ''' The subclass hands in its event collections, one for each event type it logs.
   ''' </summary>
   Protected MustOverride Function GetLogEventCollections() As IEnumerable(Of IterationLogEventCollection)

   ''' <summary>
   ''' These descriptors give the column names used by the save builder, the load builder, the
   ''' hand-written delete SQL and the filter join.
   ''' </summary>
   Public Shared ReadOnly IDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of IterationLog, Long)(Function(l) l.ID)
   Public Shared ReadOnly IterationStartDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of IterationLog, DateTime)(Function(l) l.IterationStart)
   Public Shared ReadOnly IterationEndDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of IterationLog, DateTime)(Function(l) l.IterationEnd)
   Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of IterationLog, String)(Function(l) l.Description)
   Public Shared ReadOnly ErroneousIterationDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of IterationLog, Boolean)(Function(l) l.ErroneousIteration)

#End Region

   ''' <summary>
   ''' Only subclasses construct logs, and Load needs a subclass with a parameterless New.
   ''' </summary>
   Protected Sub New()
   End Sub

   ''' <summary>
   ''' Reads ID, so ID must already be resolvable, either from the identity fetched after insert or
   ''' from an initialised key, or this throws.
   ''' </summary>
   Protected Overrides Function GetNewDataKey() As DataKey
      Dim key As New DataKey(Of Long)()
      key.Element1 = key.GetNewElement(IDDescriptor, ID)
      Return key
   End Function

   Private m_ID As Long?
   <BusinessEntityPropertyDescriptor(SqlDbType.BigInt)>
   Public ReadOnly Property ID As Long
      <System.Diagnostics.DebuggerStepThrough()>
      Get
         ' ID is cached in m_ID. The post-insert identity query sets it directly; otherwise it is
         ' taken from the data key on first read.
         If Not m_ID.HasValue Then
            If Not IsDataKeyInitialised() Then
               Throw New InvalidOperationException(DATA_KEY_NOT_INITIALISED)
            End If
            m_ID = GetDataKey(Of Long)().Element1.Value
         End If
         Return m_ID.Value
      End Get
   End Property

   Private m_IterationStart As DateTime?
   <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="IterationStartUTC")>
   Public ReadOnly Property IterationStart As DateTime
      <System.Diagnostics.DebuggerStepThrough()>
      Get
         ' Value on an empty nullable throws InvalidOperationException, so this fails until
         ' StartIteration or Load has run.
         Return m_IterationStart.Value
      End Get
   End Property

   Private m_IterationEnd As DateTime?
   <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="IterationEndUTC")>
   Public ReadOnly Property IterationEnd As DateTime
      <System.Diagnostics.DebuggerStepThrough()>
      Get
         Return m_IterationEnd.Value
      End Get
   End Property

   Private m_Description As String
   <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823)>
   Public Property Description As String
      <System.Diagnostics.DebuggerStepThrough()>
      Get
         Return m_Description
      End Get
      Set(ByVal value As String)
         ' Only non-empty text is trimmed. The comparison runs after trimming, so assigning " abc
         ' " over "abc" raises no change. Load also goes through this setter.
         If Not String.IsNullOrEmpty(value) Then
            value = value.Trim()
         End If
         If Not String.Equals(value, m_Description) Then
            m_Description = value
            OnPropertyChanged(DescriptionDescriptor)
         End If
      End Set
   End Property

   Private m_ErroneousIteration As Boolean
   <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
   Public Property ErroneousIteration As Boolean
      <System.Diagnostics.DebuggerStepThrough()>
      Get
         Return m_ErroneousIteration
      End Get
      Set(ByVal value As Boolean)
         ' Change notification fires only on a real change; Load assigns through here too.
         If value <> m_ErroneousIteration Then
            m_ErroneousIteration = value
            OnPropertyChanged(ErroneousIterationDescriptor)
         End If
      End Set
   End Property

   ''' <summary>
   ''' Stops at the first non-null collection that reports erroneous entries. It neither reads nor
   ''' sets the ErroneousIteration flag.
   ''' </summary>
   Public ReadOnly Property AnyLogContainsErroneousEntry As Boolean
      Get
         For Each loggedEvents In GetLogEventCollections()
            If loggedEvents IsNot Nothing Then
               If loggedEvents.ContainsErroneousEntries Then
                  Return True
               End If
            End If
         Next
         Return False
      End Get
   End Property

   ''' <summary> 
   ''' Mark IterationStart to now and set IterationEnd to IterationStart. 
   ''' </summary>
   Public Sub StartIteration()
      ' Uses local time and writes the fields without raising change notification. End equals
      ' start, so a log saved before FinishIteration shows zero duration.
      m_IterationStart = DateTime.Now
      m_IterationEnd = IterationStart
   End Sub

   ''' <summary> 
   ''' Mark IterationEnd to now. 
   ''' </summary>
   Public Sub FinishIteration()
      m_IterationEnd = DateTime.Now
      ' Unlike StartIteration, this reports the end-time change to the base, passing the
      ' SuppressRaiseEvent behaviour.
      OnPropertyChanged(IterationEndDescriptor, BusinessEntityBase.PropertyChangeBehaviourEnum.SuppressRaiseEvent)
   End Sub

   ''' <summary> 
   ''' Handles any custom 'Cancel Save' processing required, 
   ''' clearing state values, resetting properties to their 
   ''' original values etc. 
   ''' </summary>
   Protected Overrides Sub CancelSaveEntityInternal()
      ' Collections are cancelled before the base, while EndSaveEntityInternal runs the base
      ' before the collections.
      For Each loggedEvents In GetLogEventCollections()
         If loggedEvents IsNot Nothing Then
            loggedEvents.CancelSaveEntities()
         End If
      Next
      MyBase.CancelSaveEntityInternal()
   End Sub

   ''' <summary>
   ''' Clears or resets the initial state values loaded as part of the entity.
   ''' These values are used for identifying changed state and for TwoTierConcurrency, 
   ''' and therefore should be cleared after updates.
   ''' This method is only called when updated values *are* saved to the database.
   ''' </summary>
   Protected Overrides Sub EndSaveEntityInternal()
      MyBase.EndSaveEntityInternal()
      For Each loggedEvents In GetLogEventCollections()
         If loggedEvents IsNot Nothing Then
            loggedEvents.EndSaveEntities()
         End If
      Next
   End Sub

   ''' <summary>
   ''' Fixed to the default table; Load and the shared delete methods take their table name
   ''' separately.
   ''' </summary>
   Protected Overrides ReadOnly Property DatabaseTableName() As String
      Get
         Return DEFAULT_ITERATION_LOG_DATABASE_TABLE
      End Get
   End Property

   ''' <summary>
   ''' Deletes every log whose start is at or before deleteBeforeDate (inclusive), and deletes those
   ''' logs' events first, in the same batch. The date is converted with ToUniversalTime, so a local
   ''' or unspecified Kind is shifted and a Utc Kind is left as is. Returns the count
   ''' ExecuteNonQuery gives for the whole batch.
   ''' </summary>
   Public Shared Function DeleteLogEntries(ByVal deleteBeforeDate As DateTime,
                                           ByVal sqlConn As SqlClient.SqlConnection,
                                           Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing,
                                           Optional ByVal tableName As String = DEFAULT_ITERATION_LOG_DATABASE_TABLE) As Integer

      Dim logEntriesRows As Integer
      Dim sql As New StringBuilder(512)
      sql.AppendLine("DELETE FROM <Schema>.<IterationLogEventTable>")
      sql.AppendLine("WHERE  <IterationLog> IN (SELECT <IterationLogID> FROM <Schema>.<IterationLogTable> WHERE <IterationStart> <= @<IterationStart>)")
      sql.AppendLine(";")
      sql.AppendLine("DELETE FROM <IterationLogTable>")
      sql.AppendLine("WHERE  <IterationStart> <= @<IterationStart>")
      ' Each placeholder ends in '>', so <IterationLog> does not match inside <IterationLogTable>
      ' or <IterationLogEventTable>. @<IterationStart> becomes @ plus the start column name, the
      ' parameter added from the same descriptor below.
      sql.Replace("<Schema>", GATEWAY_SCHEMA)
      ' The event table name is derived from the log table name, so a custom tableName also
      ' redirects the event delete.
      sql.Replace("<IterationLogEventTable>", IterationLogEvent.GetIterationLogEventDatabaseTableName(tableName))
      sql.Replace("<IterationLog>", IterationLogEvent.IterationLogDescriptor.DatabaseColumnName)
      sql.Replace("<IterationLogID>", IDDescriptor.DatabaseColumnName)
      sql.Replace("<IterationLogTable>", tableName)
      sql.Replace("<IterationStart>", IterationStartDescriptor.DatabaseColumnName)
      Using cmd As New SqlClient.SqlCommand(sql.ToString(), sqlConn, sqlTrans)
         cmd.CommandTimeout = 5 * 60 '5 minutes timeout (Large tables expected)
         cmd.Parameters.AddDescriptor(IterationStartDescriptor).Value = deleteBeforeDate.ToUniversalTime()
         logEntriesRows = cmd.ExecuteNonQuery()
      End Using
      Return logEntriesRows
   End Function

#Region " Delete Too Many Records "

   ''' <summary>
   ''' Delete all but the last X (most recent) entries.
   ''' CAUTION - could be slow over a large table.
   ''' </summary>
   Public Shared Function DeleteTooManyRecords(ByVal maxEntries As Integer,
                                               ByVal sqlConn As SqlClient.SqlConnection,
                                               Optional ByVal tableName As String = DEFAULT_ITERATION_LOG_DATABASE_TABLE) As Integer

      Dim logEntriesRows As Integer = 0
      Dim sql As New StringBuilder(256)
      With sql
         ' The logs are ranked newest first by ID and the ID at rank @MaxEntries is the oldest
         ' one kept; the older logs go. When fewer logs exist than @MaxEntries, @ID stays NULL and
         ' nothing is deleted.
         .AppendLine("DECLARE @ID AS BigInt")
         ' Example: IDs 1 to 10 with @MaxEntries 3 gives RowNum 3 at ID 8, so IDs 1 to 7 and their
         ' events go and 8 to 10 stay. A @MaxEntries of zero or less matches no row, so nothing is
         ' deleted. Pruning relies on higher IDs being newer.
         .AppendLine("SELECT @ID = <Log ID> FROM")
         .AppendLine("(SELECT ROW_NUMBER() OVER (ORDER BY <Log ID> DESC) AS RowNum, <Log ID> FROM <IterationLog>) AS sub")
         .AppendLine("WHERE RowNum = @MaxEntries")
         .AppendLine("IF @ID IS NOT NULL")
         .AppendLine("BEGIN")
         ' Events are removed before their parent logs.
         .AppendLine("   DELETE FROM <IterationLogEvent> WHERE <IterationLogID> < @ID")
         .AppendLine("   DELETE FROM <IterationLog> WHERE <Log ID> < @ID")
         .AppendLine("END")
         .Replace("<IterationLog>", tableName)
         .Replace("<Log ID>", IDDescriptor.DatabaseColumnName)
         .Replace("<IterationStart>", IterationStartDescriptor.DatabaseColumnName)
         .Replace("<IterationLogEvent>", IterationLogEvent.GetIterationLogEventDatabaseTableName(tableName))
         .Replace("<IterationLogID>", IterationLogEvent.IterationLogDescriptor.DatabaseColumnName)
      End With
      Using cmd As New SqlClient.SqlCommand(sql.ToString(), sqlConn)
         cmd.CommandTimeout = 10 * 60 '10 minutes timeout (Large tables expected)
         ' No transaction parameter exists here, unlike DeleteLogEntries.
         cmd.Parameters.Add("@MaxEntries", SqlDbType.Int).Value = maxEntries
         logEntriesRows = cmd.ExecuteNonQuery()
      End Using

      ' ExecuteNonQuery can report -1, so the count is clamped and callers never see a negative
      ' value.
      If logEntriesRows < 0 Then logEntriesRows = 0
      Return logEntriesRows
   End Function

#End Region

   ''' <summary>
   ''' Lets code in the same assembly read the protected table name.
   ''' </summary>
   Friend Function GetDatabaseTableName() As String
      Return DatabaseTableName
   End Function

   ''' <summary> 
   ''' Provide factory for SqlBuilder for Save operation. 
   ''' SqlBuilder defines the Insert and Update statements, ie, 
   ''' provide full DML (data manipulation) for the Save operation. 
   ''' </summary> 
   Protected Overrides Function GetSaveBuilder() As SqlBuilder

      ' For a new row the ID is left out of the insert. A post-save step then runs SELECT
      ' @@IDENTITY on the same connection and transaction and stores the result in m_ID, so ID and
      ' GetNewDataKey work afterwards. For an existing row, ID is added as the primary-key column.
      Dim sql = MyBase.GetSaveBuilder()

      ' ID column is automatically defined and may be omitted from the Insert - therefore added to Update only
      If PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
         sql.AddPostSaveFunction(Function(sqlConn, sqlTrans)
                                    Using cmd As New SqlClient.SqlCommand("SELECT @@IDENTITY", sqlConn, sqlTrans)
                                       m_ID = CLng(cmd.ExecuteScalar)
                                    End Using
                                    Return 0
                                 End Function)
      Else
         sql.AddColumn(IDDescriptor, ID).IsPrimaryKeyColumn = True
      End If

      ' Reading IterationStart here throws if StartIteration was never called on a new log.
      sql.AddUtcDateColumn(IterationStartDescriptor, IterationStart)
      sql.AddUtcDateColumn(IterationEndDescriptor, IterationEnd)
      sql.AddColumn(DescriptionDescriptor, Description)
      sql.AddColumn(ErroneousIterationDescriptor, ErroneousIteration)

      Return sql.GetSelf

   End Function

#Region " Late Load "

   ''' <summary>
   ''' Subclasses pass their event type and their own backing field by reference. The helper may
   ''' create the collection through the factory and fill it with IterationLogEvent.Load for this
   ''' log and type. When the helper returns True, the collection is sorted by event ID, ascending.
   ''' </summary>
   Protected Sub EnsureLogEventsAreLateLoaded(ByVal eventType As Integer, ByRef logEventCollection As IterationLogEventCollection)

      If LateLoadHelper.EnsureCollectionIsLateLoaded(Me, _
                                                     Function(conn As SqlClient.SqlConnection,
                                                              trans As SqlClient.SqlTransaction,
                                                              token As Threading.CancellationToken)
                                                        Return IterationLogEvent.Load(Me, eventType, conn, trans)
                                                     End Function, _
                                                     logEventCollection, _
                                                     Function() New IterationLogEventCollection(Me, eventType), _
                                                     Nothing, _
                                                     GetGatewayConnectivity(), _
                                                     Nothing, _
                                                     Nothing, _
                                                     Nothing, _
                                                     Nothing) Then
         logEventCollection.ApplySort(IterationLogEvent.IDDescriptor.Name, System.ComponentModel.ListSortDirection.Ascending)
      End If

   End Sub

#End Region

   ''' <summary> 
   ''' Load an iteration log. 
   ''' </summary> 
   Public Shared Function Load(Of TIterationLog As {IterationLog, New})(ByVal loadOptions As IterationLogLoadOptions,
                                                                           ByVal sqlConn As SqlClient.SqlConnection, _
                                                                           Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As List(Of TIterationLog)

      Dim schedules As List(Of TIterationLog)
      ' The filter table is disposed when this Using ends, so the load must run inside it.
      Using loadOptions.CreateAndPopulateFilterTable(sqlConn, sqlTrans)

         Dim loadBuilder = IterationLog.GetLoadBuilder(Of TIterationLog)()

         ' The table comes from the load options, not from DatabaseTableName.
         loadBuilder.DatabaseTable = loadOptions.IterationLogTableName

         ' Without a filter table, every row of the table is loaded. With one, the join keeps only
         ' IDs present in the filter, for example "INNER JOIN <filter> fe ON <alias>.ID = fe.ID"
         ' when the ID column is named ID.
         If loadOptions.WasFilterTableCreated Then
            Dim tableJoinQuery As New StringBuilder(64)
            tableJoinQuery.AppendLine("INNER JOIN <FilteredLogEntryTable> fe ON <TableAlias>.<ID> = fe.<ID>")
            tableJoinQuery.Replace("<FilteredLogEntryTable>", loadOptions.FilterTableName)
            tableJoinQuery.Replace("<TableAlias>", loadBuilder.DatabaseTableAlias)
            tableJoinQuery.Replace("<ID>", IDDescriptor.DatabaseColumnName)
            loadBuilder.DatabaseTableJoinQuery = tableJoinQuery.ToString()
         End If

         '-Elements of Primary Key-----------------------------
         Dim entityFactory = loadBuilder.GetAndSetEntityFactory(Of Long)(Function() New TIterationLog(), False)
         ' The database ID goes into the data key, from which the ID property later resolves
         ' lazily.
         entityFactory.AddDataKeyElement(Of Long)(IterationLog.IDDescriptor, Sub(key, valueFromDB) key.Element1 = valueFromDB)

         '-Properties------------------------------------------
         loadBuilder.AddUtcDateColumn(IterationLog.IterationStartDescriptor, Sub(e, v) e.m_IterationStart = v)
         loadBuilder.AddUtcDateColumn(IterationLog.IterationEndDescriptor, Sub(e, v) e.m_IterationEnd = v)
         loadBuilder.AddColumn(Of String, TIterationLog)(IterationLog.DescriptionDescriptor, Sub(e, v) e.Description = v)
         loadBuilder.AddColumn(Of Boolean, TIterationLog)(IterationLog.ErroneousIterationDescriptor, Sub(e, v) e.ErroneousIteration = v)

         schedules = loadBuilder.Load(sqlConn, sqlTrans)

      End Using

      Return schedules

   End Function

   Protected Overrides Function SaveDependencies(ByVal sqlConn As SqlClient.SqlConnection,
                                                 Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer

      ' Base dependencies are saved first, then each non-null event collection. Collections never
      ' late-loaded stay Nothing and are skipped. Row counts are summed.
      Dim saveCount = MyBase.SaveDependencies(sqlConn, sqlTrans)

      For Each loggedEvents In GetLogEventCollections()
         If loggedEvents IsNot Nothing Then
            saveCount += Save(Of IterationLogEvent)(loggedEvents, sqlConn, sqlTrans)
         End If
      Next

      Return saveCount

   End Function

End Class
