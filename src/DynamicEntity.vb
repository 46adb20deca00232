' Gives entities a property list built at runtime for data binding, plus per-property error and
' warning tracking. A TypeDescriptionProvider gives TypeDescriptor a DynamicEntityDescriptor that
' merges three sources. The first is public declared properties found by reflection, cached per
' type. The second is WrappedPropertyDescriptors that forward to properties of referenced objects,
' taken from a shared GetWrappedPropertyDescriptors method and also cached per type. The third is
' DynamicPropertyDescriptors that the instance supplies on every query. Error, warning and
' permission lookups resolve names through that same merged list, so a wrapped name is answered
' first by the referenced object and then by this entity's own dictionaries.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Collections.Concurrent
Imports System.Linq.Expressions

''' <summary>
''' The attribute routes TypeDescriptor queries for this class and its derived types through the
''' provider below, so binding code sees the merged property list instead of plain reflection.
''' </summary>
<TypeDescriptionProvider(GetType(DynamicEntity.DynamicEntityDescriptionProvider))>
Public Class DynamicEntity
  Implements IDataErrorInfo
  Implements IDataWarningInfo
  Implements INotifyPropertyChanged

#Region " PropertyDescriptor "

  ''' <summary>
  ''' A new descriptor is built on every request. When only the type is queried, instance is
  ''' Nothing, which leaves out the per-instance dynamic properties.
  ''' </summary>
  Friend Class DynamicEntityDescriptionProvider
    Inherits TypeDescriptionProvider
    Public Overrides Function GetTypeDescriptor(objectType As Type, instance As Object) As ICustomTypeDescriptor
      Return New DynamicEntityDescriptor(objectType, instance)
    End Function
  End Class

  ''' <summary>
  ''' Holds one fixed snapshot of the merged list taken in the constructor. Dynamic properties added
  ''' to the instance afterwards appear only through a fresh TypeDescriptor query.
  ''' </summary>
  Private Class DynamicEntityDescriptor
    Inherits CustomTypeDescriptor

    Private ReadOnly m_DynamicEntityType As Type
    Private ReadOnly m_PropertyDescriptors As PropertyDescriptorCollection

    Public Sub New(dynamicEntityType As Type, entity As Object)
      Dim staticPropertyDescriptors As IEnumerable(Of PropertyDescriptor) = GetStaticPropertyDescriptorsForDynamicEntity(dynamicEntityType)
      Dim wrappedPropertyDescriptors As IEnumerable(Of PropertyDescriptor) = GetWrappedPropertyDescriptorsForDynamicEntity(dynamicEntityType)
      Dim dynamicPropertyDescriptors As IEnumerable(Of PropertyDescriptor) = GetDynamicPropertyDescriptorsForDynamicEntity(entity)

      m_DynamicEntityType = dynamicEntityType
      ' The order is static, then wrapped, then dynamic. Union keeps the first of any descriptors
      ' that compare equal and drops the later ones.
      m_PropertyDescriptors = New PropertyDescriptorCollection(staticPropertyDescriptors.Union(wrappedPropertyDescriptors).Union(dynamicPropertyDescriptors).ToArray())
    End Sub

    ''' <summary>
    ''' Computes, once per type, descriptors for public instance properties with a parameterless
    ''' getter, including inherited ones. The cache is a Static local of a Shared method, so a
    ''' single dictionary serves every caller.
    ''' </summary>
    Private Shared Function GetStaticPropertyDescriptorsForDynamicEntity(dynamicEntityType As Type) As IEnumerable(Of PropertyDescriptor)
      Static s_StaticPropertyDescriptorsByDynamicEntityType As ConcurrentDictionary(Of Type, IEnumerable(Of PropertyDescriptor))

      ' CompareExchange stores only the first thread's dictionary. Any other thread's new
      ' dictionary is discarded, and the stored one is used.
      If s_StaticPropertyDescriptorsByDynamicEntityType Is Nothing Then
        Threading.Interlocked.CompareExchange(s_StaticPropertyDescriptorsByDynamicEntityType, New ConcurrentDictionary(Of Type, IEnumerable(Of PropertyDescriptor))(), Nothing)
      End If

      ' Two threads may both build the list for a new type. TryAdd keeps the first result, and the
      ' indexer at the end returns that stored copy to both.
      If Not s_StaticPropertyDescriptorsByDynamicEntityType.ContainsKey(dynamicEntityType) Then
        'Note: Although this is a somewhat heavy hammer for implementation purposes,
        '      I believe this interesting enough to use and it adds some nice extensibility.
        '      I think as an alternative, we could implement per-entity descriptors down the road
        '      much more explicitly using a T4 template since the property definitions do not change
        '      at runtime.

        Dim baseStaticPropertyDescriptors As IEnumerable(Of PropertyDescriptor) =
          If(GetType(DynamicEntity).IsAssignableFrom(dynamicEntityType),
             GetStaticPropertyDescriptorsForDynamicEntity(dynamicEntityType.BaseType).OfType(Of PropertyDescriptor)(),
             Enumerable.Empty(Of PropertyDescriptor)())

        ' The recursive call above collects base properties only while the type still derives from
        ' DynamicEntity. For DynamicEntity itself it recurses once to Object, which stops the
        ' recursion and contributes just its own declared properties. DeclaredOnly keeps inherited
        ' properties from being listed a second time here.
        Dim declaredInstancePropertyDescriptors As PropertyInfo() =
          dynamicEntityType.GetProperties(BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Public)

        Dim publicReadablePropertyDescriptors As IEnumerable(Of PropertyInfo) =
          declaredInstancePropertyDescriptors.Where(Function(pi As PropertyInfo) pi.CanRead AndAlso pi.GetGetMethod() IsNot Nothing)

        ' Indexed properties are excluded. On DynamicEntity this drops Item, which leaves Error
        ' and HasErrors.
        Dim propertyDescriptorsFromZeroIndexGetters As IEnumerable(Of PropertyInfo) =
          publicReadablePropertyDescriptors.Where(Function(pi As PropertyInfo) pi.GetGetMethod().GetParameters().Count() = 0)


        ' A getter whose base definition is itself was first declared on this type. Overrides are
        ' skipped because the base type's list, merged below, already holds a descriptor for that
        ' property.
        Dim baseDefinitionPropertyDescriptors As IEnumerable(Of PropertyInfo) =
          propertyDescriptorsFromZeroIndexGetters.Where(Function(pi As PropertyInfo) pi.GetGetMethod().GetBaseDefinition() = pi.GetGetMethod())

        Dim staticPropertyDescriptors As List(Of PropertyDescriptor) =
          baseDefinitionPropertyDescriptors _
          .Select(Function(pi As PropertyInfo) New StaticPropertyDescriptor(pi)) _
          .OfType(Of PropertyDescriptor)() _
          .ToList()
        ' Declared descriptors come first, then base ones. Example: for a type Foo deriving
        ' directly from DynamicEntity with one property Name, the stored list is Name followed by
        ' DynamicEntity's Error and HasErrors.
        s_StaticPropertyDescriptorsByDynamicEntityType.TryAdd(dynamicEntityType, staticPropertyDescriptors.Union(baseStaticPropertyDescriptors).ToList())
      End If

      Return s_StaticPropertyDescriptorsByDynamicEntityType(dynamicEntityType)
    End Function

    ''' <summary>
    ''' Calls the type's shared GetWrappedPropertyDescriptors once per type and caches the result,
    ''' using the same lazy, first-writer-wins scheme as the static list.
    ''' </summary>
    Private Shared Function GetWrappedPropertyDescriptorsForDynamicEntity(dynamicEntityType As Type) As IEnumerable(Of PropertyDescriptor)
      Static s_WrappedPropertyDescriptorsByDynamicEntityType As ConcurrentDictionary(Of Type, IEnumerable(Of PropertyDescriptor))

      If s_WrappedPropertyDescriptorsByDynamicEntityType Is Nothing Then
        Threading.Interlocked.CompareExchange(s_WrappedPropertyDescriptorsByDynamicEntityType, New ConcurrentDictionary(Of Type, IEnumerable(Of PropertyDescriptor))(), Nothing)
      End If

      If Not s_WrappedPropertyDescriptorsByDynamicEntityType.ContainsKey(dynamicEntityType) Then

        ' FlattenHierarchy with NonPublic finds a Friend or Private shared method, whether
        ' declared on the type or inherited. DynamicEntity's own version returns an empty
        ' sequence. The compiled lambda is invoked at once, and the sequence is cached as
        ' returned, without ToList, so a lazy sequence is enumerated again each time a descriptor
        ' is built.
        Dim wrappedPropertyDescriptors As IEnumerable(Of PropertyDescriptor) =
          Expression _
          .Lambda(Of Func(Of IEnumerable(Of PropertyDescriptor)))(
            Expression.Call(
              dynamicEntityType.GetMethod("GetWrappedPropertyDescriptors", BindingFlags.FlattenHierarchy Or BindingFlags.Static Or BindingFlags.NonPublic))) _
          .Compile() _
          .Invoke()

        s_WrappedPropertyDescriptorsByDynamicEntityType.TryAdd(dynamicEntityType, wrappedPropertyDescriptors)
      End If

      Return s_WrappedPropertyDescriptorsByDynamicEntityType(dynamicEntityType)
    End Function

    Private Shared Function GetDynamicPropertyDescriptorsForDynamicEntity(entity As Object) As IEnumerable(Of PropertyDescriptor)

      'Note: Unlike the static and wrapped property descriptors, the dynamic property descriptors are always
      '      queried explicitly. While you could implement a per-instance caching mechanism, I wanted resiliency
      '      to changes without needing to change the API to refresh the property descriptors.
      '      I also noted that performancewise, the overall increase in processing was very minimal.

      If entity Is Nothing Then
        ' Covariance lets an empty sequence of DynamicPropertyDescriptor be returned as
        ' IEnumerable(Of PropertyDescriptor).
        Return Enumerable.Empty(Of DynamicPropertyDescriptor)
      End If
      ' DirectCast expects any non-Nothing instance passed by the provider to be a DynamicEntity.
      ' The overridable GetDynamicPropertyDescriptors supplies the list.
      Return DirectCast(entity, DynamicEntity).GetDynamicPropertyDescriptors()
    End Function

    Public Overrides Function GetProperties() As PropertyDescriptorCollection
      Return m_PropertyDescriptors
    End Function

    ''' <summary>
    ''' The attribute filter is ignored, so callers always get the full merged list.
    ''' </summary>
    Public Overloads Overrides Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection
      Return GetProperties()
    End Function
  End Class

  ''' <summary>
  ''' Wraps one reflected PropertyInfo. Reads and writes go through delegates compiled on first use
  ''' rather than PropertyInfo.GetValue and SetValue. Values are never resettable, and
  ''' ShouldSerializeValue always returns False.
  ''' </summary>
  Private Class StaticPropertyDescriptor
    Inherits PropertyDescriptor

    Private ReadOnly m_PropertyInfo As PropertyInfo

    Public Sub New(propertyInfo As PropertyInfo)
      MyBase.New(propertyInfo.Name, Nothing)
      m_PropertyInfo = propertyInfo
    End Sub

    Public Overrides Function CanResetValue(component As Object) As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property ComponentType As Type
      Get
        ' The compiled accessors cast the component to this declaring type, so an inherited
        ' property is accessed through its base class.
        Return m_PropertyInfo.DeclaringType
      End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
      Get
        ' GetSetMethod with no arguments finds only a public setter, so a property with a
        ' non-public setter reports as read-only.
        Return m_PropertyInfo.GetSetMethod() Is Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
      Get
        Return m_PropertyInfo.PropertyType
      End Get
    End Property

    Public Overrides Function GetValue(component As Object) As Object
      ' In VB, a Static local inside an instance method is kept per instance. Each descriptor
      ' therefore compiles and keeps its own getter for its own property.
      Static s_PropertyEvaluator As Func(Of Object, Object) = Nothing

      If s_PropertyEvaluator Is Nothing Then

        Dim componentParameter As ParameterExpression = Expression.Parameter(GetType(Object))
        ' Builds a lambda equivalent to CObj(CType(component, ComponentType).Name). The final
        ' Convert to Object boxes value-type results.
        Dim propertyExpression As MemberExpression = Expression.Property(Expression.Convert(componentParameter, ComponentType), m_PropertyInfo.Name)

        s_PropertyEvaluator =
          Expression.Lambda(
            Of Func(Of Object, Object)
          )(
            Expression.Convert(propertyExpression, GetType(Object)),
            componentParameter
          ).Compile()
      End If

      Return s_PropertyEvaluator(component)
    End Function

    Public Overrides Sub ResetValue(component As Object)
      ' Do nothing
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
      ' Kept per descriptor instance like the getter, and compiled only when a public setter
      ' exists.
      Static s_PropertyValueSetter As Action(Of Object, Object) = Nothing

      If s_PropertyValueSetter Is Nothing And m_PropertyInfo.GetSetMethod() IsNot Nothing Then

        Dim componentParameter As ParameterExpression = Expression.Parameter(GetType(Object))
        Dim propertyValueParameter As ParameterExpression = Expression.Parameter(GetType(Object))
        Dim propertyExpression As MemberExpression = Expression.Property(Expression.Convert(componentParameter, ComponentType), m_PropertyInfo.Name)
        ' The incoming Object is converted to PropertyType, which unboxes for value types. A value
        ' of an incompatible type throws when the delegate runs.
        Dim typedValueExpression As UnaryExpression = Expression.Convert(propertyValueParameter, PropertyType)

        s_PropertyValueSetter =
          Expression.Lambda(
            Of Action(Of Object, Object)
          )(
            Expression.Assign(propertyExpression, typedValueExpression),
            componentParameter,
            propertyValueParameter
          ).Compile()
      End If

      s_PropertyValueSetter(component, value)
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
      Return False
    End Function
  End Class

  ''' <summary>
  ''' A descriptor whose behavior comes entirely from delegates supplied by the caller, used for
  ''' per-instance properties. Without GetValueFunction it reads as Nothing. Without SetValueAction
  ''' it is read-only, and SetValue does nothing.
  ''' </summary>
  Public Class DynamicPropertyDescriptor
    Inherits PropertyDescriptor

    Private ReadOnly m_type As Type

    Public Sub New(propertyName As String, propertyType As Type)
      MyBase.New(propertyName, Nothing)
      m_type = propertyType
    End Sub

    ''' <summary>
    ''' Both delegates receive the component passed to GetValue or SetValue, not this descriptor.
    ''' </summary>
    Public Property GetValueFunction As Func(Of Object, Object)

    Public Property SetValueAction As Action(Of Object, Object)

    Public Overrides Function CanResetValue(component As Object) As Boolean
      Return False
    End Function

    Public Overrides ReadOnly Property ComponentType As Type
      Get
        ' Reports DynamicEntity whatever derived type actually exposes the property.
        Return GetType(DynamicEntity)
      End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
      Get
        Return SetValueAction Is Nothing
      End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
      Get
        Return m_type
      End Get
    End Property

    Public Overrides Function GetValue(component As Object) As Object
      If GetValueFunction Is Nothing Then
        Return Nothing
      End If

      Return GetValueFunction.Invoke(component)
    End Function

    Public Overrides Sub ResetValue(component As Object)
      'Do nothing
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
      If SetValueAction IsNot Nothing Then
        SetValueAction.Invoke(component, value)
      End If
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
      Return False
    End Function

  End Class

  'Note: The derived entity type (ElaboratedEntity for example) can define a static function named
  '      GetWrappedPropertyDescriptors to wrap facets of classes it has a reference to. It needs to return
  '      a IEnumerable(Of DynamicEntity.WrappedPropertyDescriptor) to do so. (Shared Function GetWrappedPropertyDescriptors() As IEnumerable(Of DynamicEntity.WrappedPropertyDescriptor))
  Friend Class WrappedPropertyDescriptor
    Inherits PropertyDescriptor

    ''' <summary>
    ''' Maps the outer entity to the referenced object whose property is exposed. It is called again
    ''' on every operation, so a changed reference takes effect without rebuilding descriptors.
    ''' </summary>
    Private ReadOnly m_GetWrappedEntityFunction As Func(Of Object, Object)
    Private ReadOnly m_WrappedPropertyDescriptor As PropertyDescriptor

    Public Sub New(wrappedEntityAlias As String, propertyDescriptorToWrap As PropertyDescriptor, getWrappedEntityFunction As Func(Of Object, Object))
      ' The exposed name is the alias, an underscore and the inner name: alias Customer over inner
      ' Name gives Customer_Name. Wrapping a wrapped descriptor chains names, so alias Order over
      ' Customer_Name gives Order_Customer_Name.
      MyBase.New(wrappedEntityAlias & "_" & propertyDescriptorToWrap.Name, Nothing)
      m_WrappedPropertyDescriptor = propertyDescriptorToWrap
      m_GetWrappedEntityFunction = getWrappedEntityFunction
    End Sub

    Public Overrides ReadOnly Property ComponentType As Type
      Get
        Return GetType(DynamicEntity)
      End Get
    End Property

    Public Overrides ReadOnly Property IsReadOnly As Boolean
      Get
        Return m_WrappedPropertyDescriptor.IsReadOnly
      End Get
    End Property

    Public Overrides ReadOnly Property PropertyType As Type
      Get
        Return m_WrappedPropertyDescriptor.PropertyType
      End Get
    End Property


    ''' <summary>
    ''' Each operation receives the outer entity as the component. It resolves the referenced object
    ''' first and hands that object to the inner descriptor.
    ''' </summary>
    Public Overrides Function CanResetValue(component As Object) As Boolean
      Return m_WrappedPropertyDescriptor.CanResetValue(m_GetWrappedEntityFunction(component))
    End Function

    Public Overrides Function GetValue(component As Object) As Object
      Return m_WrappedPropertyDescriptor.GetValue(m_GetWrappedEntityFunction(component))
    End Function

    Public Overrides Sub ResetValue(component As Object)
      m_WrappedPropertyDescriptor.ResetValue(m_GetWrappedEntityFunction(component))
    End Sub

    Public Overrides Sub SetValue(component As Object, value As Object)
      m_WrappedPropertyDescriptor.SetValue(m_GetWrappedEntityFunction(component), value)
    End Sub

    Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
      Return m_WrappedPropertyDescriptor.ShouldSerializeValue(m_GetWrappedEntityFunction(component))
    End Function

    ''' <summary>
    ''' Follows chained wrappers down to the innermost descriptor's name; for Order_Customer_Name
    ''' this returns Name. DynamicEntity uses the result as the key into its own error and warning
    ''' dictionaries.
    ''' </summary>
    Public Function GetDefinedPropertyName() As String
      Dim innerDescriptor As WrappedPropertyDescriptor = TryCast(m_WrappedPropertyDescriptor, WrappedPropertyDescriptor)
      If innerDescriptor IsNot Nothing Then
        Return innerDescriptor.GetDefinedPropertyName()
      End If

      Return m_WrappedPropertyDescriptor.Name
    End Function

    ''' <summary>
    ''' In a chain, each level resolves its referenced object and passes it down. The innermost
    ''' level then queries the object that owns the property, by the unprefixed name. Returns
    ''' Nothing when that object does not implement IDataErrorInfo.
    ''' </summary>
    Public Overloads Function GetError(component As Object) As String
      Dim innerDescriptor As WrappedPropertyDescriptor = TryCast(m_WrappedPropertyDescriptor, WrappedPropertyDescriptor)
      If innerDescriptor IsNot Nothing Then
        Return innerDescriptor.GetError(m_GetWrappedEntityFunction(component))
      End If

      Dim errorInfo As IDataErrorInfo = TryCast(m_GetWrappedEntityFunction(component), IDataErrorInfo)
      If errorInfo IsNot Nothing Then
        Return errorInfo.Item(m_WrappedPropertyDescriptor.Name)
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Nothing and an empty string both count as no error.
    ''' </summary>
    Public Overloads Function HasError(component As Object) As Boolean
      Return Not String.IsNullOrEmpty(GetError(component))
    End Function

    ''' <summary>
    ''' Descends the chain the same way as GetError, but asks IDataWarningInfo.GetWarning.
    ''' </summary>
    Public Overloads Function GetWarning(component As Object) As String
      Dim innerDescriptor As WrappedPropertyDescriptor = TryCast(m_WrappedPropertyDescriptor, WrappedPropertyDescriptor)
      If innerDescriptor IsNot Nothing Then
        Return innerDescriptor.GetWarning(m_GetWrappedEntityFunction(component))
      End If

      Dim warningInfo As IDataWarningInfo = TryCast(m_GetWrappedEntityFunction(component), IDataWarningInfo)
      If warningInfo IsNot Nothing Then
        Return warningInfo.GetWarning(m_WrappedPropertyDescriptor.Name)
      End If

      Return Nothing
    End Function

    Public Overloads Function HasWarning(component As Object) As Boolean
      Return Not String.IsNullOrEmpty(GetWarning(component))
    End Function

    ''' <summary>
    ''' Descends the chain like GetError, then defers to BusinessEntityBase.CanSetProperty for the
    ''' owning object. Objects of any other type allow the set. propertyValue is passed through
    ''' unchanged at every level.
    ''' </summary>
    Public Function CanSetProperty(component As Object, Optional propertyValue As Object = Nothing) As Boolean
      Dim innerDescriptor As WrappedPropertyDescriptor = TryCast(m_WrappedPropertyDescriptor, WrappedPropertyDescriptor)
      If innerDescriptor IsNot Nothing Then
        Return innerDescriptor.CanSetProperty(m_GetWrappedEntityFunction(component), propertyValue)
      End If

      Dim oBusinessEntityBase As BusinessEntityBase = TryCast(m_GetWrappedEntityFunction(component), BusinessEntityBase)
      If oBusinessEntityBase IsNot Nothing Then
        Return BusinessEntityBase.CanSetProperty(oBusinessEntityBase, m_WrappedPropertyDescriptor.Name, propertyValue)
      End If

      Return True
    End Function

    ''' <summary>
    ''' Mirrors CanSetProperty but defers to BusinessEntityBase.CanEditProperty.
    ''' </summary>
    Public Function CanEditProperty(component As Object, Optional propertyValue As Object = Nothing) As Boolean
      Dim innerDescriptor As WrappedPropertyDescriptor = TryCast(m_WrappedPropertyDescriptor, WrappedPropertyDescriptor)
      If innerDescriptor IsNot Nothing Then
        Return innerDescriptor.CanEditProperty(m_GetWrappedEntityFunction(component), propertyValue)
      End If

      Dim oBusinessEntityBase As BusinessEntityBase = TryCast(m_GetWrappedEntityFunction(component), BusinessEntityBase)
      If oBusinessEntityBase IsNot Nothing Then
        Return BusinessEntityBase.CanEditProperty(oBusinessEntityBase, m_WrappedPropertyDescriptor.Name, propertyValue)
      End If

      Return True
    End Function
  End Class

#End Region

#Region " Properties "

  ''' <summary>
  ''' Both dictionaries stay Nothing until the first problem is recorded, and every reader below
  ''' handles that case. Keys are the property names passed to SetError or SetWarning.
  ''' </summary>
  Private m_Errors As Dictionary(Of String, String)
  Private m_Warnings As Dictionary(Of String, String)

#End Region

#Region " Static Methods "

  ''' <summary>
  ''' Shared args with an empty property name. By INotifyPropertyChanged convention, listeners treat
  ''' an empty name as a change to every property.
  ''' </summary>
  Private Shared s_EntityChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs(String.Empty)

  ''' <summary>
  ''' Overridable hook whose body is empty in this class.
  ''' </summary>
  Public Overridable Sub Validate()
  End Sub

  ''' <summary>
  ''' Builds a descriptor named alias_propertyName, the same naming WrappedPropertyDescriptor uses.
  ''' It takes the source's name and type and copies its FriendlyName.
  ''' </summary>
  Public Shared Function GetDynamicBusinessEntityPropertyDescriptor(entityAlias As String, bepd As BusinessEntityPropertyDescriptor) As BusinessEntityPropertyDescriptor
    Dim dynamicDescriptor As BusinessEntityPropertyDescriptor = GetDynamicBusinessEntityPropertyDescriptor(entityAlias, bepd.Name, bepd.Type)
    dynamicDescriptor.FriendlyName = bepd.FriendlyName
    Return dynamicDescriptor
  End Function

  ''' <summary>
  ''' Example: alias Customer with propertyName Name produces a descriptor named Customer_Name.
  ''' </summary>
  Public Shared Function GetDynamicBusinessEntityPropertyDescriptor(entityAlias As String, propertyName As String, Optional type As Type = Nothing) As BusinessEntityPropertyDescriptor
    Return New BusinessEntityPropertyDescriptor(entityAlias & "_" & propertyName, type)
  End Function

  ''' <summary>
  ''' Default that GetWrappedPropertyDescriptorsForDynamicEntity finds by reflection. A derived type
  ''' declares its own shared method with this name to expose wrapped properties.
  ''' </summary>
  Friend Shared Function GetWrappedPropertyDescriptors() As IEnumerable(Of WrappedPropertyDescriptor)
    Return Enumerable.Empty(Of WrappedPropertyDescriptor)()
  End Function

#End Region

#Region " Protected Methods "

  ''' <summary>
  ''' Goes through TypeDescriptor and so through the provider, which builds a new
  ''' DynamicEntityDescriptor, with fresh dynamic descriptors, on every call. Find ignores case and
  ''' returns Nothing for unknown names.
  ''' </summary>
  Protected Function GetPropertyDescriptor(propertyDescriptorName As String) As PropertyDescriptor
    Return TypeDescriptor.GetProperties(Me).Find(propertyDescriptorName, True)
  End Function

  ''' <summary>
  ''' Overridden to add per-instance properties. It is called every time a descriptor is built for
  ''' this instance.
  ''' </summary>
  Protected Overridable Function GetDynamicPropertyDescriptors() As IEnumerable(Of PropertyDescriptor)
    Return Enumerable.Empty(Of PropertyDescriptor)()
  End Function

