' Base class for a domain entity that owns a lazily loaded list of TCode child codes. It loads and
' saves its number, name, description and active flag through descriptor-based builders. Derived
' classes supply the code loader, the connectivity and the code table name, which
' GetCodeLoadOptions pairs with DomainNumber to select the codes. The code list stays Nothing
' until something reads Codes or calls a load method. The save, cancel, end-load and dirty checks
' touch codes only once that list exists, so they never load codes just to visit them.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Threading
#End Region

Public MustInherit Class DomainBase(Of TCode As CodeBase)
    Inherits BusinessEntityBaseWithSavePattern

#Region "Properties Descriptors"
    ''' <summary>
    ''' Because these are Shared members of a generic class, each closed TCode type gets its own set
    ''' of descriptors.
    ''' </summary>
    Public Shared ReadOnly DomainNumberDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DomainBase(Of TCode), Integer)(Function(x) x.DomainNumber)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DomainBase(Of TCode), String)(Function(x) x.Name)
    Public Shared ReadOnly DescriptionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DomainBase(Of TCode), String)(Function(x) x.Description)
    Public Shared ReadOnly ActiveDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DomainBase(Of TCode), Boolean)(Function(x) x.Active)
    Public Shared ReadOnly CodesDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of DomainBase(Of TCode), List(Of TCode))(Function(x) x.Codes)
#End Region

