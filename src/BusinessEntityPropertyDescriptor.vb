' Describes one property of a business entity, both as an attribute placed on that property and as
' the runtime metadata object read back from it. GetPropertyDescriptors reflects over a type,
' keeps the descriptor attribute of each property declared there, fills in its name, type and
' PropertyInfo, merges in the base class's descriptors and caches the dictionary per type. The
' lambda-based GetPropertyDescriptor overloads work out an owning type and a property name from an
' expression and look them up through that cache. Display names, the database column name and the
' validation requirement are derived lazily from the name and the nullability flags.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Reflection

<DebuggerDisplay("Name = {Name}")>
Public Class BusinessEntityPropertyDescriptor
    Inherits Attribute

    Public Const NVARCHAR_MAX_LENGTH As Integer = 1073741823
    Public Const VARCHAR_MAX_LENGTH As Integer = 2147483647
    Public Const VARBINARY_MAX_LENGTH As Integer = 2147483647

#Region " Private Fields "

    ''' <summary>
    ''' Set only by GetPropertyDescriptors or SetPropertyInfo; until then DeclaringType has nothing
    ''' to read.
    ''' </summary>
    Private m_PropertyInformation As PropertyInfo

    Private m_Name As String
    Private m_FriendlyName As String
    Private m_ShortFriendlyName As String
    Private m_TooltipFriendlyName As String
    Private m_DatabaseColumnName As String
    Private m_DatabaseType As SqlDbType?
    Private m_Type As Type
    ''' <summary>
    ''' Nullable so that MinLength can tell an explicit value from none; when unset, the getter
    ''' derives the value from IsNullable.
    ''' </summary>
    Private m_MinLength As Integer?

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Lets the attribute be applied with named properties only; Name and Type are filled in from
    ''' the reflected property when descriptors are loaded.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Rejects Nothing and the empty string; any name given here is replaced by the reflected
    ''' property's name when GetPropertyDescriptors loads the attribute.
    ''' </summary>
    Public Sub New(ByVal propertyName As String)
        If String.IsNullOrEmpty(propertyName) Then
            Throw New ArgumentNullException("propertyName", "Argument cannot be Nothing or empty.")
        End If
        m_Name = propertyName
    End Sub

    Public Sub New(ByVal propertyName As String, ByVal propertyType As Type)
        Me.New(propertyName)
        m_Type = propertyType
    End Sub

    Public Sub New(ByVal propertyName As String, ByVal sqlDbType As SqlDbType)
        Me.New(propertyName)
        m_DatabaseType = sqlDbType
    End Sub

    ''' <summary>
    ''' Leaves Name unset until GetPropertyDescriptors assigns it.
    ''' </summary>
    Public Sub New(ByVal sqlDbType As SqlDbType)
        m_DatabaseType = sqlDbType
    End Sub

#End Region

