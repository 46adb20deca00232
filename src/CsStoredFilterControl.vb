''' <summary>
''' Defines three persisted business entities built on BusinessEntityBase: a control entry tied to a
''' CsStoredFilter, the collection items that entry owns, and a quick filter keyed by a form and an
''' owner Guid. Each property pairs a private field with a shared descriptor built from a lambda.
''' Its setter raises OnPropertyChanging, writes the field, then raises OnPropertyChanged with that
''' descriptor, and does nothing when the value is unchanged. Key and identity properties can only
''' change while PersistenceState is Created, so they must be filled in before the entity moves to
''' any other state. The control owns a BusinessEntityCollection of items and passes load
''' completion, save completion and list changes through to itself, so an edit to one item shows up
''' as a change to the control's FilterCollection property.
''' </summary>
Public Class CsStoredFilterControl
Inherits BusinessEntityBase

	''' <summary>
	''' Shared descriptor resolved once per type from the lambda; its Name feeds the error messages
	''' and the instance is passed to OnPropertyChanged to identify which property changed.
	''' </summary>
	Public Shared ReadOnly StoredFilterControlIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, System.Guid)(Function(csfc) csfc.StoredFilterControlID)
	''' <summary>
	''' Every publicly constructed control gets a fresh Guid, so its ID is never Guid.Empty from the
	''' start.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Me.m_StoredFilterControlID = Guid.NewGuid
	End Sub

	''' <summary>
	''' Writes the field directly, bypassing the setter's Guid.Empty and Created-state checks, so a
	''' subclass can build an instance around an existing ID.
	''' </summary>
	Protected Sub New(ByVal storedFilterControlID As System.Guid)
		MyBase.New()
		Me.m_StoredFilterControlID = storedFilterControlID
	End Sub
	Private m_StoredFilterControlID As System.Guid
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
	Public Property StoredFilterControlID As System.Guid
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_StoredFilterControlID
		End Get
		Set(ByVal value As System.Guid)
			If value = System.Guid.Empty Then
				Throw New ArgumentException("Cannot set " & CsStoredFilter.StoredFilterIDDescriptor.Name & " to Guid.Empty.")
			End If
			' Assigning the current ID again is a no-op in any state; only a real change needs the
			' Created state and raises notifications.
			If Not value = Me.m_StoredFilterControlID Then
				If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
					Throw New InvalidOperationException("Can only set the " & StoredFilterControlIDDescriptor.Name & " when the PersistanceState = Created.")
				End If
				' Changing is raised before the field is written and Changed after it, so handlers
				' of the first see the old value and handlers of the second see the new one.
				Me.OnPropertyChanging()
				Me.m_StoredFilterControlID = value
				Me.OnPropertyChanged(StoredFilterControlIDDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly StoredFilterDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, CsStoredFilter)(Function(csfc) csfc.StoredFilter)
	Private m_StoredFilter As CsStoredFilter
	''' <summary>
	''' The property holds the CsStoredFilter object but is mapped to a UniqueIdentifier column
	''' named StoredFilterID.
	''' </summary>
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="StoredFilterID")>
	Public Property StoredFilter As CsStoredFilter
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_StoredFilter
		End Get
		Set(ByVal value As CsStoredFilter)
			If value Is Nothing Then
				Throw New ArgumentException("Cannot set " & CsStoredFilter.StoredFilterIDDescriptor.Name & " to Nothing.")
			End If
			' Compared by reference, so a different CsStoredFilter instance with the same ID still
			' counts as a change and is refused outside the Created state.
			If Not value Is Me.m_StoredFilter Then
				If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
					Throw New InvalidOperationException("Can only set the " & StoredFilterDescriptor.Name & " when the PersistanceState = Created.")
				End If
				Me.OnPropertyChanging()
				Me.m_StoredFilter = value
				Me.OnPropertyChanged(StoredFilterDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly ControlNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, String)(Function(csfc) csfc.ControlName)
	Private m_ControlName As String
	<BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100)>
	Public Property ControlName As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_ControlName
		End Get
		Set(ByVal value As String)
			' Trimming turns "  Grid1 " into "Grid1" and whitespace-only input into an empty
			' string; VB string comparison treats "" and Nothing as equal, so setting "" over
			' Nothing raises no change.
			If Not String.IsNullOrEmpty(value) Then value = value.Trim

			' This check runs before the equality test, so once the entity is no longer Created
			' even assigning the current name throws ArgumentException.
			If Not Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
				Throw New ArgumentException("Cannot change the Control Name of an existing filter item.")
			End If
			If value <> Me.m_ControlName Then
				Me.OnPropertyChanging()
				Me.m_ControlName = value
				Me.OnPropertyChanged(ControlNameDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly ControlPropertyDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, String)(Function(csfc) csfc.ControlProperty)
	Private m_ControlProperty As String
	<BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100)>
	Public Property ControlProperty As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_ControlProperty
		End Get
		Set(ByVal value As String)
			' Same trimming and Created-only rule as ControlName, with the state checked before
			' the value is compared.
			If Not String.IsNullOrEmpty(value) Then value = value.Trim

			If Not Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
				Throw New ArgumentException("Cannot change the Control Property of an existing filter item.")
			End If
			If value <> Me.m_ControlProperty Then
				Me.OnPropertyChanging()
				Me.m_ControlProperty = value
				Me.OnPropertyChanged(ControlPropertyDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly PropertyValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, Object)(Function(csfc) csfc.PropertyValue)
	Private m_PropertyValue As Object
	<BusinessEntityPropertyDescriptor(SqlDbType.Variant, IsNullable:=True)>
	Public Property PropertyValue As Object
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_PropertyValue
		End Get
		Set(ByVal value As Object)
			' Nothing over Nothing is no change, and Nothing over a value is a change; otherwise
			' the new value's own Equals decides, so a boxed Integer 1 over a boxed Long 1 counts
			' as a change because Int32.Equals returns False for a Long.
			If (value Is Nothing And Me.m_PropertyValue IsNot Nothing) OrElse (value IsNot Nothing AndAlso Not value.Equals(Me.m_PropertyValue)) Then
				Me.OnPropertyChanging()
				Me.m_PropertyValue = value
				Me.OnPropertyChanged(PropertyValueDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly FilterCollectionDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterControl, BusinessEntityCollection(Of CsStoredFilterCollectionItem))(Function(csfc) csfc.FilterCollection)
	''' <summary>
	''' WithEvents connects the ListChanged handler below; the collection is created with the entity
	''' and the read-only property never replaces it.
	''' </summary>
	Private WithEvents m_FilterCollection As New BusinessEntityCollection(Of CsStoredFilterCollectionItem)
	<BusinessEntityPropertyDescriptor>
	Public ReadOnly Property FilterCollection As BusinessEntityCollection(Of CsStoredFilterCollectionItem)
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_FilterCollection
		End Get
	End Property

	''' <summary>
	''' After the base class finishes its own load step, the child items are told to finish theirs;
	''' this is skipped when the collection is empty.
	''' </summary>
	Protected Overrides Sub EndLoadEntityInternal()
		MyBase.EndLoadEntityInternal()

		If Me.FilterCollection.Any Then
			Me.FilterCollection.EndLoadEntities()
		End If
	End Sub

	''' <summary>
	''' Mirrors the load step: the base save completes first, then the items complete theirs if
	''' there are any.
	''' </summary>
	Protected Overrides Sub EndSaveEntityInternal()
		MyBase.EndSaveEntityInternal()

		If Me.FilterCollection.Any Then
			Me.FilterCollection.EndSaveEntities()
		End If
	End Sub

	Private Sub m_FilterCollection_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles m_FilterCollection.ListChanged
		' A descriptor means an item property changed; PersistenceState and the loading, reloading
		' and saving flags are filtered out, so load and save bookkeeping on items does not mark
		' the control changed.
		If Not e.PropertyDescriptor Is Nothing Then
			If e.PropertyDescriptor.Name <> BusinessEntityBase.PersistenceStateDescriptor.Name AndAlso
				e.PropertyDescriptor.Name <> IsLoadingDescriptor.Name AndAlso
				e.PropertyDescriptor.Name <> IsReloadingDescriptor.Name AndAlso
				e.PropertyDescriptor.Name <> IsSavingDescriptor.Name Then
				Me.OnPropertyChanged(FilterCollectionDescriptor)
			End If
		Else
			' Without a descriptor (such as an add, remove or reset) the change is always
			' forwarded.
			Me.OnPropertyChanged(FilterCollectionDescriptor)
		End If
	End Sub