#End Region

#Region " Public Methods "

  ''' <summary>
  ''' Only wrapped properties can refuse a set. Any other name, including an unknown one, returns
  ''' True.
  ''' </summary>
  Public Function CanSetProperty(propertyName As String, Optional propertyValue As Object = Nothing) As Boolean
    Dim wrappedDescriptor As WrappedPropertyDescriptor = TryCast(GetPropertyDescriptor(propertyName), WrappedPropertyDescriptor)
    If wrappedDescriptor IsNot Nothing Then
      Return wrappedDescriptor.CanSetProperty(Me, propertyValue)
    End If

    Return True
  End Function

  Public Function CanEditProperty(propertyName As String, Optional propertyValue As Object = Nothing) As Boolean
    Dim wrappedDescriptor As WrappedPropertyDescriptor = TryCast(GetPropertyDescriptor(propertyName), WrappedPropertyDescriptor)
    If wrappedDescriptor IsNot Nothing Then
      Return wrappedDescriptor.CanEditProperty(Me, propertyValue)
    End If

    Return True
  End Function
#End Region

#Region " IDataErrorInfo Methods "

  ''' <summary>
  ''' For a wrapped property, the referenced object's own error wins. If it has none, the error this
  ''' entity recorded under the innermost property name is used. Example: for Customer_Name with no
  ''' error on the customer, the result is this entity's error for Name, if any. Other names are
  ''' looked up directly and give Nothing when absent.
  ''' </summary>
  Public Overridable ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
    Get
      Dim wrappedDescriptor As WrappedPropertyDescriptor = TryCast(GetPropertyDescriptor(propertyName), WrappedPropertyDescriptor)
      If wrappedDescriptor IsNot Nothing Then
        Dim errorMessage As String = wrappedDescriptor.GetError(Me)
        Return If(String.IsNullOrEmpty(errorMessage), GetProblem(m_Errors, wrappedDescriptor.GetDefinedPropertyName()), errorMessage)
      End If
      Return GetProblem(m_Errors, propertyName)
    End Get
  End Property

  Public Overridable ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
    Get
      ' Empty string when there are no errors; otherwise a sentence naming every property that has
      ' an error.
      Return GetProblemSummary(m_Errors, "an error")
    End Get
  End Property

  Public Overridable ReadOnly Property HasErrors As Boolean
    Get
      Return HasProblems(m_Errors)
    End Get
  End Property

  ''' <summary>
  ''' Checks only this entity's dictionary; unlike Item, it never consults wrapped objects.
  ''' </summary>
  Public Overridable Function HasError(propertyName As String) As Boolean
    Return HasProblem(propertyName, m_Errors)
  End Function

  ''' <summary>
  ''' Passing Nothing or an empty message clears that property's error.
  ''' </summary>
  Protected Sub SetError(propertyDescriptor As String, errorMessage As String)
    SetProblem(m_Errors, propertyDescriptor, errorMessage)
  End Sub

