''' <summary>An entity of the tests' own: validated properties, children, and permission tokens.</summary>
<ClassPermissionToken(PermissionCodeEnum.Jobs_RemoveJobs_RemoveJob)>
Public Class Person
    Inherits BusinessEntityBase

    ''' <summary>
    ''' Each descriptor is built once from a property lambda and passed to OnPropertyChanged, the
    ''' validators and the list permission checks, so each property reports under one shared
    ''' descriptor.
    ''' </summary>
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.Name)
    Public Shared ReadOnly AgeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.Age)
    Public Shared ReadOnly SalaryDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.Salary)
    Public Shared ReadOnly BornDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.Born)
    Public Shared ReadOnly EmailDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.Email)
    Public Shared ReadOnly CopyToDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.CopyTo)
    Public Shared ReadOnly AbnDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.Abn)
    Public Shared ReadOnly NicknameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.Nickname)
    Public Shared ReadOnly ChildrenDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.Children)

    ''' <summary>The permission group the application works under.</summary>
    Public Shared Property Group As CsPermissionGroup

    ''' <summary>
    ''' Backing fields; the nullable ones let a value be absent rather than zero.
    ''' </summary>
    Private m_Name As String
    Private m_Age As Integer?
    Private m_Salary As Decimal?
    Private m_Born As Date?
    Private m_Email As String
    Private m_CopyTo As String
    Private m_Abn As String
    Private m_Nickname As String

    ''' <summary>
    ''' Validation reads these rules: a name of 2 to 20 characters. Setting it needs the EditStatus
    ''' permission.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=20, MinLength:=2)>
    <PropertyPermissionToken(PermissionCodeEnum.Jobs_EditJobs_EditJobDetails_EditStatus)>
    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            ' OnPropertyChanging runs before the field changes and OnPropertyChanged after it,
            ' with the descriptor. Name is the only setter here that raises both.
            OnPropertyChanging()
            m_Name = value
            OnPropertyChanged(NameDescriptor)
        End Set
    End Property

    ''' <summary>
    ''' The allowed range is 0 to 150, or no value. Its token is tied to OrdersViewValues, which E3
    ''' grants before Age can be read.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Int, MinInteger:=0, MaxInteger:=150, IsNullable:=True)>
    <PropertyPermissionToken(PermissionCodeEnum.Jobs_DatabuildInformation_OrdersViewValues)>
    Public Property Age As Integer?
        Get
            Return m_Age
        End Get
        Set(value As Integer?)
            m_Age = value
            OnPropertyChanged(AgeDescriptor)
        End Set
    End Property

    ''' <summary>
    ''' No token, so permission checks do not guard it. Values run from 0 to 1000 with scale 2, and
    ''' the requirement is Preferred.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.Decimal, MinDecimalValue:=0, MaxDecimalValue:=1000, Scale:=2, IsNullable:=True, BusinessRequirement:=ValidationRequirementEnum.Preferred)>
    Public Property Salary As Decimal?
        Get
            Return m_Salary
        End Get
        Set(value As Decimal?)
            m_Salary = value
            OnPropertyChanged(SalaryDescriptor)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.DateTime, IsNullable:=True)>
    Public Property Born As Date?
        Get
            Return m_Born
        End Get
        Set(value As Date?)
            m_Born = value
            OnPropertyChanged(BornDescriptor)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True)>
    Public Property Email As String
        Get
            Return m_Email
        End Get
        Set(value As String)
            m_Email = value
            OnPropertyChanged(EmailDescriptor)
        End Set
    End Property

    ''' <summary>
    ''' Up to 200 characters. Validate checks it with the multiple-address validator, whereas Email
    ''' goes through the single-address one.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, MaxLength:=200, IsNullable:=True)>
    Public Property CopyTo As String
        Get
            Return m_CopyTo
        End Get
        Set(value As String)
            m_CopyTo = value
            OnPropertyChanged(CopyToDescriptor)
        End Set
    End Property

    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True)>
    Public Property Abn As String
        Get
            Return m_Abn
        End Get
        Set(value As String)
            m_Abn = value
            OnPropertyChanged(AbnDescriptor)
        End Set
    End Property

    ''' <summary>
    ''' Marked Preferred. Validate passes only whether the value is empty, so Nothing and the empty
    ''' string count alike.
    ''' </summary>
    <BusinessEntityPropertyDescriptor(SqlDbType.NVarChar, IsNullable:=True, BusinessRequirement:=ValidationRequirementEnum.Preferred)>
    Public Property Nickname As String
        Get
            Return m_Nickname
        End Get
        Set(value As String)
            m_Nickname = value
            OnPropertyChanged(NicknameDescriptor)
        End Set
    End Property

    ''' <summary>
    ''' Initialised once and read-only, so the list is never Nothing and cannot be replaced. Its
    ''' token governs adding to and removing from it, as E3 checks with CanAddItemToList and
    ''' CanRemoveItemFromList.
    ''' </summary>
    <BusinessEntityPropertyDescriptor()>
    <PropertyPermissionToken(PermissionCodeEnum.Contacts_EditContacts_OtherSalespersons_ContactProfile_EditContactCategories)>
    Public ReadOnly Property Children As New List(Of Person)

    ''' <summary>
    ''' The body is empty; the method exists for its token, which CanAccessMethod tests.
    ''' </summary>
    <MethodPermissionToken(PermissionCodeEnum.Jobs_AddJobs)>
    Public Sub Promote()
    End Sub

    ''' <summary>
    ''' Runs each property through the validator for its type, together with its descriptor, then
    ''' validates each child in turn, so validation descends through the whole tree of children.
    ''' </summary>
    Public Overrides Sub Validate()
        ValidateStringProperty(NameDescriptor, Name)
        ValidateIntegerProperty(AgeDescriptor, Age)
        ValidateDecimalProperty(SalaryDescriptor, Salary)
        ValidateDateProperty(BornDescriptor, Born)
        ValidateSingleEmailProperty(EmailDescriptor, Email)
        ValidateMultipleEmailProperty(CopyToDescriptor, CopyTo)
        ValidateAbnProperty(AbnDescriptor, Abn)
        ValidateNullableProperty(NicknameDescriptor, String.IsNullOrEmpty(Nickname))
        Children.ForEach(Sub(c) c.Validate())
    End Sub

    ''' <summary>
    ''' Exposes the children with their descriptor as the sub-collection for data validation. Cast
    ''' turns the Person list into the base-type sequence the signature needs.
    ''' </summary>
    Protected Overrides Function GetDataValidationSubCollections() As IEnumerable(Of Tuple(Of BusinessEntityPropertyDescriptor, IEnumerable(Of BusinessEntityBase)))
        Return {Tuple.Create(ChildrenDescriptor, Children.Cast(Of BusinessEntityBase))}
    End Function

    ''' <summary>
    ''' Every Person resolves permissions against the shared Group; when Group is Nothing, E3 shows
    ''' the Set check passing.
    ''' </summary>
    Protected Overrides Function GetCalculatablePermissionGroup() As CsPermissionGroup
        Return Group
    End Function

    ''' <summary>Marks the person as loaded from storage, as a load builder does.</summary>
    Public Sub LoadAs(name As String)
        ' Name is assigned between BeginLoadEntity and EndLoadEntity. TestGroup uses the same
        ' bracket for SystemCode, and Q8 uses it before AddFromDataBase.
        BeginLoadEntity()
        Me.Name = name
        EndLoadEntity()
    End Sub
End Class

''' <summary>A permission group of the tests' own; a system group's code is set while it loads.</summary>
Public Class TestGroup
    Inherits CsPermissionGroup

    ''' <summary>
    ''' Name is assigned before the system code, because P2 shows that a system group refuses Name
    ''' sets. Without a code, the group stays an ordinary one.
    ''' </summary>
    Public Sub New(name As String, Optional systemCode As String = Nothing)
        Me.Name = name
        If systemCode IsNot Nothing Then
            BeginLoadEntity()
            Me.SystemCode = systemCode
            EndLoadEntity()
        End If
    End Sub
End Class

''' <summary>A permission retriever of the tests' own that routes Set requests on Person.</summary>
Public Class PersonRetriever
    Inherits PermissionRetriever(Of Person)
    ''' <summary>
    ''' Only Set requests for Name map to a permission, which is the EditStatus code as a string.
    ''' Any other property gives Nothing, and GetPermission then returns Nothing too.
    ''' </summary>
    Protected Overrides Function GetSetPermissionId(businessEntity As Person, permissionAssister As PropertyPermissionAssister) As String
        Return If(permissionAssister.Name = "Name", PermissionCodeEnum.Jobs_EditJobs_EditJobDetails_EditStatus.ToString, Nothing)
    End Function
    ''' <summary>
    ''' Every View request gets the same ID, which GetPermissionFromCode does not resolve, so
    ''' GetPermission returns Nothing.
    ''' </summary>
    Protected Overrides Function GetViewPermissionId(businessEntity As Person, permissionAssister As PermissionAssister) As String
        Return "NoSuchPermission"
    End Function
End Class
