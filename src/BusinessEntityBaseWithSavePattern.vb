' Persists business entities through generated SQL and tracks who created each one and when. Save
' runs all deletions in a collection's delete bucket first, then calls SaveEntity on each entity
' in the collection. SaveEntity saves antecedents, then the entity's own row through
' GetSaveBuilder, then dependencies, and adds up the affected row counts. CreatedOn is kept as
' local time in memory and converted to UTC on both load and save. Derived classes shape saving
' through the overridable hooks ShouldPersistEntityToDatabase, SaveAntecedences, SaveDependencies
' and GetSaveBuilder.
Option Strict On

Imports System.Text

Public MustInherit Class BusinessEntityBaseWithSavePattern
    Inherits BusinessEntityBase

    ''' <summary>
    ''' Descriptor used by both the load and save builders to map CreatedBy to a 50-character
    ''' NVarChar column.
    ''' </summary>
    Public Shared ReadOnly CreatedByDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of BusinessEntityBaseWithSavePattern, String)(Function(e As BusinessEntityBaseWithSavePattern) e.CreatedBy)

    Private m_CreatedBy As String
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
    Public Overridable ReadOnly Property CreatedBy() As String
        Get
            Return Me.m_CreatedBy
        End Get
    End Property

    Public Shared ReadOnly CreatedOnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of BusinessEntityBaseWithSavePattern, Date)(Function(e As BusinessEntityBaseWithSavePattern) e.CreatedOn)

    ''' <summary>
    ''' Nullable so the getter can tell a value loaded from the database from one never set.
    ''' </summary>
    Private m_CreatedOn As Date?
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="CreatedOnUTC")>
    Public ReadOnly Property CreatedOn() As Date
        Get
            ' The first read with no loaded value stores the current local time, so later reads
            ' return that same moment rather than a new one.
            If Me.m_CreatedOn Is Nothing Then
                ' set default value
                Me.m_CreatedOn = Me.m_CreatedOn.GetValueOrDefault(Date.Now)
            End If
            Return Me.m_CreatedOn.Value
        End Get
    End Property

    ''' <summary>
    ''' Registers the columns shared by all entities of this kind. The two creation columns are
    ''' marked OnlyLoadOnce. The database value of CreatedOn is UTC and is turned into local time
    ''' here, matching the ToUniversalTime call in GetSaveBuilder: 10:00 UTC loads as 12:00 on a
    ''' UTC+2 machine and is saved back as 10:00.
    ''' </summary>
    Protected Shared Function GetLoadBuilder(Of TEntity As BusinessEntityBaseWithSavePattern)() As SqlLoadBuilderWithContext(Of TEntity)
        Dim LoadBuilder = New SqlLoadBuilderWithContext(Of TEntity)

        LoadBuilder.AddColumn(SynchronisedByGatewayDescriptor, Sub(entity As TEntity, ValueFromDatabase As GatewayApplicationEnum) entity.SynchronisedByGateway = ValueFromDatabase)
        LoadBuilder.AddColumn(CreatedByDescriptor, Sub(entity As TEntity, ValueFromDatabase As String) entity.m_CreatedBy = ValueFromDatabase).OnlyLoadOnce = True
        LoadBuilder.AddColumn(CreatedOnDescriptor, Sub(entity As TEntity, ValueFromDatabase As Date) entity.m_CreatedOn = ValueFromDatabase.ToLocalTime()).OnlyLoadOnce = True

        Return LoadBuilder.GetSelf()
    End Function

    ''' <summary>
    ''' Gets the save builder used to persist this entity to the database.
    ''' The SaveBuilder manipulates the SQL insert statement used to insert the new data to the database.
    ''' </summary>
    Protected Overridable Function GetSaveBuilder() As SqlBuilder
        Dim SaveBuilder As SqlBuilder = Nothing

        ' Only new rows get the creation columns, so an update never rewrites CreatedBy or
        ' CreatedOn.
        If Me.PersistenceState = Foundation.IPersistenceState.PersistenceStateEnum.Created Then
            SaveBuilder = New SaveCreatedSqlBuilder(Me)
            SaveBuilder.AddColumn(CreatedByDescriptor, Me.CreatedBy)
            ' Reading CreatedOn here also fixes its default if it was never loaded or read before.
            SaveBuilder.AddColumn(CreatedOnDescriptor, Me.CreatedOn.ToUniversalTime()) 'All times are stored in UTC
        Else
            SaveBuilder = New SaveModifiedSqlBuilder(Me)
        End If

        ' These settings and the column below apply to both the insert and the update builder.
        SaveBuilder.CommandTimeout = Me.GetDatabaseQueryTimeout()
        SaveBuilder.IsDataContextEntity = True

        ' Include the columns that are common to every table.
        SaveBuilder.AddColumn(SynchronisedByGatewayDescriptor, Me.SynchronisedByGateway)

        Return SaveBuilder.GetSelf()
    End Function

    ''' <summary>
    ''' Determines if the entity should be persisted to the database.
    ''' </summary>
    ''' <returns>true if the entity should be persisted to the database; false otherwise.</returns>
    Protected Overridable Function ShouldPersistEntityToDatabase() As Boolean
        ' Hook for derived classes. When it returns False, SaveEntity still saves antecedents and
        ' dependencies but writes no row of its own, and SaveDeletedEntity runs no DELETE.
        Return True
    End Function

    '*****************************************************************************
    'This function will save any outstanding changes to the passed connection 
    'And transaction.  It is expected that the Sql Connection and Sql 
    'Transaction objects will be created from the DataContext object. 
    'The caller needs to AcceptChanges for the data context, and manage the 
    'of the connection and transaction
    Public Shared Function Save(Of TEntity As BusinessEntityBaseWithSavePattern)(ByVal entitiesToSave As BusinessEntityCollection(Of TEntity), ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' Checked here because SaveDeletedEntities reads the collection's delete bucket.
        If entitiesToSave Is Nothing Then
            Throw New ArgumentNullException("entitiesToSave", "Cannot save Business Entities while the Business Entity collection is nothing.")
        End If

        Dim ModifiedRecords As Integer = 0

        'Now save the collection to the database
        ModifiedRecords += BusinessEntityBaseWithSavePattern.SaveDeletedEntities(entitiesToSave, sqlConn, sqlTrans)
        ModifiedRecords += BusinessEntityBaseWithSavePattern.SaveEntities(entitiesToSave, sqlConn, sqlTrans)

        Return ModifiedRecords
    End Function

    Public Function SaveEntity(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        ' An entity whose IsSaving is already true adds 0 and does no work. The check comes before
        ' BeginSaveEntity.
        If Me.IsSaving = True Then
            Return 0
        End If
        Me.BeginSaveEntity()
        Dim ModifiedRecords As Integer = 0

        'Save the entity this entity depends on (antecedent)
        ModifiedRecords += Me.SaveAntecedences(sqlConn, sqlTrans)

        'Save this entity to the database
        If Me.ShouldPersistEntityToDatabase() = True And Not (Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Unchanged) Then
            ModifiedRecords += Me.GetSaveBuilder().UpdateDatabase(DatabaseTableName, sqlConn, sqlTrans)
        End If

        'Now save all the dependencies
        ModifiedRecords += Me.SaveDependencies(sqlConn, sqlTrans)

        Return ModifiedRecords
    End Function

    ''' <summary>
    ''' Accepts any sequence and only calls SaveEntity on each item, so entities in a collection's
    ''' delete bucket are not handled here.
    ''' </summary>
    Public Shared Function SaveEntities(Of TEntity As BusinessEntityBaseWithSavePattern)(ByVal entitiesToSave As System.Collections.Generic.IEnumerable(Of TEntity), ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim modifiedRecords As Integer = 0

        For Each entityToSave In entitiesToSave
            modifiedRecords += entityToSave.SaveEntity(sqlConn, sqlTrans)
        Next

        Return modifiedRecords
    End Function

    ''' <summary>
    ''' Default saves nothing and returns 0. Overrides save the entities this one depends on before
    ''' its own row is written.
    ''' </summary>
    Protected Overridable Function SaveAntecedences(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Default saves nothing and returns 0. Overrides save dependent entities after this entity's
    ''' own row.
    ''' </summary>
    Protected Overridable Function SaveDependencies(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Return 0
    End Function

    Public Shared Function SaveDeletedEntities(Of TEntity As BusinessEntityBaseWithSavePattern)(ByVal entitiesToSave As BusinessEntityCollection(Of TEntity), ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        If entitiesToSave Is Nothing Then
            Throw New ArgumentNullException("entitiesToSave", "Cannot save Business Entities while the Business Entity collection is nothing.")
        End If

        Dim ModifiedRecords As Integer = 0

        ' The delete bucket is only walked when the collection reports deleted entities.
        If entitiesToSave.HasDeletedEntities() = True Then
            For Each entityToSave In entitiesToSave.DeleteBucket
                ModifiedRecords += BusinessEntityBaseWithSavePattern.SaveDeletedEntity(entityToSave, sqlConn, sqlTrans)
            Next
        End If

        Return ModifiedRecords
    End Function

    ''' <summary>
    ''' Applies the same IsSaving check and BeginSaveEntity call as SaveEntity, then hands off to
    ''' the overridable instance overload.
    ''' </summary>
    Protected Shared Function SaveDeletedEntity(ByVal entityToSave As Foundation.BusinessEntityBaseWithSavePattern, ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        If entityToSave.IsSaving = True Then
            Return 0
        End If
        entityToSave.BeginSaveEntity()

        Return entityToSave.SaveDeletedEntity(sqlConn, sqlTrans)
    End Function

    Protected Overridable Function SaveDeletedEntity(ByVal sqlConn As SqlClient.SqlConnection, Optional ByVal sqlTrans As SqlClient.SqlTransaction = Nothing) As Integer
        Dim ModifiedRecords As Integer = 0

        If Me.ShouldPersistEntityToDatabase() = True Then
            Using dbCommand = New SqlClient.SqlCommand()
                dbCommand.Connection = sqlConn
                dbCommand.Transaction = sqlTrans
                dbCommand.CommandTimeout = Me.GetDatabaseQueryTimeout()

                'Build the SQL statement
                Dim PropertiesAsDataKeyElement = Me.DataKey.GetElements().ToList()
                Dim CommandText As New Text.StringBuilder(64)
                CommandText.Append("DELETE FROM ").AppendLine(Me.DatabaseTableName)
                CommandText.Append("WHERE ")

                For Each KeyElement In PropertiesAsDataKeyElement
                    CommandText.AppendFormat("@{0} = {0}", KeyElement.PropertyDescriptor.DatabaseColumnName)

                    ' Key values are sent as parameters built from each key element's descriptor
                    ' rather than placed in the SQL text.
                    dbCommand.Parameters.AddDescriptor(KeyElement.PropertyDescriptor).Value = KeyElement.GetValue()

                    ' Compares by reference with the last element so that " AND " only goes
                    ' between conditions.
                    If KeyElement IsNot PropertiesAsDataKeyElement.Last() Then
                        CommandText.Append(" AND ")
                    End If
                Next

                dbCommand.CommandText = CommandText.ToString()
                ' The DELETE's affected row count is what this method returns.
                ModifiedRecords += dbCommand.ExecuteNonQuery()

            End Using
        End If

        Return ModifiedRecords
    End Function

    ''' <summary>
    ''' Hides the base version so that CreatedBy and CreatedOn report as unused for every intent.
    ''' All other descriptors are decided by BusinessEntityBase.
    ''' </summary>
    Protected Shared Shadows Function IsPropertyUsedInClass(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, ByVal intent As BusinessEntityBase.IsPropertyUsedIntentEnum) As Boolean
        If propertyDescriptor Is CreatedByDescriptor OrElse
           propertyDescriptor Is CreatedOnDescriptor Then
            Return False
        End If

        Return BusinessEntityBase.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function


End Class
