''' <summary>
''' Abstract base for code-table entities keyed by two integers, a domain number and a code number.
''' Each carries a name, description and active flag, plus fourteen generic nullable slots: five
''' strings, three integers, three booleans and three UTC dates. Shared property descriptors link
''' each property to its column and are reused by the load builder, the save builder, the setters'
''' change notifications and IsPropertyUsedInClass. Loaded rows pass through the public setters, so
''' trimming and change checks apply to database values too. The key properties read the data key
''' lazily, and GetNewDataKey builds a new key from them.
''' </summary>
Public MustInherit Class CodeBase
    Inherits BusinessEntityBaseWithSavePattern

#Region "Property Descriptors"
    ''' <summary>
    ''' Each descriptor is created once per type from a lambda naming its property. The load
    ''' builder, save builder, OnPropertyChanged and IsPropertyUsedInClass all use the same
    ''' instance. IsPropertyUsedInClass matches by reference, so each descriptor must stay a single
    ''' shared field and never be rebuilt on demand.
    ''' </summary>
    Public Shared ReadOnly DomainNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.DomainNumber)
    Public Shared ReadOnly CodeNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.CodeNumber)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.Name)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.Description)
    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.Active)
    Public Shared ReadOnly Boolean1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.Boolean1)
    Public Shared ReadOnly Boolean2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.Boolean2)
    Public Shared ReadOnly Boolean3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.Boolean3)
    Public Shared ReadOnly AuditDate1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.AuditDate1)
    Public Shared ReadOnly AuditDate2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.AuditDate2)
    Public Shared ReadOnly AuditDate3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.AuditDate3)
    Public Shared ReadOnly String1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.String1)
    Public Shared ReadOnly String2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.String2)
    Public Shared ReadOnly String3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.String3)
    Public Shared ReadOnly String4Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.String4)
    Public Shared ReadOnly String5Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.String5)
    Public Shared ReadOnly Integer1Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.Integer1)
    Public Shared ReadOnly Integer2Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.Integer2)
    Public Shared ReadOnly Integer3Descriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(x As CodeBase) x.Integer3)
#End Region

    ''' <summary>
    ''' Builds a two-part key from the current DomainNumber and CodeNumber. Reading them here runs
    ''' their lazy getters, so a key that was never set still produces elements, with 0 where
    ''' nothing was assigned.
    ''' </summary>
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim dataKey As New DataKey(Of Integer, Integer)
        ' Element1 holds the domain and Element2 the code. The DomainNumber and CodeNumber getters
        ' and the load builder's key mappings assume this order, so all of them must change
        ' together.
        dataKey.Element1 = dataKey.GetNewElement(DomainNumberDescriptor, DomainNumber)
        dataKey.Element2 = dataKey.GetNewElement(CodeNumberDescriptor, CodeNumber)
        Return dataKey
    End Function