End Class

Public Class CsStoredFilterCollectionItem
Inherits BusinessEntityBase

	Public Shared ReadOnly StoredFilterCollectionItemIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, System.Guid)(Function(csfci) csfci.StoredFilterCollectionItemID)
	''' <summary>
	''' A fresh Guid per publicly constructed item, matching the control's constructor.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Me.m_StoredFilterCollectionItemID = Guid.NewGuid
	End Sub

	''' <summary>
	''' Sets the ID without running the setter's checks, for subclasses that supply a known ID.
	''' </summary>
	Protected Sub New(ByVal storedFilterCollectionItemID As System.Guid)
		MyBase.New()
		Me.m_StoredFilterCollectionItemID = storedFilterCollectionItemID
	End Sub
	Private m_StoredFilterCollectionItemID As System.Guid
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
	Public Property StoredFilterCollectionItemID As System.Guid
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_StoredFilterCollectionItemID
		End Get
		Set(ByVal value As System.Guid)
			If value = System.Guid.Empty Then
				Throw New ArgumentException("Cannot set " & StoredFilterCollectionItemIDDescriptor.Name & " to Guid.Empty.")
			End If
			If Not value = Me.m_StoredFilterCollectionItemID Then
				If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
					Throw New InvalidOperationException("Can only set the " & StoredFilterCollectionItemIDDescriptor.Name & " when the PersistanceState = Created.")
				End If
				Me.OnPropertyChanging()
				Me.m_StoredFilterCollectionItemID = value
				Me.OnPropertyChanged(StoredFilterCollectionItemIDDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly StoredFilterControlDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, CsStoredFilterControl)(Function(csfci) csfci.StoredFilterControl)
	Private m_StoredFilterControl As CsStoredFilterControl
	''' <summary>
	''' Back-reference to the owning control, stored in the StoredFilterControlID column.
	''' </summary>
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="StoredFilterControlID")>
	Public Property StoredFilterControl As CsStoredFilterControl
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_StoredFilterControl
		End Get
		Set(ByVal value As CsStoredFilterControl)
			If value Is Nothing Then
				Throw New ArgumentException("Cannot set " & StoredFilterControlDescriptor.Name & " to Nothing.")
			End If
			' A reference comparison, so moving an item to another control instance is only
			' allowed while Created.
			If Not value Is Me.m_StoredFilterControl Then
				If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
					Throw New InvalidOperationException("Can only set the " & StoredFilterControlDescriptor.Name & " when the PersistanceState = Created.")
				End If
				Me.OnPropertyChanging()
				Me.m_StoredFilterControl = value
				Me.OnPropertyChanged(StoredFilterControlDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly ItemIdentifierDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, Object)(Function(csfci) csfci.ItemIdentifier)
	Private m_ItemIdentifier As Object
	<BusinessEntityPropertyDescriptor(SqlDbType.Variant)>
	Public Property ItemIdentifier As Object
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_ItemIdentifier
		End Get
		Set(ByVal value As Object)
			' Nothing is refused with a general Exception; unlike the key properties there is no
			' state check, so the identifier can change after the item is saved.
			If value Is Nothing Then
				Throw New Exception("Item Identifier cannot be nothing.")
			End If
			' On first assignment the field is Nothing, and for strings and ordinary value types
			' Equals(Nothing) is False, so the first value always raises a change.
			If Not value.Equals(Me.m_ItemIdentifier) Then
				Me.OnPropertyChanging()
				Me.m_ItemIdentifier = value
				Me.OnPropertyChanged(ItemIdentifierDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly ItemPropertyDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, String)(Function(csfci) csfci.ItemProperty)
	Private m_ItemProperty As String
	<BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100, IsNullable:=True)>
	Public Property ItemProperty As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_ItemProperty
		End Get
		Set(ByVal value As String)
			' Nullable in the database, but still trimmed and locked once the item leaves the
			' Created state.
			If Not String.IsNullOrEmpty(value) Then value = value.Trim

			If Not Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
				Throw New ArgumentException("Cannot change the Item Property of an existing filter collection item.")
			End If
			If value <> Me.m_ItemProperty Then
				Me.OnPropertyChanging()
				Me.m_ItemProperty = value
				Me.OnPropertyChanged(ItemPropertyDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly PropertyValueDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilterCollectionItem, Object)(Function(csfci) csfci.PropertyValue)
	Private m_PropertyValue As Object
	<BusinessEntityPropertyDescriptor(SqlDbType.Variant, IsNullable:=True)>
	Public Property PropertyValue As Object
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_PropertyValue
		End Get
		Set(ByVal value As Object)
			' Same change test as the control's PropertyValue: the new value's Equals decides, and
			' Nothing replaces a value only when one was set.
			If (value Is Nothing And Me.m_PropertyValue IsNot Nothing) OrElse (value IsNot Nothing AndAlso Not value.Equals(Me.m_PropertyValue)) Then
				Me.OnPropertyChanging()
				Me.m_PropertyValue = value
				Me.OnPropertyChanged(PropertyValueDescriptor)
			End If
		End Set
	End Property