#End Region

#Region " IDataWarningInfo Methods "

  Public Overridable Function GetWarning() As String Implements IDataWarningInfo.GetWarning
    Return GetProblemSummary(m_Warnings, "a warning")
  End Function

  ''' <summary>
  ''' Resolves the name the same way as Item, but against warnings.
  ''' </summary>
  Public Overridable Function GetWarning(propertyName As String) As String Implements IDataWarningInfo.GetWarning
    Dim wrappedDescriptor As WrappedPropertyDescriptor = TryCast(GetPropertyDescriptor(propertyName), WrappedPropertyDescriptor)
    If wrappedDescriptor IsNot Nothing Then
      Dim warningMessage As String = wrappedDescriptor.GetWarning(Me)
      Return If(String.IsNullOrEmpty(warningMessage), GetProblem(m_Warnings, wrappedDescriptor.GetDefinedPropertyName()), warningMessage)
    End If

    Return GetProblem(m_Warnings, propertyName)
  End Function

  ''' <summary>
  ''' Passing Nothing or an empty message clears that property's warning.
  ''' </summary>
  Protected Sub SetWarning(propertyDescriptor As String, errorMessage As String)
    SetProblem(m_Warnings, propertyDescriptor, errorMessage)
  End Sub

  ''' <summary>
  ''' Like HasError, this checks only this entity's own warnings.
  ''' </summary>
  Public Overridable Function HasWarning(propertyName As String) As Boolean
    Return HasProblem(propertyName, m_Warnings)
  End Function

#End Region

#Region " Protected Validation Methods "

  ''' <summary>
  ''' Records or clears one error for propertyName. Example: with maxLength 10, an 11-character
  ''' string sets the length message. An empty or Nothing string sets the empty message only when
  ''' isNullableSupported is False. Any other value passes Nothing, which removes an earlier error.
  ''' </summary>
  Protected Sub ValidateStringProperty(maxLength As Integer, propertyName As String, stringToValidate As String, Optional isNullableSupported As Boolean = False)
    Dim errorMessage As String = Nothing

    If String.IsNullOrEmpty(stringToValidate) Then
      If isNullableSupported = False Then
        errorMessage = propertyName & " cannot be empty."
      End If
    ElseIf stringToValidate.Length > maxLength Then
      ' The length message runs the name through ToSpaceSeperatedPascalCaseString, while the empty
      ' message uses the name as given.
      errorMessage = String.Format("{0} cannot exceed {1} characters.", propertyName.ToSpaceSeperatedPascalCaseString(), maxLength)
    End If

    SetError(propertyName, errorMessage)
  End Sub

