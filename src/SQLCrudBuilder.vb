' Builds the pieces of SQL load and save commands and maps result rows onto entities. Typed column
' objects read one field from an IDataRecord, convert it to a database type and pass it to
' registered actions. Entity factories use key columns to fill a fresh DataKey from each row. They
' then look the entity up in the DataContext or create a new one carrying that key.
' SqlQueryBuilder separately collects query texts and SqlParameters, then writes them into a
' StringBuilder as one separated batch.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text

#Region "SQL Load Query Builder"

''' <summary>
''' Non-generic base so that columns of any entity and value type can be held in one IEnumerable(Of
''' SqlLoadBuilderColumn); the protected fields are set only by the derived GetInstance factory.
''' </summary>
Public MustInherit Class SqlLoadBuilderColumn
#Region "Members"
    Protected m_PropertyDescriptor As BusinessEntityPropertyDescriptor
    Protected m_IncludeColumnInLoad As Boolean
#End Region
#Region "Properties"
    Public ReadOnly Property PropertyDescriptor As BusinessEntityPropertyDescriptor
        Get
            Return Me.m_PropertyDescriptor
        End Get
    End Property
    Public ReadOnly Property IncludeColumnInLoad As Boolean
        Get
            Return Me.m_IncludeColumnInLoad
        End Get
    End Property
    Public Property OnlyLoadOnce As Boolean
    Public Property ColumnAlias As String
    Public Property TableAlias As String
#End Region
#Region "Constructor"
    Protected Sub New()
    End Sub
#End Region
End Class
Public MustInherit Class SqlLoadBuilderColumn(Of TEntity)
    Inherits SqlLoadBuilderColumn
#Region "Methods"
    ''' <summary>
    ''' Decides whether a row value may overwrite this property. For example, with
    ''' IncludeColumnInLoad True, an entity not loading, the property unchanged and OnlyLoadOnce
    ''' False, the result is True; the same entity with a changed property gives False, so unsaved
    ''' edits survive a reload. Non-BusinessEntityBase targets such as DataKey are always populated.
    ''' </summary>
    Public Function CanPopulateEntity(entity As TEntity) As Boolean
        If Not Me.IncludeColumnInLoad Then Return False
        Dim businessEntity = TryCast(CType(entity, Object), BusinessEntityBase)
        If businessEntity Is Nothing Then Return True
        If businessEntity.IsLoading Then Return True
        If businessEntity.HasPropertyChanged(Me.PropertyDescriptor) Then Return False
        Return Not Me.OnlyLoadOnce
    End Function
    Public MustOverride Sub PopulateEntityFromDataRecord(entity As TEntity, dataRecord As IDataRecord)
#End Region
#Region "Constructor"
    Protected Sub New()
        MyBase.New()
    End Sub
#End Region
End Class
''' <summary>
''' Concrete column that reads one field as TDatabasePropertyType and hands the value to each action
''' in LoadActions.
''' </summary>
Public NotInheritable Class SqlLoadBuilderColumn(Of TEntity, TDatabasePropertyType)
    Inherits SqlLoadBuilderColumn(Of TEntity)
#Region "Properties"
    Public ReadOnly Property LoadActions As List(Of Action(Of TEntity, TDatabasePropertyType))
        Get
            ' A Static local in an instance property lives per instance, so each column owns its
            ' own action list, created on first access.
            Static actions As New List(Of Action(Of TEntity, TDatabasePropertyType))
            Return actions
        End Get
    End Property
#End Region
#Region "Methods"
    Public Shared Function GetInstance(propertyDescriptor As BusinessEntityPropertyDescriptor, action As Action(Of TEntity, TDatabasePropertyType)) As SqlLoadBuilderColumn(Of TEntity, TDatabasePropertyType)
        Dim entityType = GetType(TEntity)
        Dim column As New SqlLoadBuilderColumn(Of TEntity, TDatabasePropertyType)
        column.m_PropertyDescriptor = propertyDescriptor
        column.LoadActions.Add(action)
        ' Types outside BusinessEntityBase always include the column; entity types include it only
        ' if the property is used for persistence in that class.
        column.m_IncludeColumnInLoad = If(Not GetType(BusinessEntityBase).IsAssignableFrom(entityType), True, BusinessEntityBase.IsPropertyUsedInClass(entityType, propertyDescriptor, BusinessEntityBase.IsPropertyUsedIntentEnum.Persistence))
        Return column
    End Function
    Public Overrides Sub PopulateEntityFromDataRecord(entity As TEntity, dataRecord As IDataRecord)
        ' The ordinal is resolved by name on the first call only and reused for every later record
        ' passed to this column instance. The alias, when set, takes precedence over the database
        ' column name.
        Static fieldOrdinal As Integer = dataRecord.GetOrdinal(If(String.IsNullOrEmpty(Me.ColumnAlias), Me.PropertyDescriptor.DatabaseColumnName, Me.ColumnAlias))
        For Each action In Me.LoadActions
            ' On DBNull the action receives Nothing converted to TDatabasePropertyType. An Integer
            ' column holding NULL therefore arrives as 0, and a reference type arrives as Nothing.
            action.Invoke(entity, If(dataRecord.IsDBNull(fieldOrdinal), Nothing, GetValueFromDataRecord(dataRecord, fieldOrdinal)))
        Next
    End Sub
    Private Function GetValueFromDataRecord(dataRecord As IDataRecord, ordinal As Integer) As TDatabasePropertyType
        Return CType(dataRecord.GetValue(ordinal), TDatabasePropertyType)
    End Function
#End Region
#Region "Constructor"
    Private Sub New()
        MyBase.New()
    End Sub
#End Region
End Class
''' <summary>
''' GetEntityFactoryColumns exposes the columns a query must select so that GetEntity can find them
''' in each record.
''' </summary>
Public MustInherit Class LoadBuilderEntityFactory(Of TEntity As BusinessEntityBase)
#Region "Properties"
    Public Property UseDataContext As Boolean = True
#End Region
#Region "Methods"
    Public MustOverride Function GetEntity(dataRecord As IDataRecord) As TEntity
    Public MustOverride Function GetEntityFactoryColumns() As IEnumerable(Of SqlLoadBuilderColumn)
#End Region
End Class
''' <summary>
''' Factory whose entity identity is a DataKey assembled from one column per key element.
''' </summary>
Public NotInheritable Class LoadBuilderEntityFactory(Of TDataKey As {DataKey, New}, TEntity As BusinessEntityBase)
    Inherits LoadBuilderEntityFactory(Of TEntity)
#Region "Members"
    Private ReadOnly m_EntityFactoryColumns As New List(Of SqlLoadBuilderColumn(Of TDataKey))
#End Region
#Region "Properties"
    Public Property GetNewEntityFunction As Func(Of TEntity)
#End Region
#Region "Methods"
    Public Sub AddDataKeyElement(Of TDatabaseValue)(propertyDescriptor As BusinessEntityPropertyDescriptor, action As Action(Of TDataKey, DataKeyElement(Of TDatabaseValue)))
        'TDatabaseValue is the result of propertyDescriptor
        If Me.m_EntityFactoryColumns.Any(Function(c) c.PropertyDescriptor Is propertyDescriptor) Then
            Throw New Exception("Primary Key Element '" & propertyDescriptor.DatabaseColumnName & "' has already been added.")
        End If
        ' The stored action wraps the database value in a new DataKeyElement before passing it to
        ' the caller's action, which attaches it to the key.
        Me.m_EntityFactoryColumns.Add(SqlLoadBuilderColumn(Of TDataKey, TDatabaseValue).GetInstance(propertyDescriptor, Sub(dataKey, valueFromDatabase) action.Invoke(dataKey, dataKey.GetNewElement(Of TDatabaseValue)(propertyDescriptor, valueFromDatabase))))
    End Sub
    Public Overrides Function GetEntityFactoryColumns() As IEnumerable(Of SqlLoadBuilderColumn)
        Return Me.m_EntityFactoryColumns
    End Function
    Public Overrides Function GetEntity(dataRecord As IDataRecord) As TEntity
        ' A new key is built for every row; the key columns fill it, and CanPopulateEntity is not
        ' consulted here.
        Dim primaryKey = Activator.CreateInstance(Of TDataKey)()
        Me.m_EntityFactoryColumns.ForEach(Sub(c) c.PopulateEntityFromDataRecord(primaryKey, dataRecord))
        ' With UseDataContext, an entity already tracked under the same key is returned as is;
        ' only when none is found, or the context is bypassed, is GetNewEntityFunction called.
        Dim entity As TEntity = If(Me.UseDataContext, DataContext.GetEntity(Of TEntity)(CType(primaryKey, DataKey)), Nothing)
        If entity Is Nothing Then
            entity = Me.GetNewEntityFunction.Invoke()
            entity.DataKey = CType(primaryKey, DataKey)
        End If
        Return entity
    End Function
#End Region
End Class
''' <summary>
''' Like the key-only factory, except that the new-entity function also receives the value of one
''' extra column read from the row.
''' </summary>
Public NotInheritable Class LoadBuilderColumnEntityFactory(Of TDataKey As {DataKey, New}, TColumnInput, TEntity As BusinessEntityBase)
    Inherits LoadBuilderEntityFactory(Of TEntity)
#Region "Members"
    Private ReadOnly m_EntityFactoryColumns As New List(Of SqlLoadBuilderColumn(Of TDataKey))
#End Region
#Region "Properties"
    Public Property GetNewEntityFunction As Func(Of TColumnInput, TEntity)
    Public Property EnityConstructorFunctionColumnSource As BusinessEntityPropertyDescriptor
#End Region
#Region "Methods"
    Public Sub AddDataKeyElement(Of TDatabaseValue)(propertyDescriptor As BusinessEntityPropertyDescriptor, action As Action(Of TDataKey, DataKeyElement(Of TDatabaseValue)))
        'TDatabaseValue is the result of propertyDescriptor
        If Me.m_EntityFactoryColumns.Any(Function(c) c.PropertyDescriptor Is propertyDescriptor) Then
            Throw New Exception("Primary Key Element '" & propertyDescriptor.DatabaseColumnName & "' has already been added.")
        End If
        Me.m_EntityFactoryColumns.Add(SqlLoadBuilderColumn(Of TDataKey, TDatabaseValue).GetInstance(propertyDescriptor, Sub(dataKey, valueFromDatabase) action.Invoke(dataKey, dataKey.GetNewElement(Of TDatabaseValue)(propertyDescriptor, valueFromDatabase))))
    End Sub
    Public Overrides Function GetEntityFactoryColumns() As IEnumerable(Of SqlLoadBuilderColumn)
        ' Each call adds a fresh column for the constructor source with an action that does
        ' nothing. Its only purpose is to put that column among the selected columns. Union
        ' compares by reference, so this new instance is always appended.
        Dim columnConstructor = SqlLoadBuilderColumn(Of TDataKey, TColumnInput).GetInstance(Me.EnityConstructorFunctionColumnSource,
            Sub(x, y)
                Return
            End Sub)
        Return Me.m_EntityFactoryColumns.Union({columnConstructor})
    End Function
    Public Overrides Function GetEntity(dataRecord As IDataRecord) As TEntity
        Dim primaryKey = Activator.CreateInstance(Of TDataKey)()
        Me.m_EntityFactoryColumns.ForEach(Sub(c) c.PopulateEntityFromDataRecord(primaryKey, dataRecord))
        Dim entity As TEntity = If(Me.UseDataContext, DataContext.GetEntity(Of TEntity)(CType(primaryKey, DataKey)), Nothing)
        If entity Is Nothing Then
            ' The constructor argument is read from the record only when no tracked entity was
            ' found.
            entity = Me.GetNewEntityFunction.Invoke(Me.GetColumnIdentifierValue(dataRecord))
            entity.DataKey = CType(primaryKey, DataKey)
        End If
        Return entity
    End Function
    Private Function GetColumnIdentifierValue(dataRecord As IDataRecord) As TColumnInput
        ' The lookup uses DatabaseColumnName directly, so any ColumnAlias set on the added column
        ' is not applied here.
        Dim value = dataRecord.GetValue(dataRecord.GetOrdinal(Me.EnityConstructorFunctionColumnSource.DatabaseColumnName))
        ' NULL is turned into Nothing, which becomes the default of TColumnInput, such as 0 for
        ' Integer.
        If value Is Nothing Or value Is DBNull.Value Then
            Return Nothing
        Else
            Return CType(value, TColumnInput)
        End If
    End Function
#End Region
#Region "Constructor"
    Public Sub New(newEntityFunction As Func(Of TColumnInput, TEntity), entityConstructorFunctionColumnSource As BusinessEntityPropertyDescriptor, useDataContext As Boolean)
        MyBase.New
        Me.GetNewEntityFunction = newEntityFunction
        Me.EnityConstructorFunctionColumnSource = entityConstructorFunctionColumnSource
        Me.UseDataContext = useDataContext
    End Sub
#End Region
End Class
#End Region
#Region "SQL Query Builder"
''' <summary>
''' Collects query texts and parameters so that several statements can run as one command text with
''' a shared parameter list.
''' </summary>
Public Class SqlQueryBuilder
#Region "Variables"
    Private ReadOnly m_Queries As New List(Of String)
    Private ReadOnly m_Parameters As New List(Of SqlParameter)
#End Region
#Region "Methods"
    Public Sub AddQuery(queryText As String)
        Me.m_Queries.Add(queryText)
    End Sub
    Public Sub AddParameter(parameterName As String, parameterValue As Object)
        Me.m_Parameters.Add(New SqlParameter With {.ParameterName = parameterName, .Value = parameterValue})
    End Sub
    Public Sub AddParameter(parameter As SqlParameter)
        Me.m_Parameters.Add(parameter)
    End Sub
    Public Sub AddParameters(parameters As IEnumerable(Of SqlParameter))
        ' A null or empty sequence is ignored rather than raising an error.
        If parameters Is Nothing OrElse Not parameters.Any Then Exit Sub
        Me.m_Parameters.AddRange(parameters)
    End Sub
    ''' <summary>
    ''' Each query is followed by the separator and a line break. When
    ''' terminateQueriesWithSeparatorCharacter is False, the last query gets only the line break.
    ''' For example, queries A and B with the defaults give "A;" and "B;" on two lines, while
    ''' passing False gives "A;" and "B".
    ''' </summary>
    Public Sub AppendQueries(stringBuilder As StringBuilder, Optional querySeparatorCharacter As Char = ";"c, Optional terminateQueriesWithSeparatorCharacter As Boolean = True)
        For queryIndex = 0 To Me.m_Queries.Count - 1
            Dim query = Me.m_Queries(queryIndex)
            stringBuilder.Append(query).AppendLine(If(Not terminateQueriesWithSeparatorCharacter And queryIndex = Me.m_Queries.Count - 1, String.Empty, CStr(querySeparatorCharacter)))
        Next
    End Sub
    Public Function GetQueryParameters() As IEnumerable(Of SqlParameter)
        ' The internal list itself is returned, so parameters added afterwards also appear in this
        ' sequence.
        Return Me.m_Parameters
    End Function
#End Region
End Class
#End Region