#Region " Public Properties "

    Public ReadOnly Property Name() As String
        <DebuggerStepThrough>
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' When nothing is stored, the first read derives a value from Name with
    ''' ToSpaceSeperatedPascalCaseString and stores it, so assigning Nothing or an empty string
    ''' makes the next read derive it again.
    ''' </summary>
    Public Property FriendlyName() As String
        <DebuggerStepThrough>
        Get
            If String.IsNullOrEmpty(m_FriendlyName) And Not (String.IsNullOrEmpty(Name)) Then
                m_FriendlyName = Name.ToSpaceSeperatedPascalCaseString
            End If
            Return m_FriendlyName
        End Get
        <DebuggerStepThrough>
        Set
            m_FriendlyName = Value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to FriendlyName and stores the result, so after its first read it no longer
    ''' follows later changes to FriendlyName.
    ''' </summary>
    Public Property ShortFriendlyName() As String
        <DebuggerStepThrough>
        Get
            If String.IsNullOrEmpty(m_ShortFriendlyName) Then
                m_ShortFriendlyName = FriendlyName
            End If
            Return m_ShortFriendlyName
        End Get
        <DebuggerStepThrough>
        Set
            m_ShortFriendlyName = Value
        End Set
    End Property

    Public ReadOnly Property ShortFriendlyLabel() As String
        <DebuggerStepThrough>
        Get
            Return ShortFriendlyName & ":"
        End Get
    End Property

    ''' <summary>
    ''' Derived once from FriendlyName with every ampersand doubled, e.g. "Terms &amp; Conditions"
    ''' becomes "Terms &amp;&amp; Conditions"; with neither a stored value nor a Name, FriendlyName
    ''' is Nothing and the Replace call throws.
    ''' </summary>
    Public Property TooltipFriendlyName() As String
        <DebuggerStepThrough>
        Get

            If String.IsNullOrEmpty(m_TooltipFriendlyName) Then

                m_TooltipFriendlyName = FriendlyName.Replace("&", "&&")

            End If

            Return m_TooltipFriendlyName

        End Get
        <DebuggerStepThrough>
        Set
            m_TooltipFriendlyName = Value
        End Set
    End Property

    ''' <summary>
    ''' Falls back to the property name whenever no non-empty column name has been assigned; the
    ''' fallback is not stored.
    ''' </summary>
    Public Property DatabaseColumnName() As String
        <DebuggerStepThrough>
        Get

            If Not String.IsNullOrEmpty(m_DatabaseColumnName) Then
                Return m_DatabaseColumnName
            End If
            Return m_Name

        End Get
        <DebuggerStepThrough>
        Set
            m_DatabaseColumnName = Value
        End Set
    End Property

    Public ReadOnly Property DatabaseType() As SqlDbType?
        <DebuggerStepThrough>
        Get
            Return m_DatabaseType
        End Get
    End Property

    Public ReadOnly Property Type() As Type
        Get
            Return m_Type
        End Get
    End Property

    ''' <summary>
    ''' Reads from the PropertyInfo, so it throws NullReferenceException on a descriptor constructed
    ''' directly rather than loaded through GetPropertyDescriptors.
    ''' </summary>
    Public ReadOnly Property DeclaringType() As Type
        Get
            Return m_PropertyInformation.DeclaringType
        End Get
    End Property

    ''' <summary>
    ''' Without an explicit value the minimum is 0 for a nullable property and 1 otherwise, e.g.
    ''' IsNullable = False gives MinLength = 1, so a blank value falls below the minimum.
    ''' </summary>
    Public Property MinLength() As Integer
        Get
            Return If(m_MinLength, If(IsNullable, 0, 1))
        End Get
        <DebuggerStepThrough>
        Set(ByVal value As Integer)
            m_MinLength = value
        End Set
    End Property

    Public Property MaxLength() As Integer = 50

    Public Property MinDate() As Date

    Public Property MaxDate() As Date = Date.MaxValue

    Public Property MinInteger() As Integer = Integer.MinValue

    Public Property MaxInteger() As Integer = Integer.MaxValue

    Public Property MinDecimal() As Decimal = Decimal.MinValue

    ''' <summary>
    ''' Attribute arguments cannot be Decimal, so these Double setters let an attribute usage set
    ''' the decimal bounds; Convert.ToDecimal throws OverflowException for values outside the
    ''' Decimal range.
    ''' </summary>
    Public WriteOnly Property MinDecimalValue() As Double
        <DebuggerStepThrough>
        Set(ByVal value As Double)
            MinDecimal = Convert.ToDecimal(value)
        End Set
    End Property

    Public Property MaxDecimal() As Decimal = Decimal.MaxValue

    Public WriteOnly Property MaxDecimalValue() As Double
        <DebuggerStepThrough>
        Set(ByVal value As Double)
            MaxDecimal = Convert.ToDecimal(value)
        End Set
    End Property

    Public Property Precision() As Byte = 0

    Public Property Scale() As Byte = 0

    Public Property IsNullable() As Boolean

    Public Property IsForeignKey() As Boolean

    Public Property EditableOffline() As Boolean

    Public Property ReloadWhenLoading() As Boolean = True

    Public Property BusinessRequirement() As ValidationRequirementEnum

#Disable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' Indicates whether the database or companion requires that data be present in order to proceed.
    ''' </summary>
    ''' <returns>Boolean indicating if data is required</returns>
#Enable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' True only when the column is neither nullable nor a foreign key, so a non-nullable foreign
    ''' key is not counted as required here.
    ''' </summary>
    Public ReadOnly Property IsDataRequired() As Boolean
        Get
            Return Not IsNullable And Not IsForeignKey
        End Get
    End Property

#Disable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' Indicates whether the IsDataRequired or BusinessRequirement should determine the validation to apply to a control on a view (mandatory, optional or advisory).
    ''' </summary>
    ''' <value>Enum</value>
    ''' <returns>Enum</returns>
