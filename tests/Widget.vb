Imports System.Data.SqlClient

''' <summary>A small entity of the tests' own, kept in the table Widget of the SQL Server stand-in.</summary>
Public Class Widget
    Inherits BusinessEntityBaseWithSavePattern

    ''' <summary>
    ''' The column types follow the descriptor attributes on the properties: an int key,
    ''' nvarchar(50), decimal(18,2), a nullable datetime and a bit.
    ''' </summary>
    Public Const CREATE_TABLE As String = "CREATE TABLE [dbo].[Widget] ([ID] [int] NOT NULL PRIMARY KEY, [Name] [nvarchar](50) NOT NULL, [Price] [decimal](18, 2) NOT NULL, [Made] [datetime] NULL, [Active] [bit] NOT NULL)"

    ''' <summary>
    ''' The descriptors are built once from lambdas over the properties and shared by change
    ''' notification, the save builder, all three load builders and WidgetLoadOptions.
    ''' </summary>
    Public Shared ReadOnly IDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(w As Widget) w.ID)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(w As Widget) w.Name)
    Public Shared ReadOnly PriceDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(w As Widget) w.Price)
    Public Shared ReadOnly MadeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(w As Widget) w.Made)
    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(w As Widget) w.Active)

    ''' <summary>
    ''' m_ID holds the key only until the data key is initialised; after that ID reads from the key
    ''' instead.
    ''' </summary>
    Private m_ID As Integer
    Private m_Name As String
    Private m_Price As Decimal
    Private m_Made As Date?
    Private m_Active As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Name and Price go through their setters so that OnPropertyChanged fires; ID has no setter,
    ''' so the field is set directly.
    ''' </summary>
    Public Sub New(id As Integer, name As String, price As Decimal)
        m_ID = id
        Me.Name = name
        Me.Price = price
    End Sub

    ''' <summary>Saving a new widget updates the row when its key exists already.</summary>
    Public Property UpsertOnSave As Boolean

    ''' <summary>
    ''' Builds a one-element integer key from m_ID, which is why the constructor must set m_ID
    ''' first.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim key As New DataKey(Of Integer)
        key.Element1 = key.GetNewElement(IDDescriptor, m_ID)
        Return key
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public ReadOnly Property ID As Integer
        Get
            ' A new, unsaved widget answers from the field; once the key is initialised, for
            ' example after a load, it answers from Element1.
            Return If(IsDataKeyInitialised(), GetDataKey(Of Integer).Element1.Value, m_ID)
        End Get
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
            ' Stores the value first and then notifies, so listeners read the new value.
            OnPropertyChanged(NameDescriptor)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Decimal, Precision:=18, Scale:=2)>
    Public Property Price As Decimal
        Get
            Return m_Price
        End Get
        Set(value As Decimal)
            m_Price = value
            OnPropertyChanged(PriceDescriptor)
        End Set
    End Property

    ''' <summary>
    ''' IsNullable matches both the NULL column and the Date? type.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
    Public Property Made As Date?
        Get
            Return m_Made
        End Get
        Set(value As Date?)
            m_Made = value
            OnPropertyChanged(MadeDescriptor)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Active As Boolean
        Get
            Return m_Active
        End Get
        Set(value As Boolean)
            m_Active = value
            OnPropertyChanged(ActiveDescriptor)
        End Set
    End Property

    Protected Overrides ReadOnly Property DatabaseTableName As String
        Get
            Return "Widget"
        End Get
    End Property

    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim builder = MyBase.GetSaveBuilder()
        ' Only ID is marked as the primary key column, so the upsert below matches rows by ID
        ' alone.
        builder.AddColumn(IDDescriptor, ID).IsPrimaryKeyColumn = True
        builder.AddColumn(NameDescriptor, Name)
        builder.AddColumn(PriceDescriptor, Price)
        builder.AddColumn(MadeDescriptor, Made)
        builder.AddColumn(ActiveDescriptor, Active)
        ' With UpsertOnSave, saving a new widget whose ID already has a row turns the insert into
        ' an update; without it, that insert would break the primary key constraint.
        If UpsertOnSave Then builder.ChangeInsertToUpdateIfPrimaryKeyExists()
        Return builder
    End Function

    Public Shared Function GetWidgetLoadBuilder() As SqlLoadBuilderWithContext(Of Widget)
        Dim builder = GetLoadBuilder(Of Widget)()
        builder.DatabaseTable = "Widget"
        ' The factory makes empty widgets, and the ID column fills the key's Element1 rather than
        ' a property, so loaded widgets already have an initialised key.
        builder.GetAndSetEntityFactory(Of Integer)(Function() New Widget).AddDataKeyElement(Of Integer)(IDDescriptor, Sub(key, value) key.Element1 = value)
        builder.AddColumn(Of String, Widget)(NameDescriptor, Sub(w, value) w.Name = value)
        builder.AddColumn(Of Decimal, Widget)(PriceDescriptor, Sub(w, value) w.Price = value)
        ' Date? keeps a NULL in Made as Nothing.
        builder.AddColumn(Of Date?, Widget)(MadeDescriptor, Sub(w, value) w.Made = value)
        builder.AddColumn(Of Boolean, Widget)(ActiveDescriptor, Sub(w, value) w.Active = value)
        Return builder
    End Function

    ''' <summary>The row version of the older NewSqlLoadBuilder's DataVersion check.</summary>
    Private m_DataVersion As ULong

    ''' <summary>The older nested load builder: the caller gives it a connection through SqlConnection.</summary>
    Private Class WidgetSqlLoadBuilder
        Inherits SqlLoadBuilder(Of Widget)
        ''' <summary>
        ''' Must be set before loading, because the SqlConnection getter dereferences it.
        ''' </summary>
        Public Property Connectivity As ConnectivitySqlConnection
        Protected Overrides ReadOnly Property SqlConnection As SqlConnection
            Get
                Return Connectivity.GetSqlConnection()
            End Get
        End Property
    End Class

    ''' <summary>Loads with the nested SqlLoadBuilder on its own connection, in parallel or not, or reloads into the list given.</summary>
    Public Shared Function LoadWithOlderBuilder(connectivity As ConnectivitySqlConnection, inParallel As Boolean, Optional reloadInto As IList(Of Widget) = Nothing) As IList(Of Widget)
        ' When ReloadBaseCollection is Nothing, a new list is built; otherwise rows are matched to
        ' widgets already in that list.
        Dim builder As New WidgetSqlLoadBuilder With {.Connectivity = connectivity, .SqlTable = "Widget", .BusinessEntityConstructorFunction = Function() New Widget, .ReloadBaseCollection = reloadInto}
        builder.AddMethod(Of Widget, Integer)(Sub(w, value) w.m_ID = value, IDDescriptor, 0, SqlLoadBuilder(Of Widget).LoadOptionsEnum.LoadOnce)
        ' Only ID, Name and Price are read, so Made and Active keep their defaults on widgets
        ' loaded this way.
        builder.AddProperty(Of String, Widget)(Sub(w, value) w.Name = value)
        builder.AddProperty(Of Decimal, Widget)(Sub(w, value) w.Price = value)
        ' Reloaded rows find their existing widget through its ID.
        builder.SetReloadLookupDictionaryKeyFunction(Function(w) w.ID, IDDescriptor)
        Return If(inParallel, builder.ParallelLoad(), builder.Load())
    End Function

    Private Class WidgetNewSqlLoadBuilder
        Inherits NewSqlLoadBuilder(Of Widget)
    End Class

    ''' <summary>Loads with NewSqlLoadBuilder, merging into the collection given and checking its DataVersion.</summary>
    Public Shared Function LoadWithNewBuilder(conn As SqlConnection, collection As BusinessEntityCollection(Of Widget)) As List(Of Widget)
        ' The lookup is keyed by ID boxed as Object and built from the collection's current
        ' contents; ToDictionary throws if the collection holds two widgets with the same ID.
        Dim builder As New WidgetNewSqlLoadBuilder With {.SqlTable = "Widget", .BusinessEntityConstructorFunction = Function() New Widget,
            .ReloadPersistenceCollection = collection, .BusinessEntityLookupDictionary = collection.ToDictionary(Function(w) CObj(w.ID))}
        builder.BusinessEntityPrimaryKeyColumn = builder.AddColumn(Of Widget, Integer)(IDDescriptor, Sub(w, value) w.m_ID = value)
        builder.AddProperty(Of Widget, String)(Sub(w, value) w.Name = value)
        ' Each row's version value lands in m_DataVersion, which the builder's DataVersion check
        ' relies on.
        builder.SetDataVersionColumn(Of Widget)(Sub(w, value) w.m_DataVersion = value)
        Return builder.Load(conn)
    End Function

    Public Shared Function LoadAll(conn As SqlConnection) As List(Of Widget)
        ' SQL gives rows in no set order without ORDER BY, so the widgets are sorted by ID here.
        Return GetWidgetLoadBuilder().Load(conn).OrderBy(Function(w) w.ID).ToList
    End Function