#End Region

#Region " Private Problem Management Functions "

  Private Function GetProblem(problemCollection As Dictionary(Of String, String), propertyName As String) As String
    ' The null-conditional returns Nothing when the dictionary was never created. A missing key
    ' yields a default KeyValuePair whose Value is Nothing. String.Equals here is ordinal and
    ' case-sensitive, the same matching as the dictionary's default comparer.
    Return problemCollection?.FirstOrDefault(Function(propertyAndProblem As KeyValuePair(Of String, String)) String.Equals(propertyAndProblem.Key, propertyName)).Value
  End Function

  Private Function HasProblems(problemCollection As Dictionary(Of String, String)) As Boolean
    Return problemCollection IsNot Nothing AndAlso problemCollection.Any()
  End Function

  ''' <summary>
  ''' ByRef lets the lazy creation write the new dictionary back into m_Errors or m_Warnings.
  ''' Removing an absent key does nothing.
  ''' </summary>
  Private Sub SetProblem(ByRef problemCollection As Dictionary(Of String, String), problemKey As String, problemMessage As String)
    If String.IsNullOrEmpty(problemMessage) Then
      If problemCollection IsNot Nothing Then
        problemCollection.Remove(problemKey)
      End If
    Else
      If problemCollection Is Nothing Then
        problemCollection = New Dictionary(Of String, String)(2)
      End If
      problemCollection(problemKey) = problemMessage
    End If
  End Sub

  ''' <summary>
  ''' Example: error keys Name and Code give "These properties contain an error: " followed by Name
  ''' and Code joined by ToCommaSeperatedString. With no keys, the result is an empty string.
  ''' </summary>
  Private Function GetProblemSummary(problemCollection As Dictionary(Of String, String), problemType As String) As String
    Dim propertyDescriptors As IEnumerable(Of String)
    If problemCollection IsNot Nothing Then
      propertyDescriptors = problemCollection.Select(Function(s As KeyValuePair(Of String, String)) s.Key)
    Else
      propertyDescriptors = Enumerable.Empty(Of String)()
    End If

    If Not propertyDescriptors.Any() Then
      Return String.Empty
    End If
    Return "These properties contain " & problemType & ": " & propertyDescriptors.ToCommaSeperatedString(Function(pd As String) pd)
  End Function

  Private Function HasProblem(propertyName As String, problemCollection As Dictionary(Of String, String)) As Boolean
    If problemCollection IsNot Nothing AndAlso problemCollection.ContainsKey(propertyName) Then
      Return True
    End If
    Return False
  End Function

  ''' <summary>
  ''' Union puts this entity after the dependents and skips it if an equal entry was already
  ''' returned.
  ''' </summary>
  Private Function GetErrorObjects() As IEnumerable(Of IDataErrorInfo)
    Return GetDependentEntityObjects().Union({Me})
  End Function

  ''' <summary>
  ''' Overridable; the base class returns no dependents.
  ''' </summary>
  Protected Overridable Function GetDependentEntityObjects() As IEnumerable(Of IDataErrorInfo)
    Return Enumerable.Empty(Of IDataErrorInfo)()
  End Function

#End Region

#Region " INotifyPropertyChanged Methods "

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Reuses the shared empty-name args, signalling a change to the whole entity.
  ''' </summary>
  Protected Overridable Sub OnEntityChanged()
    RaiseEvent PropertyChanged(Me, s_EntityChangedEventArgs)
  End Sub

  Protected Overridable Sub OnPropertyChanged(propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

  ''' <summary>
  ''' An empty name raises the whole-entity change. Otherwise the name is prefixed with the entity
  ''' type's name: type Customer with Name raises Customer_Name, matching a wrapped descriptor whose
  ''' alias is the type name.
  ''' </summary>
  Protected Overridable Sub OnEntityPropertyChanged(entityType As Type, propertyName As String)
    If String.IsNullOrEmpty(propertyName) Then
      OnEntityChanged()
    Else
      OnPropertyChanged(entityType.Name & "_" & propertyName)
    End If
  End Sub

#End Region

End Class
