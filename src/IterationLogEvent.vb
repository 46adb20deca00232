' Represents one event row that belongs to an iteration log and maps it to a table whose name is
' the parent log's table name with "Event" appended. Shared property descriptors link each
' property to its column, so the save and load builders can map values. The string setters trim
' input, and every setter raises a change notification only when the value really differs. When a
' newly created entity is saved, the ID is left out and read back after the insert; for an
' existing entity the ID is written as the primary key. Load returns the events of one parent log
' and one event type.
Imports System.Data.SqlClient

Public Class IterationLogEvent
    Inherits BusinessEntityBaseWithSavePattern

    ''' <summary>
    ''' Cached ID. It stays empty until it is read lazily from the data key or filled by the
    ''' identity query after an insert.
    ''' </summary>
    Private m_ID As Long?

    ''' <summary>
    ''' Descriptors are built from property lambdas, and the builders use them to find each column's
    ''' name and SQL type.
    ''' </summary>
    Public Shared ReadOnly IDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(e As IterationLogEvent) e.ID)
    Public Shared ReadOnly IterationLogDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(e As IterationLogEvent) e.IterationLog)
    Public Shared ReadOnly EventTypeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(e As IterationLogEvent) e.EventType)
    Public Shared ReadOnly ObjectAliasDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(e As IterationLogEvent) e.ObjectAlias)
    Public Shared ReadOnly ActionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(e As IterationLogEvent) e.Action)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(e As IterationLogEvent) e.Description)
    Public Shared ReadOnly ErroneousEntryDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(e As IterationLogEvent) e.ErroneousEntry)

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Wraps the current ID in a single-element Long key. Reading Me.ID here throws if neither the
    ''' cache nor an initialised data key holds an ID.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey As New DataKey(Of Long)
        newDataKey.Element1 = newDataKey.GetNewElement(IDDescriptor, Me.ID)
        Return newDataKey
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.BigInt)>
    Public ReadOnly Property ID As Long
        <DebuggerStepThrough>
        Get
            ' The ID is pulled from the data key on first read, so entities built by Load need no
            ' separate ID assignment.
            If Not m_ID.HasValue Then
                If Not IsDataKeyInitialised() Then Throw New InvalidOperationException(DATA_KEY_NOT_INITIALISED)
                m_ID = GetDataKey(Of Long).Element1.Value
            End If
            Return m_ID.Value
        End Get
    End Property

    ''' <summary>
    ''' Saved as the parent's ID in column IterationLogID. The parent also decides which table this
    ''' entity lives in.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.BigInt, DatabaseColumnName:="IterationLogID")>
    Friend Property IterationLog As IterationLog

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Friend Property EventType As Integer

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=500)>
    Public Property ObjectAlias As String
        <DebuggerStepThrough>
        Get
            Return m_ObjectAlias
        End Get
        Set(value As String)
            ' Trimming happens before the comparison, so setting " x " when "x" is stored raises
            ' no change. Nothing and "" are not trimmed and still compare as different.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If String.Equals(value, m_ObjectAlias) Then Return
            m_ObjectAlias = value
            OnPropertyChanged(ObjectAliasDescriptor)
        End Set
    End Property
    Private m_ObjectAlias As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
    Public Property Action As String
        <DebuggerStepThrough>
        Get
            Return m_Action
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If String.Equals(value, m_Action) Then Return
            m_Action = value
            OnPropertyChanged(ActionDescriptor)
        End Set
    End Property
    Private m_Action As String

    ''' <summary>
    ''' This MaxLength is the NVARCHAR(MAX) character capacity, so the description is effectively
    ''' unbounded.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823)>
    Public Property Description As String
        <DebuggerStepThrough>
        Get
            Return m_Description
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim()
            If String.Equals(value, m_Description) Then Return
            m_Description = value
            OnPropertyChanged(DescriptionDescriptor)
        End Set
    End Property
    Private m_Description As String

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property ErroneousEntry As Boolean
        <DebuggerStepThrough>
        Get
            Return m_ErroneousEntry
        End Get
        Set(value As Boolean)
            ' Follows the same rule as the string setters: assigning the stored value again raises
            ' no notification.
            If Equals(value, m_ErroneousEntry) Then Return
            m_ErroneousEntry = value
            OnPropertyChanged(ErroneousEntryDescriptor)
        End Set
    End Property
    Private m_ErroneousEntry As Boolean

#Region "Persistence"
    Private Const ITERATION_LOG_EVENT_DATABASE_TABLE_SUFFIX As String = "Event"
    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            ' IterationLog must be set before saving, because the table name comes from it.
            Return GetIterationLogEventDatabaseTableName(IterationLog)
        End Get
    End Property

    Public Shared Function GetIterationLogEventDatabaseTableName(parentLog As IterationLog) As String
        Return GetIterationLogEventDatabaseTableName(parentLog.GetDatabaseTableName())
    End Function

    Public Shared Function GetIterationLogEventDatabaseTableName(parentIterationLogDatabaseTableName As String) As String
        ' For example, a parent table named "BatchLog" yields "BatchLogEvent".
        Return parentIterationLogDatabaseTableName & ITERATION_LOG_EVENT_DATABASE_TABLE_SUFFIX
    End Function

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sqlBldr = MyBase.GetSaveBuilder()

        ' For a new row the ID column is omitted so the database can assign it. The post-save
        ' function then runs SELECT @@IDENTITY on the same connection and transaction and caches
        ' the result, so ID works right after the insert.
        If Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
            sqlBldr.AddPostSaveFunction(
            Function(sqlConn As SqlClient.SqlConnection, sqlTrans As SqlClient.SqlTransaction) As Integer
                Using sqlCmd As New SqlClient.SqlCommand("SELECT @@IDENTITY", sqlConn, sqlTrans)
                    m_ID = CLng(sqlCmd.ExecuteScalar())
                End Using
                ' In this Integer-returning lambda, Nothing converts to 0.
                Return Nothing
            End Function)
        Else
            ' Existing rows are identified by their ID as the primary key column.
            sqlBldr.AddColumn(IDDescriptor, Me.ID).IsPrimaryKeyColumn = True
        End If

        ' This line dereferences IterationLog, so a saved event must have a parent.
        sqlBldr.AddColumn(IterationLogDescriptor, Me.IterationLog.ID)
        sqlBldr.AddColumn(EventTypeDescriptor, EventType)
        sqlBldr.AddColumn(ObjectAliasDescriptor, ObjectAlias)
        sqlBldr.AddColumn(ActionDescriptor, [Action])
        sqlBldr.AddColumn(DescriptionDescriptor, Description)
        sqlBldr.AddColumn(ErroneousEntryDescriptor, ErroneousEntry)

        Return sqlBldr.GetSelf()
    End Function

    ''' <summary>
    ''' Reads from the parent's event table only, so events of different logs never mix.
    ''' </summary>
    Public Shared Function Load(parentLog As IterationLog, eventType As Integer, sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As List(Of IterationLogEvent)
        Dim sqlBldr = GetLoadBuilder(Of IterationLogEvent)()
        sqlBldr.DatabaseTable = GetIterationLogEventDatabaseTableName(parentLog)
        ' The factory creates blank entities, and the ID column is stored into the data key's
        ' first element, where the ID property later finds it.
        sqlBldr.
            GetAndSetEntityFactory(Of Long)(Function() New IterationLogEvent(), False).
            AddDataKeyElement(Of Long)(IDDescriptor, Sub(dataKey, valueFromDatabase) dataKey.Element1 = valueFromDatabase)

        ' Values go through the public setters, so loaded strings are trimmed the same way as user
        ' input.
        sqlBldr.AddColumn(Of String, IterationLogEvent)(ObjectAliasDescriptor, Sub(e, valueFromDatabase) e.ObjectAlias = valueFromDatabase)
        sqlBldr.AddColumn(Of String, IterationLogEvent)(ActionDescriptor, Sub(e, valueFromDatabase) e.Action = valueFromDatabase)
        sqlBldr.AddColumn(Of String, IterationLogEvent)(DescriptionDescriptor, Sub(e, valueFromDatabase) e.Description = valueFromDatabase)
        sqlBldr.AddColumn(Of Boolean, IterationLogEvent)(ErroneousEntryDescriptor, Sub(e, valueFromDatabase) e.ErroneousEntry = valueFromDatabase)
        ' Both conditions are equality tests, combined with AND: the parent log's ID and the
        ' requested event type.
        sqlBldr.WhereBuilder.
            Where(IterationLogDescriptor, Op.E, parentLog.ID).
            And(EventTypeDescriptor, Op.E, eventType)

        Return sqlBldr.Load(sqlConn, sqlTrans)
    End Function
#End Region

End Class
