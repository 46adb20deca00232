' Holds one link between a permission group and a permission, plus an access flag, with column
' mappings supplied through the base entity's property descriptors. The two link properties are
' writable only while the entity is in the Created state. CanAccess can change at any time and
' raises change notifications around the write.
Option Explicit On
Option Infer Off



''' <summary>
''' Links a permission group to a permission and records whether that group can access it.
''' </summary>
Public Class CsPermissionReference : Inherits BusinessEntityBase

#Region "Declarations"

  Private m_PermissionGroup As CsPermissionGroup
  Private m_Permission As CsPermission
  Private m_CanAccess As Boolean

#End Region

#Region "Attributes"

  ''' <summary>
  ''' Descriptors are built once per type from lambda selectors. CanAccessDescriptor is the one
  ''' passed to OnPropertyChanged to identify the changed property.
  ''' </summary>
  Public Shared ReadOnly PermissionGroupDescriptor As BusinessEntityPropertyDescriptor =
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionReference, CsPermissionGroup)(Function(cpr) cpr.PermissionGroup)
  Public Shared ReadOnly PermissionDescriptor As BusinessEntityPropertyDescriptor =
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionReference, CsPermission)(Function(cpr) cpr.Permission)
  Public Shared ReadOnly CanAccessDescriptor As BusinessEntityPropertyDescriptor =
    BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Of CsPermissionReference, Boolean)(Function(cpr) cpr.CanAccess)

#End Region

#Region "Constructors"

#End Region

#Region "Properties"

  ''' <summary>
  ''' Mapped to the UniqueIdentifier column PermissionGroupID.
  ''' </summary>
  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PermissionGroupID")>
  Public Property PermissionGroup As CsPermissionGroup
    Get
      Return m_PermissionGroup
    End Get

    Set(value As CsPermissionGroup)
      ' Any persistence state other than Created throws, so the group can be assigned only on a
      ' newly created entity. This setter raises no change notifications.
      If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then Throw New Exception("Can only set PermissionGroup when creating.")

      m_PermissionGroup = value
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier, DatabaseColumnName:="PermissionID")>
  Public Property Permission As CsPermission
    Get
      Return m_Permission
    End Get

    Set(value As CsPermission)
      ' Same Created-only rule as PermissionGroup, again with no change notifications.
      If PersistenceState <> IPersistenceState.PersistenceStateEnum.Created Then Throw New Exception("Can only set Permission when creating.")

      m_Permission = value
    End Set
  End Property

  <BusinessEntityPropertyDescriptor(SqlDbType.Bit)>
  Public Property CanAccess As Boolean
    Get
      Return m_CanAccess
    End Get

    Set(value As Boolean)
      ' Assigning the current value returns early, so neither notification fires.
      If value = m_CanAccess Then Return

      ' Changing is raised before the field is written and Changed after it, so both notifications
      ' bracket the update.
      OnPropertyChanging()
      m_CanAccess = value
      OnPropertyChanged(CanAccessDescriptor)
    End Set
  End Property

#End Region

#Region "Methods"


#End Region

#Region "Events"

#End Region

End Class