#Enable Warning BC42301 ' XML comment block must immediately precede the language element to which it applies.
    ''' <summary>
    ''' A required column always yields Mandatory; otherwise the declared BusinessRequirement
    ''' decides, e.g. IsNullable = True with BusinessRequirement = Advisory yields Advisory.
    ''' </summary>
    Public ReadOnly Property ValidationRequirement() As ValidationRequirementEnum
        Get
            Return If(IsDataRequired, ValidationRequirementEnum.Mandatory, BusinessRequirement)
        End Get
    End Property

#End Region

#Region " PropertyChangedEventArgs "

    Public ReadOnly Property PropertyChangedEventArgs As PropertyChangedEventArgs
        <DebuggerStepThrough>
        Get
            ' A Static local in an instance property is kept per descriptor instance, so each
            ' descriptor builds its event args once, from the name it has at first access, and
            ' returns that same object afterwards.
            Static singleton As New PropertyChangedEventArgs(m_Name)
            Return singleton
        End Get
    End Property

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Form for a parameterless lambda over a captured instance; the owner becomes the captured
    ''' expression's type, or the runtime type when the instance is Me.
    ''' </summary>
    Public Shared Function GetPropertyDescriptor(Of TProperty)(ByVal [property] As Expression(Of Func(Of TProperty))) As BusinessEntityPropertyDescriptor
        Return GetPropertyDescriptorFromLambda([property])
    End Function

    ''' <summary>
    ''' Form for a lambda that reads the property from its own parameter; the owner is the
    ''' parameter's type TInstance.
    ''' </summary>
    Public Shared Function GetPropertyDescriptor(Of TInstance As BusinessEntityBase, TProperty) _
        (ByVal [property] As Expression(Of Func(Of TInstance, TProperty))) As BusinessEntityPropertyDescriptor

        Return GetPropertyDescriptorFromLambda([property])
    End Function

    ''' <summary>
    ''' Only a property access or a direct getter call is accepted as the lambda body; the owner
    ''' type and name it yields must then map to a descriptor, otherwise ArgumentException is
    ''' thrown.
    ''' </summary>
    Private Shared Function GetPropertyDescriptorFromLambda(Of TLambda As LambdaExpression) _
    (ByVal lambda As TLambda) As BusinessEntityPropertyDescriptor

        Dim ownerType As Type = Nothing
        Dim propertyName As String = Nothing

        If TypeOf lambda.Body Is MemberExpression Then
            Dim body = DirectCast(lambda.Body, MemberExpression)
            ' Me.Property inside a lambda is captured as a constant, so the runtime type of that
            ' instance is used, which can be a derived type.
            If TypeOf body.Expression Is ConstantExpression Then
                ownerType = DirectCast(body.Expression, ConstantExpression).Value.GetType
            ElseIf TypeOf body.Expression Is MemberExpression Or TypeOf body.Expression Is ParameterExpression Then
                ownerType = body.Expression.Type
            Else
                ownerType = body.Member.ReflectedType ' Allow for static property expressions.
            End If
            ' The member must be a property; a field access fails this cast with
            ' InvalidCastException.
            propertyName = DirectCast(body.Member, PropertyInfo).Name
        ElseIf TypeOf lambda.Body Is MethodCallExpression Then
            Dim body = DirectCast(lambda.Body, MethodCallExpression)
            Dim method = body.Method
            ownerType = body.Object.Type
            propertyName = method.Name.Replace("get_", String.Empty)
        End If

        ' Any other body shape, such as a conversion or a constant, leaves both values unset and
        ' is rejected here.
        If ownerType Is Nothing OrElse String.IsNullOrEmpty(propertyName) Then
            Throw New ArgumentException("Invalid lambda expression.", "property")
        End If

        ' The lookup includes descriptors inherited from base classes, so a property declared on a
        ' base type resolves through a derived owner.
        Dim result = GetPropertyDescriptorFromTypeAndPropertyName(ownerType, propertyName)

        If result Is Nothing Then
            Throw New ArgumentException(ownerType.Name & "." & propertyName & " does not have a Property Descriptor Attribute.")
        End If

        Return result

    End Function

    Public Shared Function GetPropertyDescriptorFromTypeAndPropertyName(ByVal propertyDeclaringType As Type, ByVal propertyName As String) _
    As BusinessEntityPropertyDescriptor

        ' Resolves through the per-type cache of GetPropertyDescriptors;
        ' GetPropertyDescriptorFromLambda treats a Nothing result as a missing attribute.
        Return GetPropertyDescriptors(propertyDeclaringType).GetValueOrDefault(propertyName)

    End Function

    Public Shared Function GetPropertyDescriptors(Of TClass As BusinessEntityBase)() As IDictionary(Of String, BusinessEntityPropertyDescriptor)
        Return GetPropertyDescriptors(GetType(TClass))
    End Function

    ''' <summary>
    ''' Builds and caches, per type, a name-keyed dictionary of the descriptors declared on that
    ''' type plus those inherited from its base types. The returned dictionary is the cached
    ''' instance, shared by every caller for that type, so it must not be modified.
    ''' </summary>
    Public Shared Function GetPropertyDescriptors(ByVal classType As Type) As IDictionary(Of String, BusinessEntityPropertyDescriptor)
        Static lookupFlags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static

        ' Add to dictionary.
        Static _Cache As ConcurrentDictionary(Of Type, Dictionary(Of String, BusinessEntityPropertyDescriptor))

        ' The cache is created lazily; CompareExchange installs the new dictionary only if no
        ' other thread has done so first, so all threads end up using the same instance.
        If _Cache Is Nothing Then Threading.Interlocked.CompareExchange(_Cache, New ConcurrentDictionary(Of Type, Dictionary(Of String, BusinessEntityPropertyDescriptor)), Nothing)

        Dim result As Dictionary(Of String, BusinessEntityPropertyDescriptor) = Nothing

        If Not _Cache.TryGetValue(classType, result) Then

            result = New Dictionary(Of String, BusinessEntityPropertyDescriptor)

            ' Only properties declared directly on this type are read here; inherited ones come
            ' from the recursive call for the base type, which has its own cache entry.
            For Each reflectedProperty As PropertyInfo In _
            classType.GetProperties(lookupFlags).Where(Function(p) p.DeclaringType Is classType)

                ' More than one descriptor attribute on the same property makes SingleOrDefault
                ' throw InvalidOperationException.
                Dim propertyDescriptor =
                reflectedProperty.GetCustomAttributes(inherit:=False).OfType(Of BusinessEntityPropertyDescriptor).SingleOrDefault

                If propertyDescriptor IsNot Nothing Then

                    propertyDescriptor.m_PropertyInformation = reflectedProperty ' Assign reflection information to descriptor.
                    ' The reflected name overrides any name passed to the constructor, so the
                    ' dictionary key and Name always match the actual property.
                    propertyDescriptor.m_Name = reflectedProperty.Name
                    propertyDescriptor.m_Type = reflectedProperty.PropertyType

                    result.Add(propertyDescriptor.Name, propertyDescriptor)

                End If

            Next

            ' Recursion stops at BusinessEntityBase or at a type with no base, so
            ' BusinessEntityBase's own descriptors are included but nothing above it is scanned;
            ' sibling derived types reuse the same cached base entries.
            Dim baseClassProperties = If(classType Is GetType(BusinessEntityBase) OrElse classType.BaseType Is Nothing, Nothing, GetPropertyDescriptors(classType.BaseType))

            If baseClassProperties IsNot Nothing Then
                For Each propertyDescriptorKeyValuePair In baseClassProperties
                    Dim propertyName = propertyDescriptorKeyValuePair.Key
                    Dim propertyDescriptor = propertyDescriptorKeyValuePair.Value
                    ' A descriptor declared on the derived type wins over a base descriptor with
                    ' the same name, e.g. a Shadows redeclaration keeps the derived attribute.
                    If Not result.ContainsKey(propertyName) Then
                        result.Add(propertyName, propertyDescriptor)
                    End If
                Next
            End If


            ' Losing the race discards this result in favour of the stored one, so every caller
            ' for a type sees one dictionary and one set of descriptor instances.
            If Not _Cache.TryAdd(classType, result) Then
                ' TryUpdate would work here, but is expensive given our use case.

                ' If the add or update fails (ground has been "taken" since we tried),
                ' remember that the other thread's result is as authorative as ours.
                result = _Cache.Item(classType)
            End If

        End If

        Return result

    End Function

#End Region

    <Obsolete>
    Friend Sub SetPropertyInfo(ByVal reflectedProperty As PropertyInfo)
        m_PropertyInformation = reflectedProperty
        m_Name = reflectedProperty.Name
        m_Type = reflectedProperty.PropertyType
    End Sub

End Class