#Region "Fields"
    ''' <summary>
    ''' Nullable so that "not yet known" differs from zero; the getter fills it from the data key
    ''' when possible.
    ''' </summary>
    Private m_DomainNumber As Integer?
    Private m_Name As String
    Private m_Description As String
    ''' <summary>
    ''' New domains start active unless a load or caller sets otherwise.
    ''' </summary>
    Private m_Active As Boolean = True
    Private m_Codes As List(Of TCode)
#End Region

#Region "Abstract Methods"
    Protected MustOverride Function GetCodeLoadMethod() As Func(Of CodeLoadOptions, SqlConnection, SqlTransaction, IEnumerable(Of TCode))
    Protected MustOverride Function GetConnectivity() As ConnectivitySqlConnection
    Protected MustOverride Function GetCodeDatabaseTableName() As String
#End Region

#Region "Primary Key"
    Protected Overrides Function GetNewDataKey() As DataKey
        Dim newDataKey As New DataKey(Of Integer)
        ' Reads the DomainNumber getter, so building a key throws when neither a number nor an
        ' initialised data key exists.
        newDataKey.Element1 = newDataKey.GetNewElement(DomainNumberDescriptor, DomainNumber)
        Return newDataKey
    End Function

    <BusinessEntityPropertyDescriptor(SqlDbType.Int)>
    Public Property DomainNumber As Integer
        Get
            If Not m_DomainNumber.HasValue Then
                ' The number is taken from the data key once and cached, so later key changes are
                ' not picked up while a value is held.
                m_DomainNumber = If(IsDataKeyInitialised(), GetDataKey(Of Integer).Element1.Value, CType(Nothing, Integer?))
                If Not m_DomainNumber.HasValue Then
                    Throw New NullReferenceException("Domain Number uninitialized.")
                End If
            End If
            Return m_DomainNumber.Value
        End Get
        Set(value As Integer)
            ' The first assignment always raises a change because a Nothing field never equals a
            ' value; after that only a different number does.
            If Not Object.Equals(m_DomainNumber, value) Then
                m_DomainNumber = value
                OnPropertyChanged(DomainNumberDescriptor)
            End If
        End Set
    End Property
#End Region

#Region "UI Properties"
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=50)>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            ' Only non-empty values are trimmed, so "  Sales " is stored as "Sales", and setting
            ' "Sales" again afterwards raises no change.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If Not String.Equals(Me.Name, value) Then
                m_Name = value
                ' Validation runs after the value is stored, against the descriptor with its
                ' 50-character limit.
                ValidateStringProperty(NameDescriptor, Me.Name)
                OnPropertyChanged(NameDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=500)>
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If Not String.Equals(Me.Description, value) Then
                m_Description = value
                ValidateStringProperty(DescriptionDescriptor, Me.Description)
                OnPropertyChanged(DescriptionDescriptor)
            End If
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
    Public Overloads Property Active() As Boolean
        Get
            Return m_Active
        End Get
        Set(ByVal value As Boolean)
            ' A change is raised only when the flag actually flips.
            If Not Object.Equals(Me.Active, value) Then
                m_Active = value
                OnPropertyChanged(ActiveDescriptor)
            End If
        End Set
    End Property
#End Region

#Region "Codes Child List"
    <BusinessEntityPropertyDescriptor()>
    Public ReadOnly Property Codes As List(Of TCode)
        Get
            ' Reading Codes triggers the late load, so any caller of this property may hit the
            ' database.
            EnsureCodesAreLateLoaded()
            Return m_Codes
        End Get
    End Property

    Public Overrides ReadOnly Property ShouldSaveEntity As Boolean
        Get
            ' The code check is guarded by the field, so asking whether to save never loads codes.
            Return MyBase.ShouldSaveEntity Or (m_Codes IsNot Nothing AndAlso Codes.Any(Function(c) c.ShouldSaveEntity))
        End Get
    End Property

    Public Function GetCode(ByVal codeNumber As Integer) As TCode
        ' Returns Nothing when no loaded code has that number, after loading codes if needed.
        Return Codes.FirstOrDefault(Function(c) c.CodeNumber = codeNumber)
    End Function

    Protected Overrides Sub CancelSaveEntityInternal()
        MyBase.CancelSaveEntityInternal()
        ' Cancelling and ending a save reach only codes that have already been loaded.
        If m_Codes IsNot Nothing Then Codes.ForEach(Sub(c As TCode) c.CancelSaveEntity())
    End Sub

    Protected Overrides Sub EndSaveEntityInternal()
        MyBase.EndSaveEntityInternal()
        If m_Codes IsNot Nothing Then Codes.ForEach(Sub(c As TCode) c.EndSaveEntity())
    End Sub

    Protected Overrides Sub EndLoadEntityInternal()
        MyBase.EndLoadEntityInternal()
        If m_Codes IsNot Nothing Then Codes.ForEach(Sub(c As TCode) c.EndLoadEntity())
    End Sub

    Public Function EnsureCodesAreLateLoaded(Optional ByVal sqlconn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing) As Boolean
        ' The token given to the loader is not passed on; the result tells ReloadCodes whether
        ' this call performed the load.
        Return LateLoadHelper.EnsureListIsLateLoaded(Me,
            Function(sqlCon As SqlConnection, sqlTran As SqlTransaction, token As CancellationToken) GetCodeLoadMethod().Invoke(GetCodeLoadOptions(), sqlCon, sqlTran),
            m_Codes, CodesDescriptor, GetConnectivity, sqlconn, sqlTrans)
    End Function


    Public Sub ReloadCodes(Optional ByVal sqlConn As SqlConnection = Nothing, Optional ByVal sqlTrans As SqlTransaction = Nothing)
        ' If this call did the first load, that load already counts as the reload, so nothing more
        ' happens.
        If Not EnsureCodesAreLateLoaded(sqlConn, sqlTrans) Then
            ' the codes have already been loaded before
            If sqlConn Is Nothing Then
                ' Opens its own connection and recurses with it; the inner call finds the codes
                ' loaded and takes the direct-load branch, with no transaction.
                Using connection = GetConnectivity.GetSqlConnection()
                    connection.Open()
                    ReloadCodes(connection)
                End Using
            Else
                ' Replaces the list wholesale, so unsaved changes on the old code objects are
                ' discarded and no change is raised here.
                m_Codes = GetCodeLoadMethod().Invoke(GetCodeLoadOptions(), sqlConn, sqlTrans).ToList()
            End If
        End If
    End Sub

    Protected Overridable Function GetCodeLoadOptions() As CodeLoadOptions
        ' Reads DomainNumber, so loading codes for a domain with no number throws.
        Return New CodeLoadOptions With {.DomainNumber = DomainNumber, .CodeDatabaseTableName = GetCodeDatabaseTableName()}
    End Function
#End Region

#Region "Load"
    Protected Shared Function GetLoadBuilder(Of TDomain As {DomainBase(Of TCode), New})(ByVal commandTimeout As Integer?) As SqlLoadBuilderWithContext(Of TDomain)
        Dim loadBuilderWithContext As SqlLoadBuilderWithContext(Of TDomain) = BusinessEntityBaseWithSavePattern.GetLoadBuilder(Of TDomain)()
        ' Each row creates a TDomain through its parameterless constructor, and the DomainNumber
        ' column fills the first key element.
        loadBuilderWithContext.GetAndSetEntityFactory(Of Integer)(Function() Activator.CreateInstance(Of TDomain), False).AddDataKeyElement(Of Integer)(DomainNumberDescriptor, (Sub(key, valueFromDatabse) key.Element1 = valueFromDatabse))
        loadBuilderWithContext.CommandTimeout = commandTimeout
        ' Loaded values go through the property setters, so trimming, validation and change
        ' notification apply to database values too.
        loadBuilderWithContext.AddColumn(Of String, TDomain)(NameDescriptor, Sub(x, valueFromDatabase) x.Name = valueFromDatabase)
        loadBuilderWithContext.AddColumn(Of String, TDomain)(DescriptionDescriptor, Sub(x, valueFromDatabase) x.Description = valueFromDatabase)
        loadBuilderWithContext.AddColumn(Of Boolean, TDomain)(ActiveDescriptor, Sub(x, valueFromDatabase) x.Active = valueFromDatabase)
        Return loadBuilderWithContext.GetSelf()
    End Function
#End Region

#Region "Save"
    Protected Overrides Function GetSaveBuilder() As SqlBuilder
        Dim saveBuilder = MyBase.GetSaveBuilder()

        ' DomainNumber is the primary key column, so saving needs an initialised number.
        saveBuilder.AddColumn(DomainNumberDescriptor, DomainNumber).IsPrimaryKeyColumn = True
        saveBuilder.AddColumn(NameDescriptor, Me.Name)
        saveBuilder.AddColumn(DescriptionDescriptor, Me.Description)
        saveBuilder.AddColumn(ActiveDescriptor, Me.Active)

        Return saveBuilder.GetSelf()
    End Function

    Protected Overrides Function SaveDependencies(sqlConn As SqlConnection, Optional sqlTrans As SqlTransaction = Nothing) As Integer
        SaveDependencies = MyBase.SaveDependencies(sqlConn, sqlTrans)
        ' Codes are saved after the base dependencies on the same connection and transaction, and
        ' their count is added to the total.
        If m_Codes IsNot Nothing Then SaveDependencies += SaveEntities(Codes, sqlConn, sqlTrans)
    End Function
#End Region

End Class
