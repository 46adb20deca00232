' Defines a stored search filter entity: its identity, name, description, group, form, owner,
' flags, child filter controls and sort sequence, each with a shared property descriptor that
' change notifications refer to. Setters follow one pattern: normalise the value, skip if
' unchanged, call OnPropertyChanging, assign, then OnPropertyChanged with the matching descriptor.
' The OnPropertyChanged override stamps LastUpdatedOn for a chosen subset of properties, and edits
' inside FilterControls feed into the same path through the ListChanged handler. When the entity
' is attached to a CsStoredFilterCollection, turning IsDefaultFilter on clears the flag on other
' filters in the same FilterGroup.
Imports System.ComponentModel

<ClassPermissionToken(PermissionCodeEnum.StoredSearches_ActivitySearch_ViewOtherStoredSearches)>
<ClassPermissionToken(PermissionCodeEnum.StoredSearches_MessageSearch_ViewOtherStoredSearches)>
<ClassPermissionToken(PermissionCodeEnum.StoredSearches_VariationSearch_ViewOtherStoredSearches)>
<ClassPermissionToken(PermissionCodeEnum.StoredSearches_ActivitySearch_RemoveOtherStoredSearches)>
<ClassPermissionToken(PermissionCodeEnum.StoredSearches_MessageSearch_RemoveOtherStoredSearches)>
<ClassPermissionToken(PermissionCodeEnum.StoredSearches_VariationSearch_RemoveOtherStoredSearches)>
Public Class CsStoredFilter
	Inherits BusinessEntityBase

