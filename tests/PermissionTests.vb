''' <summary>
''' Tests permission checks on entities, permission groups, and the token, assister and retriever
''' types. Entity checks read the shared Person.Group, so E3 assigns a group, grants and revokes
''' permissions on it, and resets it to Nothing in Finally; the checks after that run with no group.
''' Group tests build TestGroup instances, grant or remove permissions, link groups as parents and
''' children, and read the resulting values. The last test resolves permissions by code and routes
''' requests through a retriever.
''' </summary>
Public Class PermissionTests

    ''' <summary>
    ''' Looked up once by code. EditStatus is a child of EditJobDetails, as P3 asserts, and P1
    ''' treats EditClient as another child of it.
    ''' </summary>
    Private Shared ReadOnly EditStatus As CsPermission = CsPermission.GetPermissionFromCode(PermissionCodeEnum.Jobs_EditJobs_EditJobDetails_EditStatus)
    Private Shared ReadOnly EditJobDetails As CsPermission = CsPermission.GetPermissionFromCode(PermissionCodeEnum.Jobs_EditJobs_EditJobDetails)
    Private Shared ReadOnly EditClient As CsPermission = CsPermission.GetPermissionFromCode(PermissionCodeEnum.Jobs_EditJobs_EditJobDetails_EditClient)

    ''' <summary>
    ''' A Person subclass with no tokens of its own; the checks on it follow the tokens declared on
    ''' Person.
    ''' </summary>
    Private Class PlainPerson
        Inherits Person
    End Class

    ''' <summary>Two entity classes that share a simple name; only the guarded one has a token.</summary>
    Private Class Gizmo
        Inherits Person
        ''' <summary>
        ''' This property has no token, so setting it is allowed even under a group that holds no
        ''' permissions.
        ''' </summary>
        Public Property Label As String
    End Class

    Private Class Guarded
        Public Class Gizmo
            Inherits Person
            ''' <summary>
            ''' Same simple class name and property name as the other Gizmo, but this token makes
            ''' the Set check fail. The checks therefore tell the two types apart by more than the
            ''' simple name.
            ''' </summary>
            <PropertyPermissionToken(PermissionCodeEnum.Jobs_EditJobs_EditJobDetails_EditStatus)>
            Public Property Label As String
        End Class
    End Class

    <Fact>
    Public Sub E3_EntityPermissionChecksFollowTheTokensAndTheGroup()
        Dim plain As New PlainPerson With {.Name = "Sam"}
        Dim child As New Person
        ' The shared group starts with no permissions, so each token-guarded member below is
        ' refused.
        Person.Group = New TestGroup("Users")
        Try
            Assert.True(BusinessEntityBase.CanSetProperty(New Gizmo, "Label"))
            Assert.False(BusinessEntityBase.CanSetProperty(New Guarded.Gizmo, "Label"))
            Assert.False(BusinessEntityBase.CanSetProperty(plain, "Name"))
            Assert.False(BusinessEntityBase.CanGetProperty(Function() plain.Age))
            Assert.False(BusinessEntityBase.CanAccessMethod(Sub() plain.Promote()))
            Assert.False(BusinessEntityBase.CanAddItemToList(Sub() plain.Children.Add(child)))
            ' The test expects CanEditProperty to answer True here, although CanSetProperty
            ' answers False.
            Assert.True(BusinessEntityBase.CanEditProperty(plain, "Name"))
            ' These grant the four permissions named by the tokens on Name, Age, Promote and
            ' Children, which turns each refused check into an allowed one.
            Person.Group.AddPermission(EditStatus)
            Person.Group.AddPermission(CsPermission.GetPermissionFromCode(PermissionCodeEnum.Jobs_DatabuildInformation_OrdersViewValues))
            Person.Group.AddPermission(CsPermission.GetPermissionFromCode(PermissionCodeEnum.Jobs_AddJobs))
            Person.Group.AddPermission(CsPermission.GetPermissionFromCode(PermissionCodeEnum.Contacts_EditContacts_OtherSalespersons_ContactProfile_EditContactCategories))
            Assert.True(BusinessEntityBase.CanSetProperty(plain, "Name"))
            Assert.True(BusinessEntityBase.CanGetProperty(Function() plain.Age))
            Assert.True(BusinessEntityBase.CanAccessMethod(Sub() plain.Promote()))
            Assert.True(BusinessEntityBase.CanAddItemToList(Sub() plain.Children.Add(child)))
            Assert.True(BusinessEntityBase.CanRemoveItemFromList(plain, child, Person.ChildrenDescriptor))
            ' Adding Nothing to the list is refused even with the permission granted.
            Assert.False(BusinessEntityBase.CanAddItemToList(plain, Nothing, Person.ChildrenDescriptor))
            Assert.True(BusinessEntityBase.CanAddReference(plain))
            Assert.True(BusinessEntityBase.CanAddReference(New Person))
            ' Removing EditStatus from the group revokes the Name set again.
            Person.Group.RemovePermission(EditStatus)
            Assert.False(BusinessEntityBase.CanSetProperty(plain, "Name"))
        Finally
            ' Group is shared by every Person, so it is cleared in Finally even when an assertion
            ' fails.
            Person.Group = Nothing
        End Try
        ' With no group the Set check passes; with no entity it fails.
        Assert.True(BusinessEntityBase.CanSetProperty(plain, "Name"))
        Assert.False(BusinessEntityBase.CanSetProperty(Nothing, "Name"))
    End Sub

    <Fact>
    Public Sub P1_GroupResultsComeFromOwnAncestorsChildrenAndParents()
        Dim group As New TestGroup("Editors")
        ' A new group has no entry for the permission, so the result is Blank.
        Assert.False(group.HasPermission(EditStatus))
        Assert.Equal(CsPermissionGroup.PermissionResultEnum.Blank, group.GetPermissionResult(EditStatus))
        ' Granting the parent grants the child by calculation: EditStatus reads CalculatedTrue,
        ' while EditJobDetails, granted directly, reads True.
        group.AddPermission(EditJobDetails)
        Assert.True(group.HasPermission(EditStatus))
        Assert.Equal(CsPermissionGroup.PermissionResultEnum.CalculatedTrue, group.GetPermissionResult(EditStatus))
        Assert.Equal(CsPermissionGroup.PermissionResultEnum.True, group.GetPermissionResult(EditJobDetails))
        ' Removing one child denies it explicitly. The directly granted parent then becomes
        ' MixedTrue, and the higher Jobs_EditJobs permission, not granted itself, reads
        ' CalculatedMixed.
        group.RemovePermission(EditClient)
        Assert.False(group.HasPermission(EditClient))
        Assert.Equal(CsPermissionGroup.PermissionResultEnum.MixedTrue, group.GetPermissionResult(EditJobDetails))
        Assert.Equal(CsPermissionGroup.PermissionResultEnum.CalculatedMixed, group.GetPermissionResult(CsPermission.GetPermissionFromCode(PermissionCodeEnum.Jobs_EditJobs)))
        ' InheritPermission drops the explicit denial, so EditClient follows its granted parent
        ' again.
        group.InheritPermission(EditClient)
        Assert.True(group.HasPermission(EditClient))

        Dim parent As New TestGroup("Managers")
        Dim child As New TestGroup("Staff")
        ' A child group sees its parent group's grants as CalculatedTrue, but its own
        ' RemovePermission overrides the inherited grant.
        child.AddParentPermissionGroup(parent)
        Assert.False(child.HasPermission(EditStatus))
        parent.AddPermission(EditStatus)
        Assert.True(child.HasPermission(EditStatus))
        Assert.Equal(CsPermissionGroup.PermissionResultEnum.CalculatedTrue, child.GetPermissionResult(EditStatus))
        child.RemovePermission(EditStatus)
        Assert.False(child.HasPermission(EditStatus))
    End Sub

    <Fact>
    Public Sub P2_GroupEditingRefusesCyclesAndSystemGroupChanges()
        Dim top As New TestGroup("Top"), middle As New TestGroup("Middle"), bottom As New TestGroup("Bottom")
        ' Chain top, middle, bottom. Putting top under bottom would form a cycle, a group cannot
        ' inherit from itself, and middle is already bottom's parent. Top is only an indirect
        ' ancestor of bottom, so it is allowed.
        middle.AddParentPermissionGroup(top)
        bottom.AddParentPermissionGroup(middle)
        Assert.False(top.CanInheritFromGroup(bottom))
        Assert.False(bottom.CanInheritFromGroup(bottom))
        Assert.False(bottom.CanInheritFromGroup(middle))
        Assert.True(bottom.CanInheritFromGroup(top))
        Dim changed As New List(Of CsPermission)
        ' Changing one permission raises PermissionReferenceChanged for that permission, its child
        ' EditStatus and its parent.
        AddHandler bottom.PermissionReferenceChanged, Sub(p) changed.Add(p)
        bottom.AddPermission(EditJobDetails)
        Assert.Contains(EditJobDetails, changed)
        Assert.Contains(EditStatus, changed)
        Assert.Contains(EditJobDetails.ParentPermission, changed)
        ' Unlinking updates both ends: middle no longer lists any child group.
        bottom.RemoveParentPermissionGroup(middle)
        Assert.Empty(middle.ChildPermissionGroups)

        ' TestGroup sets the system code inside a load bracket. After that the group refuses Name
        ' sets and permission changes but still allows reads.
        Dim system As New TestGroup("Administrators", "ADMIN")
        Assert.True(system.IsSystemType())
        Assert.False(BusinessEntityBase.CanSetProperty(system, "Name"))
        Assert.False(BusinessEntityBase.CanAccessMethod(Sub() system.AddPermission(EditStatus)))
        Assert.True(BusinessEntityBase.CanGetProperty(Function() system.Name))
        Assert.True(BusinessEntityBase.CanAccessMethod(Sub() top.AddPermission(EditStatus)))
    End Sub

    <Fact>
    Public Sub P3_PermissionsRouteThroughTokensAssistersAndRetrievers()
        Assert.Equal("Jobs_EditJobs_EditJobDetails", EditStatus.ParentPermission.PermissionId)
        Assert.Contains(EditStatus, EditJobDetails.ChildrenPermissions)
        ' Lookup by string returns the same instance as lookup by enum; unknown strings or enum
        ' values give Nothing.
        Assert.Same(EditStatus, CsPermission.GetPermissionFromCode("Jobs_EditJobs_EditJobDetails_EditStatus"))
        Assert.Null(CsPermission.GetPermissionFromCode("NoSuchPermission"))
        Assert.Null(CsPermission.GetPermissionFromCode(CType(-1, PermissionCodeEnum)))
        ' Each token kind answers a fixed request: property tokens Set, class tokens View Or
        ' Access, and method tokens Nothing.
        Assert.Equal(PermissionRequestEnum.Set, New PropertyPermissionToken(PermissionCodeEnum.Jobs_EditJobs_EditJobDetails_EditStatus).RespondToRequest)
        Assert.Equal(PermissionRequestEnum.View Or PermissionRequestEnum.Access, New ClassPermissionToken(PermissionCodeEnum.SystemSetup_Permissions_GlobalPermissions_EditViewParentPermissionGroups).RespondToRequest)
        Assert.Null(New MethodPermissionToken(PermissionCodeEnum.Jobs).RespondToRequest)
        ' Reads every public field of the constants type by reflection into a map from name to
        ' value. AddRemoveList combines two flags, and every other field's value prints as its own
        ' name.
        Dim padded = GetType(PermissionToken).Assembly.GetType("FenvoRix.Foundation.PaddedRequestConstants").GetFields().ToDictionary(Function(f) f.Name, Function(f) CType(f.GetValue(Nothing), PermissionRequestEnum))
        Assert.Equal(PermissionRequestEnum.AddToList Or PermissionRequestEnum.RemoveFromList, padded("AddRemoveList"))
        Assert.All(padded.Where(Function(kvp) kvp.Key <> "AddRemoveList"), Sub(kvp) Assert.Equal(kvp.Key, kvp.Value.ToString()))

        Dim assister As New PropertyPermissionAssister("Name", EditStatus, PermissionRequestEnum.Set)
        Assert.True(assister.PermissionIs(PermissionCodeEnum.Jobs_EditJobs_EditJobDetails_EditStatus))
        Assert.True(assister.DoesPermissionInheritFrom(PermissionCodeEnum.Jobs_EditJobs))
        ' IsValueSet turns True on any assignment, even Nothing.
        Assert.False(assister.IsValueSet)
        assister.Value = Nothing
        Assert.True(assister.IsValueSet)
        Assert.Equal("Jobs_EditJobs_EditJobDetails_EditStatus", assister.GetPermissionID())
        ' A method assister without a permission reports its own type's full name as its ID.
        Assert.Equal(GetType(MethodPermissionAssister).FullName, New MethodPermissionAssister("Run", Nothing, PermissionRequestEnum.Access).GetPermissionID())

        Dim retriever As New PersonRetriever
        Dim person As New Person
        ' The retriever routes Set requests by assister name: Name resolves to EditStatus and Age
        ' to no permission. View requests resolve to an ID that does not match any permission.
        Assert.Equal("Jobs_EditJobs_EditJobDetails_EditStatus", retriever.GetPermissionId(person, PermissionRequestEnum.Set, New PropertyPermissionAssister("Name", Nothing, PermissionRequestEnum.Set)))
        Assert.Same(EditStatus, retriever.GetPermission(person, PermissionRequestEnum.Set, New PropertyPermissionAssister("Name", Nothing, PermissionRequestEnum.Set)))
        Assert.Null(retriever.GetPermission(person, PermissionRequestEnum.Set, New PropertyPermissionAssister("Age", Nothing, PermissionRequestEnum.Set)))
        Assert.Null(retriever.GetPermission(person, PermissionRequestEnum.View, New ClassPermissionAssister("Person", Nothing, PermissionRequestEnum.View)))
        ' A class assister cannot be passed to the Set override, which takes a property assister,
        ' so the cast throws. A request value the retriever does not handle throws
        ' NotImplementedException.
        Assert.Throws(Of InvalidCastException)(Function() retriever.GetPermissionId(person, PermissionRequestEnum.Set, New ClassPermissionAssister("Person", Nothing, PermissionRequestEnum.Set)))
        Assert.Throws(Of NotImplementedException)(Function() retriever.GetPermissionId(person, CType(1024, PermissionRequestEnum), Nothing))
    End Sub

End Class
