' Three generic layers wrap one, two or three objects inside a DynamicEntity, and each layer
' inherits the previous one and adds one slot. Every validation, error and warning member handles
' its own slot and then combines the result with MyBase, so a three-slot entity covers all three
' objects plus the non-generic base. The shared GetWrappedPropertyDescriptors methods gather each
' slot's component properties under an alias, and the alias methods add numeric suffixes when slot
' types share a simple name. Setting a slot rehooks its PropertyChanged event, so changes inside
' the wrapped object reach OnEntityPropertyChanged.
Imports System.ComponentModel

Public Class DynamicEntity(Of TEntity1)
	Inherits DynamicEntity

	Shared Shadows Function GetEntity1Alias() As String
		' The alias is the simple type Name without its namespace, so a generic type argument
		' yields a name such as List`1.
		Return GetType(TEntity1).Name
	End Function

	Private Shared ReadOnly Entity1Descriptor As New BusinessEntityPropertyDescriptor("Entity1")

	''' <summary>
	''' Narrowing, so callers need an explicit CType; the argument must not be Nothing because
	''' Entity1 is read from it directly.
	''' </summary>
	Public Overloads Shared Narrowing Operator CType(dynamicEntity As DynamicEntity(Of TEntity1)) As TEntity1
		Return dynamicEntity.Entity1
	End Operator

	''' <summary>
	''' MyBase runs first, so on a three-slot entity the base validates, then Entity1, Entity2 and
	''' Entity3 in that order; only BusinessEntityBase objects are validated.
	''' </summary>
	Public Overloads Overrides Sub Validate()
		MyBase.Validate()
		Dim j As BusinessEntityBase = TryCast(Entity1, BusinessEntityBase)
		If j IsNot Nothing Then j.Validate()
	End Sub

	Friend Shared Function GetWrappedPropertyDescriptors() As IEnumerable(Of WrappedPropertyDescriptor)
		' The getter receives the owning dynamic entity, not the wrapped object: Nothing yields
		' Nothing, and an object of another type fails the DirectCast.
		Dim getEntity1 = Function(o As Object) If(o Is Nothing, Nothing, CObj(DirectCast(o, DynamicEntity(Of TEntity1)).Entity1))
		Dim entity1Alias As String = GetEntity1Alias()
		' Every property that TypeDescriptor reports for the TEntity1 type becomes a wrapped
		' descriptor sharing the same alias and getter.
		Dim desc = TypeDescriptor.GetProperties(GetType(TEntity1)).OfType(Of PropertyDescriptor).Select(Function(pd) New WrappedPropertyDescriptor(entity1Alias, pd, getEntity1))
		' Union places the base descriptors first and drops repeats using the descriptor type's
		' own equality.
		Return DynamicEntity.GetWrappedPropertyDescriptors.Union(desc)
	End Function

	''' <summary>
	''' The Entity1 setter calls this only when the value really changes; it still sees the old
	''' value, while OnEntity1Changed sees the new one.
	''' </summary>
	Protected Overridable Sub OnEntity1Changing()
		' Do Nothing
	End Sub

	Protected Overridable Sub OnEntity1Changed()
		' Do Nothing
	End Sub

	Private m_Entity1 As TEntity1
	''' <summary>
	''' Assigning a WithEvents field detaches the handler from the previous object and attaches it
	''' to the new one; each layer declares its own private field, so the three subscriptions stay
	''' independent.
	''' </summary>
	Private WithEvents m_INotifyPropertyChanged As INotifyPropertyChanged
	Public Overridable Property Entity1 As TEntity1
		Get
			Return m_Entity1
		End Get
		Set(value As TEntity1)
			' Object.Equals treats the same reference, two Nothing values or values equal under
			' Equals as no change, so neither hook runs and the subscription is left as it is.
			If Not Object.Equals(value, m_Entity1) Then
				OnEntity1Changing()
				m_Entity1 = value

				' A value that does not implement INotifyPropertyChanged sets the field to
				' Nothing, which drops the old object's subscription.
				m_INotifyPropertyChanged = TryCast(m_Entity1, INotifyPropertyChanged)

				OnEntity1Changed()
			End If
		End Set
	End Property

	Public Overloads Overrides ReadOnly Property HasErrors As Boolean
		Get
			' Only a BusinessEntityBase counts here, whereas HasError consults any IDataErrorInfo.
			Dim entity As BusinessEntityBase = TryCast(Entity1, BusinessEntityBase)
			If entity IsNot Nothing _
					AndAlso entity.HasErrors Then
				Return True
			End If

			Return MyBase.HasErrors
		End Get
	End Property

	Private Sub m_INotifyPropertyChanged_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_INotifyPropertyChanged.PropertyChanged
		' The slot's declared type is passed rather than the sender, so the base learns which slot
		' type changed.
		OnEntityPropertyChanged(GetType(TEntity1), e.PropertyName)
	End Sub

	Public Overloads Overrides Function HasError(propertyName As String) As Boolean
		' The IDataErrorInfo indexer returns the property's message, and a non-empty message means
		' an error; otherwise MyBase checks the earlier slots, so any slot with a message makes
		' the result True.
		Dim entity = TryCast(Entity1, IDataErrorInfo)
		If entity IsNot Nothing _
				AndAlso Not String.IsNullOrEmpty(entity(propertyName)) Then
			Return True
		End If

		Return MyBase.HasError(propertyName)
	End Function

	Public Overloads Overrides ReadOnly Property [Error] As String
		Get
			Dim thisEntity As IDataErrorInfo = TryCast(Entity1, IDataErrorInfo)
			If thisEntity Is Nothing Then
				Return MyBase.Error

			Else
				' Non-empty texts are joined with commas, with this slot first: "A" and an empty
				' base give "A", while "A" and "B" give "A,B".
				Dim thisJoin As List(Of String) = {thisEntity.Error, MyBase.Error}.ToList
				Return String.Join(",", thisJoin.Where(Function(s) Not String.IsNullOrEmpty(s)))
			End If
		End Get
	End Property

	Public Overloads Overrides Function HasWarning(propertyName As String) As Boolean
		' Same pattern as HasError, using IDataWarningInfo.GetWarning(propertyName) in place of
		' the indexer.
		Dim entity = TryCast(Entity1, IDataWarningInfo)
		If entity IsNot Nothing _
				AndAlso Not String.IsNullOrEmpty(entity.GetWarning(propertyName)) Then
			Return True
		End If

		Return MyBase.HasWarning(propertyName)
	End Function

	Public Overloads Overrides Function GetWarning() As String
		Dim thisEntity As IDataWarningInfo = TryCast(Entity1, IDataWarningInfo)
		If thisEntity Is Nothing Then
			Return MyBase.GetWarning

		Else
			Dim thisJoin As List(Of String) = {thisEntity.GetWarning, MyBase.GetWarning}.ToList
			Return String.Join(",", thisJoin.Where(Function(s) Not String.IsNullOrEmpty(s)))
		End If
	End Function

	Protected Overloads Overrides Function GetDependentEntityObjects() As IEnumerable(Of IDataErrorInfo)
		' When Entity1 is not IDataErrorInfo, the added item is Nothing; Union lists each distinct
		' item once, so an object held in two slots appears once.
		Return MyBase.GetDependentEntityObjects.Union({TryCast(Me.Entity1, IDataErrorInfo)})
	End Function

End Class

Public Class DynamicEntity(Of TEntity1, TEntity2)
	Inherits DynamicEntity(Of TEntity1)

	''' <summary>
	''' Slots of types with the same simple name are told apart, for example Customer and Customer
	''' give the aliases Customer and Customer2.
	''' </summary>
	Shared Shadows Function GetEntity2Alias() As String
		Dim entity2Alias As String = GetType(TEntity2).Name
		If String.Equals(GetType(TEntity1).Name, entity2Alias) Then
			Return String.Concat(entity2Alias, "2")
		Else
			Return entity2Alias
		End If
	End Function

	Private Shared ReadOnly Entity2Descriptor As New BusinessEntityPropertyDescriptor("Entity2")

	Public Overloads Overrides Sub Validate()
		MyBase.Validate()
		Dim mEntity As BusinessEntityBase = TryCast(Entity2, BusinessEntityBase)
		If mEntity IsNot Nothing Then mEntity.Validate()
	End Sub

	Public Overloads Shared Narrowing Operator CType(dynamicEntity As DynamicEntity(Of TEntity1, TEntity2)) As TEntity2
		Return dynamicEntity.Entity2
	End Operator

	''' <summary>
	''' Shadows, not Overrides: a shared method is bound to the type it is called through, so only
	''' this type's version returns the descriptors of both slots.
	''' </summary>
	Friend Shared Shadows Function GetWrappedPropertyDescriptors() As IEnumerable(Of WrappedPropertyDescriptor)
		Dim getEntity2 = Function(o As Object) If(o Is Nothing, Nothing, CObj(DirectCast(o, DynamicEntity(Of TEntity1, TEntity2)).Entity2))
		Dim entity2Alias As String = GetEntity2Alias()
		Dim desc = TypeDescriptor.GetProperties(GetType(TEntity2)).OfType(Of PropertyDescriptor).Select(Function(pd) New WrappedPropertyDescriptor(entity2Alias, pd, getEntity2))
		Return DynamicEntity(Of TEntity1).GetWrappedPropertyDescriptors.Union(desc)
	End Function

	Protected Overridable Sub OnEntity2Changing()
		' Do Nothing
	End Sub

	Protected Overridable Sub OnEntity2Changed()
		' Do Nothing
	End Sub

	Private m_Entity2 As TEntity2
	''' <summary>
	''' Separate from the private field of the same name in DynamicEntity(Of TEntity1), which keeps
	''' tracking Entity1.
	''' </summary>
	Private WithEvents m_INotifyPropertyChanged As INotifyPropertyChanged
	Public Overridable Property Entity2 As TEntity2
		Get
			Return m_Entity2
		End Get
		Set(value As TEntity2)
			If Not Object.Equals(value, m_Entity2) Then
				OnEntity2Changing()
				m_Entity2 = value

				m_INotifyPropertyChanged = TryCast(m_Entity2, INotifyPropertyChanged)

				OnEntity2Changed()
			End If
		End Set
	End Property

	Public Overloads Overrides ReadOnly Property HasErrors As Boolean
		Get
			Dim entity As BusinessEntityBase = TryCast(Entity2, BusinessEntityBase)
			If entity IsNot Nothing _
					AndAlso entity.HasErrors Then
				Return True
			End If

			Return MyBase.HasErrors
		End Get
	End Property

	''' <summary>
	''' Reports TEntity2 as the changed type, even when TEntity1 is the same type.
	''' </summary>
	Private Sub m_INotifyPropertyChanged_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_INotifyPropertyChanged.PropertyChanged
		OnEntityPropertyChanged(GetType(TEntity2), e.PropertyName)
	End Sub

	Public Overloads Overrides Function HasError(propertyName As String) As Boolean
		Dim entity = TryCast(Entity2, IDataErrorInfo)
		If entity IsNot Nothing _
				AndAlso Not String.IsNullOrEmpty(entity(propertyName)) Then
			Return True
		End If

		Return MyBase.HasError(propertyName)
	End Function

	Protected Overloads Overrides Function GetDependentEntityObjects() As IEnumerable(Of IDataErrorInfo)
		Return MyBase.GetDependentEntityObjects.Union({TryCast(Me.Entity2, IDataErrorInfo)})
	End Function

	Public Overloads Overrides ReadOnly Property [Error] As String
		Get
			Dim thisEntity As IDataErrorInfo = TryCast(Entity2, IDataErrorInfo)
			If thisEntity Is Nothing Then
				Return MyBase.Error
			Else
				Dim thisJoin As List(Of String) = {thisEntity.Error, MyBase.Error}.ToList
				Return String.Join(",", thisJoin.Where(Function(s) Not String.IsNullOrEmpty(s)))
			End If
		End Get
	End Property

	Public Overloads Overrides Function HasWarning(propertyName As String) As Boolean
		Dim entity = TryCast(Entity2, IDataWarningInfo)
		If entity IsNot Nothing _
				AndAlso Not String.IsNullOrEmpty(entity.GetWarning(propertyName)) Then
			Return True
		End If

		Return MyBase.HasWarning(propertyName)
	End Function

	Public Overloads Overrides Function GetWarning() As String
		Dim thisEntity As IDataWarningInfo = TryCast(Entity2, IDataWarningInfo)
		If thisEntity Is Nothing Then
			Return MyBase.GetWarning
		Else
			Dim thisJoin As List(Of String) = {thisEntity.GetWarning, MyBase.GetWarning}.ToList
			Return String.Join(",", thisJoin.Where(Function(s) Not String.IsNullOrEmpty(s)))
		End If
	End Function