#Region "Static Constructor"

	''' <summary>
	''' Builds every descriptor once per type from a property lambda, before any instance exists.
	''' The override of OnPropertyChanged compares descriptors by reference with Is, so setters and
	''' that override must use these shared instances.
	''' </summary>
	Shared Sub New()

		StoredFilterIDDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, System.Guid)(
			Function(csf) csf.StoredFilterID)

		FilterNameDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, String)(
		  Function(csf) csf.FilterName)

		FilterDescriptionDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, String)(
		  Function(csf) csf.FilterDescription)

		FilterGroupDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Integer)(
		  Function(csf) csf.FilterGroup)

		FormNameDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, String)(
		  Function(csf) csf.FormName)

		FilterOwnerDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, IPrimaryKey(Of System.Guid))(
		  Function(csf) csf.FilterOwner)

		IsQuickFilterDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Boolean)(
		  Function(csf) csf.IsQuickFilter)

		IsCompanyFilterDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Boolean)(
		  Function(csf) csf.IsCompanyFilter)

		IsDefaultFilterDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Boolean)(
		  Function(csf) csf.IsDefaultFilter)

		LastUpdatedOnDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, DateTime)(
		  Function(csf) csf.LastUpdatedOn)

		LastUpdatedByDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, String)(
		  Function(csf) csf.LastUpdatedBy)

		FilterControlsDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, BusinessEntityCollection(Of CsStoredFilterControl))(
		  Function(csf) csf.FilterControls)

		SequenceDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, Integer)(
			Function(csf) csf.Sequence)

		FilterOwnerDisplayValueDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsStoredFilter, String)(
			Function(csf) csf.FilterOwnerDisplayValue)

	End Sub

#End Region

#Region "Constructors"
	''' <summary>
	''' Each new entity starts with a fresh Guid, so StoredFilterID is never Guid.Empty without an
	''' explicit assignment.
	''' </summary>
	Public Sub New()
		MyBase.New()
		m_StoredFilterID = System.Guid.NewGuid
	End Sub

	''' <summary>
	''' Lets derived code supply an existing key. Unlike the StoredFilterID setter, it does not
	''' reject Guid.Empty and does not check PersistenceState.
	''' </summary>
	Protected Sub New(ByVal storedFilterID As Guid)
		MyBase.New()
		m_StoredFilterID = storedFilterID
	End Sub
#End Region

#Region "Property Descriptors"

	Public Shared ReadOnly StoredFilterIDDescriptor As BusinessEntityPropertyDescriptor
	Private m_StoredFilterID As System.Guid


	Public Shared ReadOnly FilterNameDescriptor As BusinessEntityPropertyDescriptor
	Private m_FilterName As String

	Public Shared ReadOnly FilterDescriptionDescriptor As BusinessEntityPropertyDescriptor
	Private m_FilterDescription As String

	Public Shared ReadOnly FilterGroupDescriptor As BusinessEntityPropertyDescriptor
	''' <summary>
	''' Starts at 1 rather than 0. IsDefaultFilter exclusivity is enforced per group value, so new
	''' filters share group 1 until this is changed.
	''' </summary>
	Private m_FilterGroup As Integer = 1

	Public Shared ReadOnly FormNameDescriptor As BusinessEntityPropertyDescriptor
	Private m_FormName As String

	Public Shared ReadOnly FilterOwnerDescriptor As BusinessEntityPropertyDescriptor
	Private m_FilterOwner As IPrimaryKey(Of System.Guid)

	Public Shared ReadOnly IsQuickFilterDescriptor As BusinessEntityPropertyDescriptor

	Public Shared ReadOnly IsCompanyFilterDescriptor As BusinessEntityPropertyDescriptor
	Private m_IsCompanyFilter As Boolean

	Public Shared ReadOnly IsDefaultFilterDescriptor As BusinessEntityPropertyDescriptor
	Private m_IsDefaultFilter As Boolean

	Public Shared ReadOnly LastUpdatedOnDescriptor As BusinessEntityPropertyDescriptor
	Private m_LastUpdated As DateTime

	Public Shared ReadOnly LastUpdatedByDescriptor As BusinessEntityPropertyDescriptor
	Private m_LastUpdatedBy As String

	Public Shared ReadOnly FilterControlsDescriptor As BusinessEntityPropertyDescriptor

	Public Shared ReadOnly SequenceDescriptor As BusinessEntityPropertyDescriptor
	Private m_Sequence As Integer

	Public Shared ReadOnly FilterOwnerDisplayValueDescriptor As BusinessEntityPropertyDescriptor

#End Region

#Region "Properties"

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier)>
	Public Property StoredFilterID() As Guid
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_StoredFilterID
		End Get
		Set(ByVal value As Guid)
			' The empty-Guid check runs before the equality test, so assigning Guid.Empty always
			' throws, even on an entity that is already persisted.
			If value = Guid.Empty Then Throw New ArgumentException("Cannot set " & StoredFilterIDDescriptor.Name & " to Guid.Empty.")
			If Value <> m_StoredFilterID Then
				' The key may only change while the entity is still Created. Assigning the current
				' value on a persisted entity is a silent no-op, because the equality test comes
				' first.
				If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
					Throw New InvalidOperationException("Can only set the " & StoredFilterIDDescriptor.Name & " when the PersistanceState = Created.")
				End If
				OnPropertyChanging()
				m_StoredFilterID = value
				OnPropertyChanged(StoredFilterIDDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar, MaxLength:=100)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_ActivitySearch_EditOtherCompanyName)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_MessageSearch_EditOtherCompanyName)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_VariationSearch_EditOtherCompanyName)>
	Public Property FilterName() As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_FilterName
		End Get
		Set(ByVal value As String)
			' Trims surrounding whitespace. For example, "  Open jobs " becomes "Open jobs", and "
			' " becomes "". The VB <> comparison treats Nothing and "" as equal, so changing
			' between them raises no change.
			If Not String.IsNullOrEmpty(value) Then value = value.Trim
			If value <> m_FilterName Then
				Dim descriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function() FilterName)
				OnPropertyChanging()
				m_FilterName = value
				' Validation runs after the field is assigned, against the descriptor's declared
				' NVarChar length of 100.
				ValidateStringProperty(descriptor, FilterName)
				OnPropertyChanged(descriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar, MaxLength:=250, IsNullable:=True)>
	Public Property FilterDescription() As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_FilterDescription
		End Get
		Set(ByVal Value As String)
			' Uses the same trim-and-compare rules as FilterName. This column is nullable, with a
			' maximum length of 250.
			If Not String.IsNullOrEmpty(Value) Then Value = Value.Trim
			If Value <> m_FilterDescription Then
				Dim descriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function() FilterDescription)
				OnPropertyChanging()
				m_FilterDescription = Value
				ValidateStringProperty(descriptor, FilterDescription)
				OnPropertyChanged(descriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Int)>
	Public Property FilterGroup() As Integer
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_FilterGroup
		End Get
		Set(value As Integer)
			If value <> m_FilterGroup Then
				OnPropertyChanging()
				m_FilterGroup = value
				OnPropertyChanged(FilterGroupDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.VarChar, MaxLength:=100)>
	Public Property FormName() As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_FormName
		End Get
		Set(ByVal value As String)
			' The state check runs before trimming and comparison, so any assignment on a
			' non-Created entity throws, even one repeating the current value.
			If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then
				Throw New InvalidOperationException("Can only set the " & FormNameDescriptor.Name & " when the PersistanceState = Created.")
			End If
			If Not String.IsNullOrEmpty(value) Then value = value.Trim
			If value <> m_FormName Then
				OnPropertyChanging()
				m_FormName = value
				OnPropertyChanged(FormNameDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.UniqueIdentifier, DatabaseColumnName:="FilterOwnerID", IsNullable:=True)>
	Public Overridable Property FilterOwner() As IPrimaryKey(Of System.Guid)
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_FilterOwner
		End Get
		Set(ByVal value As IPrimaryKey(Of System.Guid))
			' Compares references, not key values. A different IPrimaryKey object carrying the
			' same Guid still counts as a change. FilterOwnerDisplayValue is notified too because
			' it is derived from the owner.
			If value IsNot m_FilterOwner Then
				OnPropertyChanging()
				m_FilterOwner = value
				OnPropertyChanged(FilterOwnerDescriptor)
				OnPropertyChanged(FilterOwnerDisplayValueDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor>
	Public Overridable Property IsQuickFilter() As Boolean
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			' Always False, and the setter discards its value. There is no backing field; derived
			' types can override this because it is Overridable.
			Return False
		End Get
		Set
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Bit)>
	Public Property IsCompanyFilter() As Boolean
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_IsCompanyFilter
		End Get
		Set(ByVal value As Boolean)
			If value <> m_IsCompanyFilter Then
				OnPropertyChanging()
				m_IsCompanyFilter = value
				OnPropertyChanged(IsCompanyFilterDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Bit)>
	Public Property IsDefaultFilter() As Boolean
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_IsDefaultFilter
		End Get
		Set(ByVal value As Boolean)
			If value <> m_IsDefaultFilter Then
				OnPropertyChanging()
				m_IsDefaultFilter = value
				OnPropertyChanged(IsDefaultFilterDescriptor)
				' Enforces one default per FilterGroup, but only outside loading and only when a
				' collection link is set. For example, A and B are in group 1 and B is default:
				' setting A true sets B false, while a default in group 2 stays. Clearing a
				' sibling passes False, so it does not cascade.
				If value And Not IsLoading And m_StoredFilterCollection IsNot Nothing Then
					For Each csf In m_StoredFilterCollection.Where(Function(sf) sf.IsDefaultFilter And sf.FilterGroup = FilterGroup)
						If csf IsNot Me Then csf.IsDefaultFilter = False
					Next
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Stored in the LastUpdatedOnUTC column. It is normally written by the OnPropertyChanged
	''' override, not by callers.
	''' </summary>
	<BusinessEntityPropertyDescriptor(Data.SqlDbType.DateTime, DatabaseColumnName:="LastUpdatedOnUTC")>
	Public Property LastUpdatedOn() As DateTime
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_LastUpdated
		End Get
		Set(ByVal value As DateTime)
			If value <> m_LastUpdated Then
				OnPropertyChanging()
				m_LastUpdated = value
				OnPropertyChanged(LastUpdatedOnDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.NVarChar, MaxLength:=50)>
	Public Property LastUpdatedBy() As String
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_LastUpdatedBy
		End Get
		Set(ByVal value As String)
			If Not String.IsNullOrEmpty(value) Then value = value.Trim
			If value <> m_LastUpdatedBy Then
				OnPropertyChanging()
				m_LastUpdatedBy = value
				OnPropertyChanged(LastUpdatedByDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_ActivitySearch_EditOtherCompanyFilterCriteria)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_MessageSearch_EditOtherCompanyFilterCriteria)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_VariationSearch_EditOtherCompanyFilterCriteria)>
	Public ReadOnly Property FilterControls() As BusinessEntityCollection(Of CsStoredFilterControl)
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_FilterControls
		End Get
	End Property

	''' <summary>
	''' Declared WithEvents so the ListChanged handler below can turn edits to child controls into a
	''' change of this entity.
	''' </summary>
	Private WithEvents m_FilterControls As New BusinessEntityCollection(Of CsStoredFilterControl)

	Private Sub m_FilterControls_ListChanged(sender As Object, e As ListChangedEventArgs) Handles m_FilterControls.ListChanged
		' A Nothing descriptor means an add, remove or reset, and it counts as a real change.
		' Notifications about persistence, loading, reloading or saving state of a child are
		' ignored. Without this filter, loading or saving children would mark the parent as edited
		' and restamp LastUpdatedOn.
		If e.PropertyDescriptor Is Nothing OrElse
			e.PropertyDescriptor.Name <> PersistenceStateDescriptor.Name AndAlso
			e.PropertyDescriptor.Name <> IsLoadingDescriptor.Name AndAlso
			e.PropertyDescriptor.Name <> IsReloadingDescriptor.Name AndAlso
			e.PropertyDescriptor.Name <> IsSavingDescriptor.Name Then
			OnPropertyChanged(FilterControlsDescriptor)
		End If
	End Sub

	Private m_StoredFilterCollection As CsStoredFilterCollection = Nothing
	''' <summary>
	''' Back-reference used only by the IsDefaultFilter setter. While it is Nothing, setting
	''' IsDefaultFilter leaves other filters untouched.
	''' </summary>
	Friend WriteOnly Property StoredFilterCollection As CsStoredFilterCollection
		Set(value As CsStoredFilterCollection)
			m_StoredFilterCollection = value
		End Set
	End Property

	<BusinessEntityPropertyDescriptor(Data.SqlDbType.Int)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_ActivitySearch_EditSequenceCompany)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_ActivitySearch_EditSequenceOtherUsers)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_MessageSearch_EditSequenceCompany)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_MessageSearch_EditSequenceOtherUsers)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_VariationSearch_EditSequenceCompany)>
	<PropertyPermissionToken(PermissionCodeEnum.StoredSearches_VariationSearch_EditSequenceOtherUsers)>
	Public Property Sequence As Integer
		<System.Diagnostics.DebuggerStepThrough()>
		Get
			Return m_Sequence
		End Get
		Set(value As Integer)
			If value <> m_Sequence Then
				OnPropertyChanging()
				m_Sequence = value
				OnPropertyChanged(SequenceDescriptor)
			End If
		End Set
	End Property

	<BusinessEntityPropertyDescriptor>
	Public Overridable ReadOnly Property FilterOwnerDisplayValue() As String
		Get
			' Returns "" when there is no owner. Otherwise it returns the owner's Guid key as
			' text, so no lookup of the owner's name happens here.
			If FilterOwner Is Nothing Then Return String.Empty
			Return FilterOwner.PrimaryKey.ToString()
		End Get

	End Property
#End Region

#Region "Methods"

	''' <summary>
	''' Identifies the entity by its FilterName, which may be Nothing or "".
	''' </summary>
	Public Overrides Function GetAlias() As String
		Return Me.FilterName
	End Function

	''' <summary>
	''' After the base work, passes end-of-load on to the child controls. The call is skipped when
	''' the collection is empty.
	''' </summary>
	Protected Overrides Sub EndLoadEntityInternal()
		MyBase.EndLoadEntityInternal()
		If FilterControls.Any Then
			FilterControls.EndLoadEntities()
		End If

	End Sub

	''' <summary>
	''' Mirrors EndLoadEntityInternal, finishing the save of the child controls after the entity's
	''' own save bookkeeping.
	''' </summary>
	Protected Overrides Sub EndSaveEntityInternal()
		MyBase.EndSaveEntityInternal()
		If FilterControls.Any Then
			FilterControls.EndSaveEntities()
		End If
	End Sub

	Protected Overrides Sub OnPropertyChanged(ByVal propertyDescriptor As BusinessEntityPropertyDescriptor, Optional ByVal behaviour As BusinessEntityBase.PropertyChangeBehaviourEnum = PropertyChangeBehaviourEnum.DefaultBehaviour)
		' Stamps LastUpdatedOn only for name, description, owner, default flag and control edits.
		' FilterGroup, FormName, IsCompanyFilter and Sequence changes do not stamp it. The stamp
		' runs before the base notification, so listeners see the new timestamp. Setting
		' LastUpdatedOn re-enters here with its own descriptor, which is not in the list, so it
		' does not recurse. The IsLoading check keeps loaded timestamps unchanged.
		If Not IsLoading AndAlso
			(propertyDescriptor Is FilterNameDescriptor Or
			propertyDescriptor Is FilterDescriptionDescriptor Or
			propertyDescriptor Is FilterOwnerDescriptor Or
			propertyDescriptor Is IsDefaultFilterDescriptor Or
			propertyDescriptor Is FilterControlsDescriptor) Then
			LastUpdatedOn = DateTime.Now
		End If

		MyBase.OnPropertyChanged(propertyDescriptor, behaviour)
	End Sub

#End Region

End Class
