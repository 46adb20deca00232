' Models a permission group that grants or denies permissions through its own permission
' references and inherits from parent groups, and answers whether the group holds a given
' permission. GetPermissionResult builds a result from three sources: this group's direct
' CanAccess entries, the results of child permissions in the permission tree, and either the
' direct entries on ancestor permissions or the results from parent groups. HasPermission reads
' that result, walks up the permission tree, and asks parent groups last. Results are cached per
' permission. Every change to permission references or parent groups first clears the affected
' cache entries, here and in all child groups, and then raises PermissionReferenceChanged.
' AddParentPermissionGroup and RemoveParentPermissionGroup keep parent and child links in both
' directions, and cache clearing depends on those links.
Imports System.Runtime.CompilerServices
Imports System.Collections.Concurrent
Imports System.Linq.Expressions

<DebuggerDisplay("Name = {Name}")>
Public MustInherit Class CsPermissionGroup
    Inherits BusinessEntityBaseWithSavePattern

#Region "Flag Enums"

    ''' <summary>
    ''' Records where a result came from. The values are separate bits, so they can be ORed with a
    ''' PermissionAccessEnum value (bits 1 and 2) without overlapping.
    ''' </summary>
    Private Enum PermissionSourceEnum
        Blank = 0
        Direct = 4
        Calculated = 8
    End Enum

    ''' <summary>
    ''' Records which way access goes. Mixed has both bits set, so ORing a True and a False result
    ''' gives Mixed: 1 Or 2 = 3.
    ''' </summary>
    Private Enum PermissionAccessEnum
        Blank = 0
        [True] = 1
        [False] = 2
        Mixed = [True] Or [False]
    End Enum

    ''' <summary>
    ''' The value of GetPermissionResult is a source bit ORed with access bits, plus bit 64 when a
    ''' direct entry disagrees with its child permissions. The values are True 5, False 6, MixedTrue
    ''' 69, MixedFalse 70, CalculatedTrue 9, CalculatedFalse 10 and CalculatedMixed 11. Masking any
    ''' of them with 3 recovers the access bits, which is how child results are combined.
    ''' </summary>
    Public Enum PermissionResultEnum
        Blank = 0
        [True] = PermissionSourceEnum.Direct Or PermissionAccessEnum.True
        MixedTrue = INTERNALLY_MIXED_PERMISSIONS Or PermissionSourceEnum.Direct Or PermissionAccessEnum.True
        [False] = PermissionSourceEnum.Direct Or PermissionAccessEnum.False
        MixedFalse = INTERNALLY_MIXED_PERMISSIONS Or PermissionSourceEnum.Direct Or PermissionAccessEnum.False
        CalculatedTrue = PermissionSourceEnum.Calculated Or PermissionAccessEnum.True
        CalculatedFalse = PermissionSourceEnum.Calculated Or PermissionAccessEnum.False
        CalculatedMixed = PermissionSourceEnum.Calculated Or PermissionAccessEnum.Mixed
    End Enum

    ''' <summary>
    ''' This is a bit test that is true when every bit of containsEnum is set in sourceEnum. A Blank
    ''' (0) argument is contained in every value.
    ''' </summary>
    Private Shared Function ContainsPermissionSourceEnum(sourceEnum As PermissionSourceEnum, containsEnum As PermissionSourceEnum) As Boolean
        Return (sourceEnum And containsEnum) = containsEnum
    End Function

    ''' <summary>
    ''' Merges flags with a bitwise Or.
    ''' </summary>
    Private Shared Function AddPermissionSourceEnum(sourceEnum As PermissionSourceEnum, addEnum As PermissionSourceEnum) As PermissionSourceEnum
        Return sourceEnum Or addEnum
    End Function

    ''' <summary>
    ''' Same bit test for access flags. Mixed (3) contains True (1) because 3 And 1 = 1, but True
    ''' does not contain Mixed because 1 And 3 = 1, not 3.
    ''' </summary>
    Private Shared Function ContainsPermissionAccessEnum(sourceEnum As PermissionAccessEnum, containsEnum As PermissionAccessEnum) As Boolean
        Return (sourceEnum And containsEnum) = containsEnum
    End Function

    Private Shared Function AddPermissionAccessEnum(sourceEnum As PermissionAccessEnum, addEnum As PermissionAccessEnum) As PermissionAccessEnum
        Return sourceEnum Or addEnum
    End Function

#End Region

#Region " PermissionReference Changed "

    ''' <summary>
    ''' OnPermissionReferenceChanged raises this after the cached results for the permission have
    ''' been cleared, so handlers that query again see fresh values.
    ''' </summary>
    Public Event PermissionReferenceChanged(permission As CsPermission)

#End Region


    ''' <summary>
    ''' Bit 64 sits above all source and access bits. It marks MixedTrue and MixedFalse without
    ''' changing their source or access part, and masking child results with 3 strips it.
    ''' </summary>
    Private Const INTERNALLY_MIXED_PERMISSIONS As Int32 = 64

    ''' <summary>
    ''' These descriptors are built once from property lambdas; the handlers at the end of the class
    ''' pass them to OnPropertyChanged.
    ''' </summary>
    Public Shared ReadOnly PermissionGroupIDDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(cpg As CsPermissionGroup) cpg.PermissionGroupID)
    Public Shared ReadOnly SystemCodeDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(cpg As CsPermissionGroup) cpg.SystemCode)
    Public Shared ReadOnly NameDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(cpg As CsPermissionGroup) cpg.Name)
    Public Shared ReadOnly ParentPermissionGroupsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(cpg As CsPermissionGroup) cpg.ParentPermissionGroups)
    Public Shared Property PermissionsDescriptor As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(cpg As CsPermissionGroup) cpg.Permissions)


#Region "Constructors"

    Protected Sub New()

    End Sub

#End Region


#Region "Invalidation Cache"

    ''' <summary>
    ''' Holds cached GetPermissionResult values keyed by permission instance, Blank results
    ''' included. Only RemoveCacheForPermission clears entries, so every path that changes what a
    ''' result depends on must call it, both here and in child groups.
    ''' </summary>
    Private m_PermissionResultDictionary As ConcurrentDictionary(Of CsPermission, PermissionResultEnum) = New ConcurrentDictionary(Of CsPermission, PermissionResultEnum)