End Class

Public Class DynamicEntity(Of TEntity1, TEntity2, TEntity3)
	Inherits DynamicEntity(Of TEntity1, TEntity2)

	''' <summary>
	''' Only simple names are compared: (Order, Customer, Customer) gives Customer2, and (Customer,
	''' Customer, Customer) gives Customer3.
	''' </summary>
	Shared Shadows Function GetEntity3Alias() As String
		Dim entity3Alias As String = GetType(TEntity3).Name

		Dim isEntity2Match As Boolean = String.Equals(GetType(TEntity1).Name, entity3Alias)
		Dim isEntity3Match As Boolean = String.Equals(GetType(TEntity2).Name, entity3Alias)

		If isEntity2Match And isEntity3Match Then
			Return String.Concat(entity3Alias, "3")
		ElseIf isEntity2Match Or isEntity3Match Then
			Return String.Concat(entity3Alias, "2")
		Else
			Return entity3Alias
		End If
	End Function

	Private Shared ReadOnly Entity3Descriptor As New BusinessEntityPropertyDescriptor("Entity3")

	Public Overloads Overrides Sub Validate()
		MyBase.Validate()
		Dim mEntity As BusinessEntityBase = TryCast(Entity3, BusinessEntityBase)
		If mEntity IsNot Nothing Then mEntity.Validate()
	End Sub

	Public Overloads Shared Narrowing Operator CType(dynamicEntity As DynamicEntity(Of TEntity1, TEntity2, TEntity3)) As TEntity3
		Return dynamicEntity.Entity3
	End Operator

	Friend Shared Shadows Function GetWrappedPropertyDescriptors() As IEnumerable(Of WrappedPropertyDescriptor)
		Dim getEntity3 = Function(o As Object) If(o Is Nothing, Nothing, CObj(DirectCast(o, DynamicEntity(Of TEntity1, TEntity2, TEntity3)).Entity3))
		Dim entity3Alias As String = GetEntity3Alias()
		Dim desc = TypeDescriptor.GetProperties(GetType(TEntity3)).OfType(Of PropertyDescriptor).Select(Function(pd) New WrappedPropertyDescriptor(entity3Alias, pd, getEntity3))
		' Calls the two-slot version explicitly, so the chain gathers the descriptors of all three
		' slots.
		Return DynamicEntity(Of TEntity1, TEntity2).GetWrappedPropertyDescriptors.Union(desc)
	End Function

	Protected Overridable Sub OnEntity3Changing()
		' Do Nothing
	End Sub

	Protected Overridable Sub OnEntity3Changed()
		' Do Nothing
	End Sub

	Private m_Entity3 As TEntity3
	Private WithEvents m_INotifyPropertyChanged As INotifyPropertyChanged
	Public Overridable Property Entity3 As TEntity3
		Get
			Return m_Entity3
		End Get
		Set(value As TEntity3)
			If Not Object.Equals(value, m_Entity3) Then
				OnEntity3Changing()
				m_Entity3 = value

				' Rebinds only this layer's handler; the Entity1 and Entity2 subscriptions stay as
				' they were.
				m_INotifyPropertyChanged = TryCast(m_Entity3, INotifyPropertyChanged)

				OnEntity3Changed()
			End If
		End Set
	End Property

	Public Overloads Overrides ReadOnly Property HasErrors As Boolean
		Get
			Dim entity As BusinessEntityBase = TryCast(Entity3, BusinessEntityBase)
			If entity IsNot Nothing _
					AndAlso entity.HasErrors Then
				Return True
			End If

			Return MyBase.HasErrors
		End Get
	End Property

	Private Sub m_INotifyPropertyChanged_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles m_INotifyPropertyChanged.PropertyChanged
		OnEntityPropertyChanged(GetType(TEntity3), e.PropertyName)
	End Sub

	Public Overloads Overrides Function HasError(propertyName As String) As Boolean
		Dim entity = TryCast(Entity3, IDataErrorInfo)
		If entity IsNot Nothing _
				AndAlso Not String.IsNullOrEmpty(entity(propertyName)) Then
			Return True
		End If

		Return MyBase.HasError(propertyName)
	End Function

	Protected Overloads Overrides Function GetDependentEntityObjects() As IEnumerable(Of IDataErrorInfo)
		Return MyBase.GetDependentEntityObjects.Union({TryCast(Me.Entity3, IDataErrorInfo)})
	End Function

	Public Overloads Overrides ReadOnly Property [Error] As String
		Get
			Dim thisEntity As IDataErrorInfo = TryCast(Entity3, IDataErrorInfo)
			If thisEntity Is Nothing Then
				Return MyBase.Error
			Else
				Dim thisJoin As List(Of String) = {thisEntity.Error, MyBase.Error}.ToList
				' On a three-slot entity the text runs Entity3, Entity2, Entity1, then base:
				' Entity3 "X", a non-IDataErrorInfo Entity2, Entity1 "Y" and an empty base give
				' "X,Y".
				Return String.Join(",", thisJoin.Where(Function(s) Not String.IsNullOrEmpty(s)))
			End If
		End Get
	End Property

	Public Overloads Overrides Function HasWarning(propertyName As String) As Boolean
		Dim entity = TryCast(Entity3, IDataWarningInfo)
		If entity IsNot Nothing _
				AndAlso Not String.IsNullOrEmpty(entity.GetWarning(propertyName)) Then
			Return True
		End If

		Return MyBase.HasWarning(propertyName)
	End Function

	Public Overloads Overrides Function GetWarning() As String
		Dim thisEntity As IDataWarningInfo = TryCast(Entity3, IDataWarningInfo)
		If thisEntity Is Nothing Then
			Return MyBase.GetWarning
		Else
			' Warnings are joined the same way, newest slot first, with empty texts skipped.
			Dim thisJoin As List(Of String) = {thisEntity.GetWarning, MyBase.GetWarning}.ToList
			Return String.Join(",", thisJoin.Where(Function(s) Not String.IsNullOrEmpty(s)))
		End If
	End Function

End Class