#Region "Properties"
    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property DomainNumber As Integer
        Get
            ' The backing field starts empty, so the first read fills it from the data key, or
            ' with 0 if no key is initialised. For an entity loaded with key (3, 7), the first
            ' read returns 3 and caches it. Later reads return the cached 3 even if the key
            ' changes, until the setter assigns a new number.
            If Not m_DomainNumber.HasValue Then
                m_DomainNumber = If(IsDataKeyInitialised, GetDataKey(Of Integer, Integer)().Element1.Value, 0)
                If Not m_DomainNumber.HasValue Then
                    Throw New NullReferenceException("Domain Number uninitialized.")
                End If
            End If
            Return m_DomainNumber.Value
        End Get
        Set(ByVal value As Integer)
            ' Object.Equals on the boxed nullable and the boxed value is False while the field is
            ' empty. So the first assignment always raises a change, even if the value matches
            ' what the key would have supplied.
            If Not Equals(m_DomainNumber, value) Then
                m_DomainNumber = value
                OnPropertyChanged(DomainNumberDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_DomainNumber As Integer?

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property CodeNumber As Integer
        Get
            ' Works like the DomainNumber getter but reads Element2 of the key. A new entity with
            ' no key and no assigned code reads as 0.
            If Not m_CodeNumber.HasValue Then
                m_CodeNumber = If(IsDataKeyInitialised, GetDataKey(Of Integer, Integer)().Element2.Value, 0)
                If Not m_CodeNumber.HasValue Then
                    Throw New NullReferenceException("Domain Number uninitialized.")
                End If
            End If
            Return m_CodeNumber.Value
        End Get
        Set(ByVal value As Integer)
            ' The comparison is against the backing field, not the getter. So an assignment before
            ' any read does not trigger the lazy key lookup.
            If Not Equals(m_CodeNumber, value) Then
                m_CodeNumber = value
                OnPropertyChanged(CodeNumberDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_CodeNumber As Integer?

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=100)>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            ' Null and empty input are kept as they are, and anything else is trimmed. "  Blue  "
            ' is stored as "Blue", and "   " becomes the empty string, not null.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            ' The trimmed value is compared with the current one, so assigning " Blue" over "Blue"
            ' is not a change. String.Equals treats null and "" as different, so switching between
            ' them does raise a change.
            If Not String.Equals(Name, value) Then
                m_Name = value
                ' The field is written before validation, so ValidateStringProperty sees the new
                ' trimmed value through the getter. The change notification is raised only after
                ' validation returns.
                ValidateStringProperty(NameDescriptor, Name)
                OnPropertyChanged(NameDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_Name As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823)>
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            ' Same trim-then-compare sequence as Name, but the descriptor allows a much larger
            ' maximum length.
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(Description, value) Then
                m_Description = value
                ValidateStringProperty(DescriptionDescriptor, Description)
                OnPropertyChanged(DescriptionDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_Description As String

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Property Active As Boolean
        Get
            Return m_Active
        End Get
        Set(ByVal value As Boolean)
            If Not Equals(Active, value) Then
                m_Active = value
                OnPropertyChanged(ActiveDescriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    ''' <summary>
    ''' A newly constructed entity starts active. When rows are loaded, the Active column overwrites
    ''' this default.
    ''' </summary>
    Private m_Active As Boolean = True

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True)>
    Public Property Boolean1 As Boolean?
        Get
            Return m_Boolean1
        End Get
        Set(ByVal value As Boolean?)
            ' This setter compares against the field while the other nullable setters compare
            ' against the getter. Both read the same field, so the result is the same.
            If Not Equals(m_Boolean1, value) Then
                m_Boolean1 = value
                OnPropertyChanged(Boolean1Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_Boolean1 As Boolean?

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True)>
    Public Property Boolean2 As Boolean?
        Get
            Return m_Boolean2
        End Get
        Set(ByVal value As Boolean?)
            If Not Equals(Boolean2, value) Then
                m_Boolean2 = value
                OnPropertyChanged(Boolean2Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_Boolean2 As Boolean?

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit, IsNullable:=True)>
    Public Property Boolean3 As Boolean?
        Get
            Return m_Boolean3
        End Get
        Set(ByVal value As Boolean?)
            If Not Equals(Boolean3, value) Then
                m_Boolean3 = value
                OnPropertyChanged(Boolean3Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_Boolean3 As Boolean?

    ''' <summary>
    ''' The database column name differs from the property name. The load and save builders use
    ''' AddUtcDateColumn for these dates, not AddColumn.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="AuditDate1UTC", IsNullable:=True)>
    Public Property AuditDate1 As Date?
        Get
            Return m_AuditDate1
        End Get
        Set(ByVal value As Date?)
            If Not Equals(AuditDate1, value) Then
                m_AuditDate1 = value
                OnPropertyChanged(AuditDate1Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_AuditDate1 As Date?

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="AuditDate2UTC", IsNullable:=True)>
    Public Property AuditDate2 As Date?
        Get
            Return m_AuditDate2
        End Get
        Set(ByVal value As Date?)
            If Not Equals(AuditDate2, value) Then
                m_AuditDate2 = value
                OnPropertyChanged(AuditDate2Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_AuditDate2 As Date?

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, DatabaseColumnName:="AuditDate3UTC", IsNullable:=True)>
    Public Property AuditDate3 As Date?
        Get
            Return m_AuditDate3
        End Get
        Set(ByVal value As Date?)
            If Not Equals(AuditDate3, value) Then
                m_AuditDate3 = value
                OnPropertyChanged(AuditDate3Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_AuditDate3 As Date?

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True)>
    Public Property String1 As String
        Get
            Return m_String1
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            ' String1 to String5 follow the same trim, compare, store, validate and notify order
            ' as Name, but allow null.
            If Not String.Equals(String1, value) Then
                m_String1 = value
                ValidateStringProperty(String1Descriptor, String1)
                OnPropertyChanged(String1Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_String1 As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True)>
    Public Property String2 As String
        Get
            Return m_String2
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(String2, value) Then
                m_String2 = value
                ValidateStringProperty(String2Descriptor, String2)
                OnPropertyChanged(String2Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_String2 As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True)>
    Public Property String3 As String
        Get
            Return m_String3
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(String3, value) Then
                m_String3 = value
                ValidateStringProperty(String3Descriptor, String3)
                OnPropertyChanged(String3Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_String3 As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True)>
    Public Property String4 As String
        Get
            Return m_String4
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(String4, value) Then
                m_String4 = value
                ValidateStringProperty(String4Descriptor, String4)
                OnPropertyChanged(String4Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_String4 As String

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=1073741823, IsNullable:=True)>
    Public Property String5 As String
        Get
            Return m_String5
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                value = value.Trim()
            End If
            If Not String.Equals(String5, value) Then
                m_String5 = value
                ValidateStringProperty(String5Descriptor, String5)
                OnPropertyChanged(String5Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_String5 As String

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property Integer1 As Integer?
        Get
            Return m_Integer1
        End Get
        Set(ByVal value As Integer?)
            If Not Equals(Integer1, value) Then
                m_Integer1 = value
                OnPropertyChanged(Integer1Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_Integer1 As Integer?

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property Integer2 As Integer?
        Get
            Return m_Integer2
        End Get
        Set(ByVal value As Integer?)
            If Not Equals(Integer2, value) Then
                m_Integer2 = value
                OnPropertyChanged(Integer2Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_Integer2 As Integer?

    <BusinessEntityPropertyDescriptor(SqlDbType.Int, IsNullable:=True)>
    Public Property Integer3 As Integer?
        Get
            Return m_Integer3
        End Get
        Set(ByVal value As Integer?)
            If Not Equals(Integer3, value) Then
                m_Integer3 = value
                OnPropertyChanged(Integer3Descriptor, PropertyChangeBehaviourEnum.DefaultBehaviour)
            End If
        End Set
    End Property
    Private m_Integer3 As Integer?
#End Region

#Region "Code Loadbuilder"
    ''' <summary>
    ''' TCode must be a concrete CodeBase with a parameterless constructor, because the entity
    ''' factory creates each row's object with New TCode.
    ''' </summary>
    Protected Shared Function GetLoadBuilder(Of TCode As {New, CodeBase})(commandTimeout As Integer?) As SqlLoadBuilderWithContext(Of TCode)
        Dim sqlLoadBuilder = BusinessEntityBaseWithSavePattern.GetLoadBuilder(Of TCode)()
        With sqlLoadBuilder
            ' A null timeout is passed through as it is to the builder.
            .CommandTimeout = commandTimeout
            ' Creates a TCode per row and fills its two-part integer key from the descriptors
            ' below. The key is set before any column setter runs, so the DomainNumber and
            ' CodeNumber getters can read it.
            With .GetAndSetEntityFactory(Of Integer, Integer)(Function() New TCode, True)
                ' The domain column goes into Element1 and the code column into Element2, matching
                ' GetNewDataKey and the key getters.
                .AddDataKeyElement(DomainNumberDescriptor, Sub(dataKey As DataKey(Of Integer, Integer), valueFromDatabse As DataKeyElement(Of Integer)) dataKey.Element1 = valueFromDatabse)
                .AddDataKeyElement(CodeNumberDescriptor, Sub(dataKey As DataKey(Of Integer, Integer), valueFromDatabse As DataKeyElement(Of Integer)) dataKey.Element2 = valueFromDatabse)
            End With
            ' Each mapping assigns through the public property, so database strings are trimmed
            ' and compared, and they fire OnPropertyChanged just like user edits.
            .AddColumn(NameDescriptor, Sub(x As TCode, valueFromDatabase As String) x.Name = valueFromDatabase)
            .AddColumn(DescriptionDescriptor, Sub(x As TCode, valueFromDatabase As String) x.Description = valueFromDatabase)
            .AddColumn(ActiveDescriptor, Sub(x As TCode, valueFromDatabase As Boolean) x.Active = valueFromDatabase)
            .AddColumn(String1Descriptor, Sub(x As TCode, valueFromDatabase As String) x.String1 = valueFromDatabase)
            .AddColumn(String2Descriptor, Sub(x As TCode, valueFromDatabase As String) x.String2 = valueFromDatabase)
            .AddColumn(String3Descriptor, Sub(x As TCode, valueFromDatabase As String) x.String3 = valueFromDatabase)
            .AddColumn(String4Descriptor, Sub(x As TCode, valueFromDatabase As String) x.String4 = valueFromDatabase)
            .AddColumn(String5Descriptor, Sub(x As TCode, valueFromDatabase As String) x.String5 = valueFromDatabase)
            .AddColumn(Integer1Descriptor, Sub(x As TCode, valueFromDatabase As Integer?) x.Integer1 = valueFromDatabase)
            .AddColumn(Integer2Descriptor, Sub(x As TCode, valueFromDatabase As Integer?) x.Integer2 = valueFromDatabase)
            .AddColumn(Integer3Descriptor, Sub(x As TCode, valueFromDatabase As Integer?) x.Integer3 = valueFromDatabase)
            .AddColumn(Boolean1Descriptor, Sub(x As TCode, valueFromDatabase As Boolean?) x.Boolean1 = valueFromDatabase)
            .AddColumn(Boolean2Descriptor, Sub(x As TCode, valueFromDatabase As Boolean?) x.Boolean2 = valueFromDatabase)
            .AddColumn(Boolean3Descriptor, Sub(x As TCode, valueFromDatabase As Boolean?) x.Boolean3 = valueFromDatabase)
            ' The three audit dates use the UTC date mapping, which matches the UTC column names
            ' declared on their properties.
            .AddUtcDateColumn(AuditDate1Descriptor, Sub(x As TCode, valueFromDatabase As Date?) x.AuditDate1 = valueFromDatabase)
            .AddUtcDateColumn(AuditDate2Descriptor, Sub(x As TCode, valueFromDatabase As Date?) x.AuditDate2 = valueFromDatabase)
            .AddUtcDateColumn(AuditDate3Descriptor, Sub(x As TCode, valueFromDatabase As Date?) x.AuditDate3 = valueFromDatabase)
        End With
        ' GetSelf returns the builder typed for TCode, so derived classes can add their own
        ' columns before loading.
        Return sqlLoadBuilder.GetSelf()
    End Function
#End Region

#Region "Save Patter Implementations"
    ''' <summary>
    ''' Writes every column this class declares, on top of whatever the base builder already holds.
    ''' The save list mirrors the load list in GetLoadBuilder, so a new property must be added to
    ''' both.
    ''' </summary>
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim sqlBuilder = MyBase.GetSaveBuilder()
        ' Both key columns are marked as primary key, so together they identify the row. Reading
        ' DomainNumber and CodeNumber here runs the lazy getters, so an entity with no key and no
        ' assigned numbers writes 0 for both.
        sqlBuilder.AddColumn(DomainNumberDescriptor, DomainNumber).IsPrimaryKeyColumn = True
        sqlBuilder.AddColumn(CodeNumberDescriptor, CodeNumber).IsPrimaryKeyColumn = True
        ' Name and Description are passed as they were after trimming. A value cleared to "" is
        ' written as an empty string, not null.
        sqlBuilder.AddColumn(NameDescriptor, Name)
        sqlBuilder.AddColumn(DescriptionDescriptor, Description)
        sqlBuilder.AddColumn(ActiveDescriptor, Active)
        sqlBuilder.AddColumn(String1Descriptor, String1)
        sqlBuilder.AddColumn(String2Descriptor, String2)
        sqlBuilder.AddColumn(String3Descriptor, String3)
        sqlBuilder.AddColumn(String4Descriptor, String4)
        sqlBuilder.AddColumn(String5Descriptor, String5)
        sqlBuilder.AddColumn(Integer1Descriptor, Integer1)
        sqlBuilder.AddColumn(Integer2Descriptor, Integer2)
        sqlBuilder.AddColumn(Integer3Descriptor, Integer3)
        sqlBuilder.AddColumn(Boolean1Descriptor, Boolean1)
        sqlBuilder.AddColumn(Boolean2Descriptor, Boolean2)
        sqlBuilder.AddColumn(Boolean3Descriptor, Boolean3)
        ' AddUtcDateColumn is used here as well, so saving and loading handle these dates the same
        ' way.
        sqlBuilder.AddUtcDateColumn(AuditDate1Descriptor, AuditDate1)
        sqlBuilder.AddUtcDateColumn(AuditDate2Descriptor, AuditDate2)
        sqlBuilder.AddUtcDateColumn(AuditDate3Descriptor, AuditDate3)
        ' Returns the builder through GetSelf, as the load builder does.
        Return sqlBuilder.GetSelf()
    End Function
#End Region

    ''' <summary>
    ''' Returns False for exactly fourteen descriptors: String1 to String5, Integer1 to Integer3,
    ''' Boolean1 to Boolean3 and AuditDate1 to AuditDate3. The intent is ignored for these fourteen.
    ''' Every other descriptor, including the key, Name, Description and Active, gets the base class
    ''' answer.
    ''' </summary>
    Protected Shared Function IsPropertyUsedInClass(propertyDescriptor As BusinessEntityPropertyDescriptor, intent As IsPropertyUsedIntentEnum) As Boolean
        ' ReferenceEquals compares object identity. A descriptor only matches if it is the same
        ' shared instance declared above; an equal but separately built descriptor does not.
        If ReferenceEquals(propertyDescriptor, String1Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, String2Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, String3Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, String4Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, String5Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, Integer1Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, Integer2Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, Integer3Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, Boolean1Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, Boolean2Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, Boolean3Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, AuditDate1Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, AuditDate2Descriptor) Then
            Return False
        End If
        If ReferenceEquals(propertyDescriptor, AuditDate3Descriptor) Then
            Return False
        End If
        ' Reached only when the descriptor is none of the generic slots; intent is passed through
        ' unchanged.
        Return BusinessEntityBaseWithSavePattern.IsPropertyUsedInClass(propertyDescriptor, intent)
    End Function

    ''' <summary>
    ''' Each concrete code type must implement reloading. Both the connection and the transaction
    ''' are optional and default to Nothing.
    ''' </summary>
    Public MustOverride Sub ReloadFromDatabase(Optional sqlconn As SqlClient.SqlConnection = Nothing, Optional sqlTrans As SqlClient.SqlTransaction = Nothing)
End Class