#End Region


#Region " ORM Properties "


    <BusinessEntityPropertyDescriptor(SqlDbType.UniqueIdentifier)>
    Public Property PermissionGroupID As Guid
        Get
            Return m_PermissionGroupID
        End Get
        Protected Set(value As Guid)
            ' The ID may change only while loading or while the entity is still in the Created
            ' state. Otherwise it keeps the fresh Guid from the field initialiser.
            If Not (IsLoading Or MyBase.PersistenceState = IPersistenceState.PersistenceStateEnum.Created) Then Throw New Exception("Cannot set PermissionGroupID while not Loading and not in the created state.")
            m_PermissionGroupID = value
        End Set
    End Property
    Private m_PermissionGroupID As Guid = Guid.NewGuid

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar)>
    Public Property SystemCode As String
        Get
            Return m_SystemCode
        End Get
        Protected Set(value As String)
            ' SystemCode can only be set while loading, so IsSystemType and the business rules
            ' that depend on it cannot be switched through this setter afterwards.
            If Not IsLoading Then Throw New Exception("Cannot set SystemCode while not Loading.")
            m_SystemCode = value
        End Set
    End Property
    Private m_SystemCode As String

    <BusinessEntityPropertyDescriptor(SqlDbType.VarChar, MaxLength:=50)>
    <PropertyPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_GlobalPermissions_AddEditViewDeleteGroup)>
    Public Overridable Property Name As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            ' Surrounding spaces are trimmed and Nothing passes through untouched. VB string
            ' comparison treats Nothing and an empty string as equal, so setting "  " (trimmed to
            ' "") on a Nothing name raises no change.
            If Not String.IsNullOrEmpty(value) Then value = value.Trim
            If value <> m_Name Then
                Dim desc As BusinessEntityPropertyDescriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function() Me.Name)
                ' Changing fires before the field is written and Changed fires after validation,
                ' so listeners see the old value first and validation runs against the new one
                ' before the change notice.
                OnPropertyChanging()
                m_Name = value
                ValidateStringProperty(desc, Me.Name)
                OnPropertyChanged(desc)
            End If
        End Set
    End Property
    Private m_Name As String

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property ParentPermissionGroups As BusinessEntityReferenceCollection(Of CsPermissionGroup)
        Get
            Return m_ParentPermissionGroups
        End Get
    End Property
    ''' <summary>
    ''' Declared WithEvents so that inserting or removing a parent group clears every cached result
    ''' and raises PermissionReferenceChanged through the handler at the end of the class.
    ''' </summary>
    Private WithEvents m_ParentPermissionGroups As BusinessEntityReferenceCollection(Of CsPermissionGroup) = New BusinessEntityReferenceCollection(Of CsPermissionGroup)

    Public ReadOnly Property ChildPermissionGroups As BusinessEntityCollection(Of CsPermissionGroup)
        Get
            Return m_ChildPermissionGroups
        End Get
    End Property
    ''' <summary>
    ''' Mirrors ParentPermissionGroups and is filled by AddParentPermissionGroup on the parent's
    ''' side. RemoveCacheForPermission walks it to clear results in groups that inherit from this
    ''' one, and CanInheritFromGroup walks it to find descendants.
    ''' </summary>
    Private m_ChildPermissionGroups As BusinessEntityCollection(Of CsPermissionGroup) = New BusinessEntityCollection(Of CsPermissionGroup)

    <BusinessEntityPropertyDescriptor>
    Public ReadOnly Property Permissions As BusinessEntityCollection(Of CsPermissionReference)
        Get
            Return m_Permissions
        End Get
    End Property
    ''' <summary>
    ''' Holds the direct entries, each a reference with a CanAccess flag. Declared WithEvents so
    ''' that insertions, removals and CanAccess edits clear the cache for the referenced permission.
    ''' </summary>
    Private WithEvents m_Permissions As BusinessEntityCollection(Of CsPermissionReference) = New BusinessEntityCollection(Of CsPermissionReference)

#End Region

#Region "Methods"

    ''' <summary>
    ''' Grants the permission directly on this group. It reuses a live or previously deleted
    ''' reference for that permission before creating a new one.
    ''' </summary>
    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_GlobalPermissions_EditViewPermissions)>
    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_UserPermissions_EditViewPermissions)>
    Public Sub AddPermission(permission As CsPermission)

        ' References are matched by permission instance identity.
        Dim permissionReference As CsPermissionReference = Permissions.FirstOrDefault(Function(pr) pr.Permission Is permission)

        If permissionReference Is Nothing Then
            ' A reference removed earlier sits in DeletedObjects, and adding it back avoids a
            ' second reference for the same permission.
            permissionReference = Permissions.DeletedObjects.FirstOrDefault(Function(pr) pr.Permission Is permission)
            If permissionReference Is Nothing Then
                permissionReference = New CsPermissionReference With {.PermissionGroup = Me, .Permission = permission, .CanAccess = True}
            Else
                permissionReference.CanAccess = True
            End If
            Permissions.Add(permissionReference)
        Else
            ' No Add is needed for a live reference. The ListChanged handler at the end of the
            ' class clears the cache when a CanAccess change is reported for an item.
            permissionReference.CanAccess = True
        End If

    End Sub

    ''' <summary>
    ''' Works like AddPermission but stores an explicit deny (CanAccess False). A deny is a direct
    ''' result, so it overrides what parent groups grant, whereas InheritPermission drops the entry
    ''' instead.
    ''' </summary>
    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_GlobalPermissions_EditViewPermissions)>
    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_UserPermissions_EditViewPermissions)>
    Public Sub RemovePermission(permission As CsPermission)

        Dim permissionReference As CsPermissionReference = Permissions.FirstOrDefault(Function(pr) pr.Permission Is permission)

        If permissionReference Is Nothing Then
            permissionReference = Permissions.DeletedObjects.FirstOrDefault(Function(pr) pr.Permission Is permission)
            If permissionReference Is Nothing Then
                permissionReference = New CsPermissionReference With {.PermissionGroup = Me, .Permission = permission, .CanAccess = False}
            Else
                permissionReference.CanAccess = False
            End If
            Permissions.Add(permissionReference)
        Else
            permissionReference.CanAccess = False
        End If

    End Sub

    ''' <summary>
    ''' Drops the direct entry, so the result falls back to ancestor permissions, child permissions
    ''' and parent groups. Only the live collection is searched.
    ''' </summary>
    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_GlobalPermissions_EditViewPermissions)>
    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_UserPermissions_EditViewPermissions)>
    Public Sub InheritPermission(permission As CsPermission)

        Dim permissionReference As CsPermissionReference = Permissions.FirstOrDefault(Function(pr) pr.Permission Is permission)

        Permissions.Remove(permissionReference)

    End Sub

    ''' <summary>
    ''' Links the groups both ways, and the parent's ChildPermissionGroups must hold this group for
    ''' cache clearing to reach it. A parent that is already linked is ignored. The
    ''' loadedFromDatabase path uses AddFromDataBase on both collections for links read from
    ''' storage.
    ''' </summary>
    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_GlobalPermissions_EditViewParentPermissionGroups)>
    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_UserPermissions_EditViewParentPermissionGroups)>
    Public Sub AddParentPermissionGroup(permissionGroup As CsPermissionGroup, Optional loadedFromDatabase As Boolean = False)

        If Not ParentPermissionGroups.Contains(permissionGroup) Then
            If loadedFromDatabase Then
                ParentPermissionGroups.AddFromDataBase(permissionGroup)
                permissionGroup.ChildPermissionGroups.AddFromDataBase(Me)
            Else
                ParentPermissionGroups.Add(permissionGroup)
                permissionGroup.ChildPermissionGroups.Add(Me)
            End If
        End If

    End Sub

    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_GlobalPermissions_EditViewParentPermissionGroups)>
    <MethodPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_UserPermissions_EditViewParentPermissionGroups)>
    Public Sub RemoveParentPermissionGroup(permissionGroup As CsPermissionGroup)

        ' Removes both sides, so ChildPermissionGroups stays the mirror of ParentPermissionGroups.
        ' The ItemRemoved handler then clears this group's cache.
        ParentPermissionGroups.Remove(permissionGroup)
        permissionGroup.ChildPermissionGroups.Remove(Me)

    End Sub

    Public Function HasPermission(permissionCode As PermissionCodeEnum) As Boolean

        ' Resolves the code to its CsPermission instance, which is the key for results and cache
        ' entries.
        Return HasPermission(CsPermission.GetPermissionFromCode(permissionCode))

    End Function


    Public Function HasPermission(permission As CsPermission) As Boolean

        ' Nothing means neither this permission nor any ancestor permission has a direct result in
        ' this group. Only then are parent groups consulted, and one granting group is enough, so
        ' a direct deny here beats a grant in a parent group.
        Dim retVal As Boolean? = HasPermission_Internal(permission)

        If retVal Is Nothing Then
            Return ParentPermissionGroups.Any(Function(ppg) ppg.HasPermission(permission))
        Else
            Return retVal
        End If

    End Function

    Private Function HasPermission_Internal(permission As CsPermission) As Boolean?

        ' Only direct results decide. Calculated and Blank results move the check up to the parent
        ' permission. For example, a leaf with no entry whose parent permission is directly denied
        ' here gives False.
        Dim permissionResult As PermissionResultEnum = GetPermissionResult(permission)

        Select Case permissionResult
            Case PermissionResultEnum.True, PermissionResultEnum.MixedTrue
                Return True
            Case PermissionResultEnum.False, PermissionResultEnum.MixedFalse
                Return False
            Case PermissionResultEnum.Blank, PermissionResultEnum.CalculatedTrue, PermissionResultEnum.CalculatedFalse, PermissionResultEnum.CalculatedMixed
                ' At the root the walk ends with Nothing, which hands the decision to the
                ' parent-group check in HasPermission.
                If permission.ParentPermission Is Nothing Then
                    Return Nothing
                Else
                    Return HasPermission_Internal(permission.ParentPermission)
                End If
        End Select
    End Function

    ''' <summary>
    ''' Computes and caches the full result for one permission in this group. A permission with
    ''' child permissions combines its direct entry with its children's results. A leaf uses its
    ''' direct entry, then the nearest ancestor permission's direct entry, then its parent groups'
    ''' results.
    ''' </summary>
    Public Function GetPermissionResult(permission As CsPermission) As PermissionResultEnum

        If permission Is Nothing Then
            Return PermissionResultEnum.Blank
        Else
            Dim retVal As PermissionResultEnum = PermissionResultEnum.Blank

            ' On a cache hit the stored value is returned unchanged until RemoveCacheForPermission
            ' clears it.
            If Not m_PermissionResultDictionary.TryGetValue(permission, retVal) Then

                Dim thisDirectResult As PermissionAccessEnum = GetDirectAccessResult(permission)

                If permission.ChildrenPermissions.Any Then
                    ' combinedParents is true when any child permission has a Blank result in this
                    ' group. Child results come from recursive calls that cache their values, so
                    ' the second Select below reads the values that the first pass stored.
                    Dim combinedParents As Boolean = permission.ChildrenPermissions.Select(AddressOf GetPermissionResult).Any(Function(p) p = PermissionResultEnum.Blank)
                    ' All child results are ORed together and only the access bits are kept. For
                    ' children True (5) and CalculatedFalse (10): 5 Or 10 = 15, and 15 And 3 = 3,
                    ' which is Mixed. Aggregate would throw on an empty list, which the Any check
                    ' above rules out.
                    Dim parentsResult As PermissionAccessEnum = CType(permission.ChildrenPermissions.Select(AddressOf GetPermissionResult).Aggregate(Function(agg, inc) agg Or inc) And (PermissionAccessEnum.True Or PermissionAccessEnum.False), PermissionAccessEnum)

                    ' A uniform True or False from the answered children becomes Mixed when some
                    ' child is Blank. For children True (5) and Blank (0), 5 And 3 = 1, which then
                    ' becomes Mixed (3). If all children are Blank, the combined result stays
                    ' Blank.
                    If (parentsResult = PermissionAccessEnum.True Or parentsResult = PermissionAccessEnum.False) And combinedParents Then parentsResult = PermissionAccessEnum.Mixed
                    ' A direct entry fixes the access direction. It yields plain True or False
                    ' only when every child agrees with it, and the Mixed variant carrying bit 64
                    ' otherwise.
                    If thisDirectResult = PermissionAccessEnum.True Then
                        If parentsResult = PermissionAccessEnum.True Then
                            retVal = PermissionResultEnum.True
                        Else
                            retVal = PermissionResultEnum.MixedTrue
                        End If
                    ElseIf thisDirectResult = PermissionAccessEnum.False Then
                        If parentsResult = PermissionAccessEnum.False Then
                            retVal = PermissionResultEnum.False
                        Else
                            retVal = PermissionResultEnum.MixedFalse
                        End If
                    ElseIf parentsResult <> PermissionAccessEnum.Blank Then
                        retVal = CType(PermissionSourceEnum.Calculated Or parentsResult, PermissionResultEnum)
                    End If
                Else
                    ' For a leaf permission, a direct entry gives True (5) or False (6).
                    If thisDirectResult <> PermissionAccessEnum.Blank Then
                        retVal = CType(PermissionSourceEnum.Direct Or thisDirectResult, PermissionResultEnum)
                    Else
                        ' Next comes the nearest ancestor permission with a direct entry here,
                        ' tested as nonzero. For example, an ancestor False gives 8 Or 2 = 10,
                        ' which is CalculatedFalse.
                        Dim thisGroupsResult As PermissionAccessEnum = GetParentDirectAccessResult(permission)
                        If thisGroupsResult Then
                            retVal = CType(PermissionSourceEnum.Calculated Or thisGroupsResult, PermissionResultEnum)
                        Else

                            ' Last come the parent groups, each answering from its own cache. The
                            ' True test runs first, so a grant from any parent group wins over a
                            ' deny from another. If neither matches, the result stays Blank.
                            Dim groupPermissionResults As IEnumerable(Of PermissionResultEnum) = ParentPermissionGroups.Select(Function(ppg) ppg.GetPermissionResult(permission))

                            If groupPermissionResults.Any(Function(r) r.Contains(CType(PermissionAccessEnum.True, PermissionResultEnum))) Then
                                retVal = PermissionResultEnum.CalculatedTrue
                            ElseIf groupPermissionResults.Any(Function(r) r.Contains(CType(PermissionAccessEnum.False, PermissionResultEnum))) Then
                                retVal = PermissionResultEnum.CalculatedFalse
                            End If

                        End If
                    End If
                End If

                ' Blank results are cached too. TryAdd leaves in place an entry that another
                ' thread stored first, and this call still returns its own value.
                m_PermissionResultDictionary.TryAdd(permission, retVal)

            End If

            Return retVal
        End If

    End Function

    ''' <summary>
    ''' Walks up the permission tree starting at the parent and returns the first direct entry found
    ''' in this group; the permission's own entry is not consulted. For C under B under A, with only
    ''' A denied, B is Blank, so A's False is returned.
    ''' </summary>
    Private Function GetParentDirectAccessResult(permission As CsPermission) As PermissionAccessEnum

        If permission.ParentPermission Is Nothing Then
            Return PermissionAccessEnum.Blank
        Else
            Dim parentResult As PermissionAccessEnum = GetDirectAccessResult(permission.ParentPermission)
            If parentResult Then
                Return parentResult
            Else
                Return GetParentDirectAccessResult(permission.ParentPermission)
            End If
        End If

    End Function

    ''' <summary>
    ''' Only the live Permissions collection counts, so a deleted reference gives Blank.
    ''' </summary>
    Private Function GetDirectAccessResult(permission As CsPermission) As PermissionAccessEnum

        Dim thisPermissionReference As CsPermissionReference = Permissions.FirstOrDefault(Function(p) p.Permission Is permission)

        If thisPermissionReference Is Nothing Then
            Return PermissionAccessEnum.Blank
        Else
            If thisPermissionReference.CanAccess Then
                Return PermissionAccessEnum.True
            Else
                Return PermissionAccessEnum.False
            End If
        End If

    End Function

    ''' <summary>
    ''' Clears cached results that may depend on this permission's entry. Ancestor permissions
    ''' aggregate their children and descendants read their ancestors' entries, so the walk goes up
    ''' only with invalidateParents and down only with invalidateChildren. The recursive calls pass
    ''' one flag each, so the walk never turns back.
    ''' </summary>
    Private Sub RemoveCacheForPermission(permission As CsPermission, invalidateParents As Boolean, invalidateChildren As Boolean)

        m_PermissionResultDictionary.TryRemove(permission, Nothing)

        If invalidateParents And permission.ParentPermission IsNot Nothing Then
            RemoveCacheForPermission(permission.ParentPermission, True, False)
        End If

        If invalidateChildren Then
            permission.ChildrenPermissions.ToList.ForEach(Sub(p) RemoveCacheForPermission(p, False, True))
        End If

        ' Child groups receive the same flags, so the whole chain is cleared in every descendant
        ' group, whose leaf results read this group's results.
        ChildPermissionGroups.ToList.ForEach(Sub(pg) pg.RemoveCacheForPermission(permission, invalidateParents, invalidateChildren))

    End Sub

    ''' <summary>
    ''' Raises PermissionReferenceChanged on this group only, for the permission, its descendants
    ''' and its ancestors. Within each branch, descendants are raised before the permission itself,
    ''' and ancestors follow from the nearest upward.
    ''' </summary>
    Private Sub OnPermissionReferenceChanged(permission As CsPermission, raiseParentChanged As Boolean, raiseChildrenChanged As Boolean)

        If raiseChildrenChanged Then
            permission.ChildrenPermissions.ToList.ForEach(Sub(p) OnPermissionReferenceChanged(p, False, True))
        End If

        RaiseEvent PermissionReferenceChanged(permission)

        If raiseParentChanged And permission.ParentPermission IsNot Nothing Then
            OnPermissionReferenceChanged(permission.ParentPermission, True, False)
        End If

    End Sub


#Region "Library Methods"

    ''' <summary>
    ''' Returns True if the permission group has a system code. These are fixed permission groups that come with the system.
    ''' </summary>
    Public Function IsSystemType() As Boolean

        Return Not String.IsNullOrEmpty(SystemCode)

    End Function


    ''' <summary>
    ''' Business Rules:
    '''  - Cannot Edit, Set, Access Or Delete Permissions if the PermissionGroup is System Type.
    ''' </summary>
    Protected Overrides Function IsBusinessRuleCompliant(permissionAssister As PermissionAssister) As Boolean

        ' The base rules run first. For a system group, any request carrying Delete, Edit, Set or
        ' Access is refused even when combined with other flags, because HasFlag tests each bit on
        ' its own.
        If Not MyBase.IsBusinessRuleCompliant(permissionAssister) Then Return False
        If IsSystemType() Then
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Delete) Then Return False
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Edit) Then Return False
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Set) Then Return False
            If permissionAssister.PermissionRequest.HasFlag(PermissionRequestEnum.Access) Then Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Returns True if the removePermissionsPermission can be removed from permissionGroupBeingAltered if we're removing the 
    ''' permissionGroupToRemove. If a permission can be removed it means that people won't lose access to the permission just because
    ''' the permissionGroupToRemove is being removed if it has a permissionResult substantiated by the permissionGroupToRemove.
    ''' If people (or other PermissionGroups) will lose access to a permission if permissionGroupToRemove is removed we return false.
    ''' If permissionGroupToRemove has no effect because the permision granting access to this permission groups comes from directly on 
    ''' permissionGroupBeingAltered (which will lose its PermissionGroup) directly or other grouped removed we return Nothing (Null).
    ''' </summary>
    ''' <param name="permissionGroupBeingAltered">This permissionGroup's relationship with parentGroups is about to be broken.</param>
    ''' <param name="permissionGroupToRemove">This Group is about to be removed as a Parent from permissionGroupBeingAltered.</param>
    ''' <param name="removePermissionsPermission">The Permission we are checking to see if it can be removed from permissionGroupBeingAltered</param>
    Public Function CanPermissionGroupBeRemoved(permissionGroupBeingAltered As CsPermissionGroup, permissionGroupToRemove As CsPermissionGroup, removePermissionsPermission As CsPermission) As Boolean?

        ' This group's own entry decides first: a direct grant returns True and a direct deny
        ' returns False, without looking at the groups being unlinked.
        Dim direct As PermissionAccessEnum = GetDirectAccessResult(removePermissionsPermission)

        If direct = PermissionAccessEnum.True Then
            Return True
        ElseIf direct = PermissionAccessEnum.False Then
            Return False
        Else

            ' Ancestors can only answer from their direct entries here, because an ancestor has
            ' child permissions and ends in Nothing. A non-Nothing answer from them is final.
            If removePermissionsPermission.ParentPermission IsNot Nothing Then
                Dim parentPermissionResult As Boolean? = CanPermissionGroupBeRemoved(permissionGroupBeingAltered, permissionGroupToRemove, removePermissionsPermission.ParentPermission)
                If parentPermissionResult IsNot Nothing Then Return parentPermissionResult
            End If

            ' Only leaf permissions are resolved further; a permission with children returns
            ' Nothing.
            If Not removePermissionsPermission.ChildrenPermissions.Any Then

                ' True means nothing would be lost. That holds when this group lacks the
                ' permission, when the group being removed does not grant it, when the altered
                ' group has a direct grant on an ancestor permission, or when another parent of
                ' the altered group grants it.
                If Not HasPermission(removePermissionsPermission) Then
                    Return True
                ElseIf Not permissionGroupToRemove.HasPermission(removePermissionsPermission) Then
                    Return True
                ElseIf permissionGroupBeingAltered.GetParentDirectAccessResult(removePermissionsPermission) = PermissionAccessEnum.True Then
                    Return True
                ElseIf permissionGroupBeingAltered.ParentPermissionGroups.Except({permissionGroupToRemove}).Any(Function(pg) pg.HasPermission(removePermissionsPermission)) Then
                    Return True
                Else
                    ' Otherwise the search climbs from this group to find a group with a direct
                    ' grant on an ancestor permission. It follows only parent groups that grant
                    ' the permission and skips the one link from the altered group to the group
                    ' being removed. The lambda calls itself through its variable, which is
                    ' assigned before Invoke runs.
                    Dim newTraversion As Func(Of CsPermissionGroup, Boolean) = Function(permissionToTraverse As CsPermissionGroup)
                                                                                   If permissionToTraverse.GetParentDirectAccessResult(removePermissionsPermission) = PermissionAccessEnum.True Then
                                                                                       Return True
                                                                                   Else
                                                                                       Return permissionToTraverse.ParentPermissionGroups.Where(Function(cpg As CsPermissionGroup)
                                                                                                                                                    If permissionToTraverse Is permissionGroupBeingAltered And cpg Is permissionGroupToRemove Then
                                                                                                                                                        Return False
                                                                                                                                                    Else
                                                                                                                                                        Return cpg.HasPermission(removePermissionsPermission)
                                                                                                                                                    End If
                                                                                                                                                End Function).Any(newTraversion)
                                                                                   End If
                                                                               End Function
                    Return newTraversion.Invoke(Me)
                End If

            Else
                Return Nothing
            End If

        End If

    End Function

    ''' <summary>
    ''' Returns true if the permission can be inherited meaning there is no other direct permission to the permission.
    ''' </summary>
    Public Function CanMaintainPermissionsBeInherited(editingPermissionGroup As CsPermissionGroup, permissionToInherit As CsPermission, permission As CsPermission) As Boolean?

        ' Is binds tighter than Not and Not binds tighter than Or, so the direct entry is skipped
        ' only on the editing group for the permission being inherited, since that entry is about
        ' to disappear. Every other direct entry decides at once.
        If Not Me Is editingPermissionGroup Or permissionToInherit IsNot permission Then
            Dim thisDirectResult As PermissionAccessEnum = GetDirectAccessResult(permission)
            If thisDirectResult = PermissionAccessEnum.True Then
                Return True
            ElseIf thisDirectResult = PermissionAccessEnum.False Then
                Return False
            End If
        End If

        ' Ancestor permissions answer first. A True or False from them is final, and Nothing lets
        ' the check continue.
        If permission.ParentPermission IsNot Nothing Then
            Dim parentPermissionResult As Boolean? = CanMaintainPermissionsBeInherited(editingPermissionGroup, permissionToInherit, permission.ParentPermission)
            If parentPermissionResult Then
                Return True
            ElseIf parentPermissionResult IsNot Nothing Then
                Return False
            End If
        End If

        ' For a leaf, only a True from some parent group returns True. False or Nothing from
        ' parent groups falls through to Nothing.
        If Not permission.ChildrenPermissions.Any Then
            If ParentPermissionGroups.Select(Function(pg) pg.CanMaintainPermissionsBeInherited(editingPermissionGroup, permissionToInherit, permission)).Any(Function(r) r.GetValueOrDefault) Then Return True
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns true if the permission can be removed meaning there is no other way to access the permission.
    ''' </summary>
    Public Function CanMaintainPermissionsBeRemoved(editingPermissionGroup As CsPermissionGroup, permissionToRemove As CsPermission, permission As CsPermission) As Boolean?
        ' The entry being removed counts as gone. Reaching it on the editing group, either
        ' directly or as an ancestor of the checked permission, yields False.
        If Me Is editingPermissionGroup And permissionToRemove Is permission Then Return False

        Dim direct As PermissionAccessEnum = GetDirectAccessResult(permission)

        If direct = PermissionAccessEnum.True Then
            Return True
        ElseIf direct = PermissionAccessEnum.False Then
            Return False
        Else
            If permission.ParentPermission IsNot Nothing Then
                Dim parentPermissionResult As Boolean? = CanMaintainPermissionsBeRemoved(editingPermissionGroup, permissionToRemove, permission.ParentPermission)
                If parentPermissionResult Then
                    Return True
                ElseIf parentPermissionResult IsNot Nothing Then
                    Return False
                End If
            End If
            If Not permission.ChildrenPermissions.Any Then
                ' As in CanMaintainPermissionsBeInherited, a leaf returns True only when some
                ' parent group returns True, and Nothing otherwise.
                If ParentPermissionGroups.Select(Function(pg) pg.CanMaintainPermissionsBeRemoved(editingPermissionGroup, permissionToRemove, permission)).Any(Function(r) r.GetValueOrDefault) Then Return True
            End If
        End If

        Return Nothing

    End Function

    Public Function CanInheritFromGroup(permissionGroup As CsPermissionGroup) As Boolean

        If permissionGroup Is Me Then Return False ' can't inherit from yourself obviously.

        ' Recursively gathers every descendant group through the child collections: each child's
        ' descendants come first, then the direct children. The lambda refers to its own variable,
        ' which is set before the call on the next line.
        Dim getAllChildGroups As Func(Of CsPermissionGroup, IEnumerable(Of CsPermissionGroup)) = Function(ppg) ppg.m_ChildPermissionGroups.SelectMany(Function(cpg) getAllChildGroups(cpg)).Concat(ppg.m_ChildPermissionGroups)

        ' Refuses any descendant, which would form a cycle, and any group that is already a
        ' parent. With A parent of B and B parent of C, A.CanInheritFromGroup(C) is False because
        ' C is among A's descendants.
        Return Not getAllChildGroups(Me).Contains(permissionGroup) AndAlso Not m_ParentPermissionGroups.Contains(permissionGroup)

    End Function

#End Region

#Region "Events"

    Private Sub ParentPermissionGroups_ItemInsertedOrRemoved(item As CsPermissionGroup) Handles m_ParentPermissionGroups.ItemInserted, m_ParentPermissionGroups.ItemRemoved
        ' Parent groups feed every cached leaf result, so all cached permissions are cleared. The
        ' keys are copied first because RemoveCacheForPermission removes entries from the
        ' dictionary being read.
        Dim cachedPermissions As List(Of CsPermission) = m_PermissionResultDictionary.Select(Function(kvp) kvp.Key).ToList
        cachedPermissions.ForEach(Sub(p) RemoveCacheForPermission(p, True, True))
        ' Events are raised only after all clearing is done, and only for permissions that were
        ' cached before the change.
        cachedPermissions.ForEach(Sub(p) OnPermissionReferenceChanged(p, True, True))
        OnPropertyChanged(ParentPermissionGroupsDescriptor)
    End Sub

    Private Sub Permissions_ItemInsertedOrRemoved(item As CsPermissionReference) Handles m_Permissions.ItemInserted, m_Permissions.ItemRemoved
        ' Adding or removing a reference changes the direct entry for one permission. Its
        ' ancestors, descendants and child groups are cleared before the event is raised.
        RemoveCacheForPermission(item.Permission, True, True)
        OnPermissionReferenceChanged(item.Permission, True, True)
        OnPropertyChanged(PermissionsDescriptor)
    End Sub

    Private Sub Permissions_ItemChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs) Handles m_Permissions.ListChanged
        ' Only item edits reported with the CanAccess descriptor are handled here, and other list
        ' changes are ignored. The changed reference is read at NewIndex.
        If e.ListChangedType = System.ComponentModel.ListChangedType.ItemChanged AndAlso e.PropertyDescriptor.Name = CsPermissionReference.CanAccessDescriptor.Name Then
            Dim pr As CsPermissionReference = m_Permissions.Item(e.NewIndex)
            RemoveCacheForPermission(pr.Permission, True, True)
            OnPermissionReferenceChanged(pr.Permission, True, True)
            OnPropertyChanged(PermissionsDescriptor)
        End If
    End Sub

#End Region

#End Region

End Class