End Class

''' <summary>Load options of the tests' own over Widget: a date range on Made, a name to leave out, and linked options.</summary>
Public Class WidgetLoadOptions
    Inherits BusinessEntityLoadOptions

    Public Property MadeRange As DateRangePickerState
    Public Property UseNotName As Boolean
    Public Property NotName As String
    Public Property Linked As WidgetLoadOptions
    ''' <summary>
    ''' By default the filter table is keyed on ID alone.
    ''' </summary>
    Public Property KeyColumns As BusinessEntityPropertyDescriptor() = {Widget.IDDescriptor}

    Public Function FilterTableQuery() As String
        ' The query comes from the fully populated builder, so every filter below is included.
        Return GetPopulatedQueryBuilder().GetCreateAndPopulateFilterTableQuery()
    End Function

    Protected Overrides Function GetSqlCommand() As SqlCommand
        Return New SqlCommand
    End Function

    Protected Overrides Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)
        ' Gives an empty sequence when nothing is linked.
        Return If(Linked Is Nothing, {}, {Linked})
    End Function

    Protected Overrides Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder
        Dim qb = MyBase.GetPopulatedQueryBuilder()
        qb.PrimaryTable = New LoadOptionsQueryBuilderTable With {.TableName = "Widget", .TableAlias = "w"}
        qb.PrimaryKeyColumns.AddRange(KeyColumns)
        qb.AddDateRangeFilter(Widget.MadeDescriptor, MadeRange)
        ' The name filter is added only when UseNotName is set, so NotName is ignored otherwise.
        If UseNotName Then qb.AddNotEqualsFilter(Widget.NameDescriptor, NotName)
        ' Restricts the widgets to IDs in the linked options' filter table, so linking two sets of
        ' options narrows the result to widgets that pass both.
        If Linked IsNot Nothing Then qb.AddFilter("w.ID IN (SELECT ID FROM " & Linked.FilterTableName & ")")
        Return qb
    End Function
End Class