End Class

Public Class CsQuickFilter
Inherits BusinessEntityBase

	''' <summary>
	''' This class has no constructor that assigns the field, so StoredFilterID starts as Guid.Empty
	''' and must be set while Created; the setter refuses to put Empty back.
	''' </summary>
	Public Shared ReadOnly StoredFilterIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsQuickFilter, System.Guid)(Function(cqf) cqf.StoredFilterID)
	Private m_StoredFilterID As System.Guid
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
	Public Property StoredFilterID As System.Guid
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_StoredFilterID
		End Get
		Set(ByVal value As System.Guid)
			If value = System.Guid.Empty Then
				Throw New ArgumentException("Cannot set " & StoredFilterIDDescriptor.Name & " to Guid.Empty.")
			End If
			If Not value = Me.m_StoredFilterID Then
				If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
					Throw New InvalidOperationException("Can only set the " & StoredFilterIDDescriptor.Name & " when the PersistanceState = Created.")
				End If
				Me.OnPropertyChanging()
				Me.m_StoredFilterID = value
				Me.OnPropertyChanged(StoredFilterIDDescriptor)
			End If
		End Set
	End Property

	''' <summary>
	''' Also starts as Guid.Empty and follows the same non-Empty, Created-only rule as
	''' StoredFilterID.
	''' </summary>
	Public Shared ReadOnly QuickFilterOwnerIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsQuickFilter, System.Guid)(Function(cqf) cqf.QuickFilterOwnerID)
	Private m_QuickFilterOwnerID As System.Guid
	<BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
	Public Property QuickFilterOwnerID As System.Guid
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_QuickFilterOwnerID
		End Get
		Set(ByVal value As System.Guid)
			If value = System.Guid.Empty Then
				Throw New ArgumentException("Cannot set " & QuickFilterOwnerIDDescriptor.Name & " to Guid.Empty.")
			End If
			If Not value = Me.m_QuickFilterOwnerID Then
				If Me.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
					Throw New InvalidOperationException("Can only set the " & QuickFilterOwnerIDDescriptor.Name & " when the PersistanceState = Created.")
				End If
				Me.OnPropertyChanging()
				Me.m_QuickFilterOwnerID = value
				Me.OnPropertyChanged(QuickFilterOwnerIDDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly FormNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsQuickFilter, String)(Function(cqf) cqf.FormName)
	Private m_FormName As String
	<BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=100)>
	Public Property FormName As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_FormName
		End Get
		Set(ByVal value As String)
			' Here the state is checked before trimming, so the outcome matches the other string
			' keys: any assignment outside Created throws, even one that repeats the current
			' value.
			If Not Me.PersistenceState = IPersistenceState.PersistenceStateEnum.Created Then
				Throw New InvalidOperationException("Can only set the " & FormNameDescriptor.Name & " when the PersistanceState = Created.")
			End If
			If Not String.IsNullOrEmpty(value) Then value = value.Trim

			If value <> Me.m_FormName Then
				Me.OnPropertyChanging()
				Me.m_FormName = value
				Me.OnPropertyChanged(FormNameDescriptor)
			End If
		End Set
	End Property

	Public Shared ReadOnly FilterNameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsQuickFilter, String)(Function(cqf) cqf.FilterName)
	Private m_FilterName As String
	''' <summary>
	''' The attribute gives no SQL type or length; FilterName also has no state check, so a quick
	''' filter can be renamed after it is persisted, unlike FormName.
	''' </summary>
	<BusinessEntityPropertyDescriptor()>
	Public Property FilterName As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return Me.m_FilterName
		End Get
		Set(ByVal value As String)
			' Trims surrounding whitespace; as elsewhere, "" and Nothing compare equal, so
			' switching between them raises no change.
			If Not String.IsNullOrEmpty(value) Then value = value.Trim

			If value <> Me.m_FilterName Then
				Me.OnPropertyChanging()
				Me.m_FilterName = value
				Me.OnPropertyChanged(FilterNameDescriptor)
			End If
		End Set
	End Property

End Class
