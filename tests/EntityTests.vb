Imports System.ComponentModel

''' <summary>
''' The tests here take no database fixture and work only on in-memory entities, descriptors and
''' helpers.
''' </summary>
Public Class EntityTests

    <Fact>
    Public Sub E1_ChangeTrackingFollowsLoadSaveAndEdits()
        Dim person As New Person
        ' A new Person starts Created and in its default state.
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Created, person.PersistenceState)
        Assert.True(person.IsInDefaultState())
        Dim changing = 0, changed As New List(Of String)
        AddHandler person.PropertyChanging, Sub(s, e) changing += 1
        AddHandler person.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        ' One edit raises PropertyChanging once and PropertyChanged with the property's name. A
        ' Created entity still reports no changed properties after that edit.
        person.Name = "Ann"
        Assert.False(person.IsInDefaultState())
        Assert.Null(person.GetChangedProperties())
        Assert.Equal(1, changing)
        Assert.Equal({"Name"}, changed)

        ' Inside BeginLoadEntity a save cannot begin, and Age set while loading is not an edit.
        ' After EndLoadEntity the person is Unchanged and back in its default state, and calling
        ' BeginLoadEntity on it again throws.
        person.BeginLoadEntity()
        Assert.True(person.IsLoading)
        Assert.Throws(Of InvalidOperationException)(Sub() person.BeginSaveEntity())
        person.Age = 30
        person.EndLoadEntity()
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Unchanged, person.PersistenceState)
        Assert.True(person.IsInDefaultState())
        Assert.Throws(Of InvalidOperationException)(Sub() person.BeginLoadEntity())

        person.Age = 31
        person.Name = "Anne"
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Modified, person.PersistenceState)
        ' Changed property names come as one ", "-separated string whose order the test does not
        ' rely on, so it is split and sorted.
        Assert.Equal({"Age", "Name"}, person.GetChangedProperties().Split({", "}, StringSplitOptions.None).OrderBy(Function(n) n))
        Assert.True(person.HasPropertyChanged(Person.AgeDescriptor))
        ' A value set during a reload, Email here, is not marked changed, while the earlier Age
        ' edit stays marked.
        person.BeginReloadEntity()
        person.Email = "reloaded@example.com"
        person.EndLoadEntity()
        Assert.False(person.HasPropertyChanged(Person.EmailDescriptor))
        Assert.True(person.HasPropertyChanged(Person.AgeDescriptor))
        person.BeginSaveEntity()
        Assert.True(person.IsSaving)
        ' Cancelling a save leaves the entity Modified. A completed save makes it Unchanged, with
        ' nothing left to save.
        person.CancelSaveEntity()
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Modified, person.PersistenceState)
        person.BeginSaveEntity()
        person.EndSaveEntity()
        Assert.Equal(IPersistenceState.PersistenceStateEnum.Unchanged, person.PersistenceState)
        Assert.False(person.ShouldSaveEntity)
    End Sub

    <Fact>
    Public Sub E2_ValidationSetsErrorsAndWarningsThroughChildren()
        Dim child As New Person With {.Name = "C", .Nickname = "Kid"}
        Dim person As New Person With {.Name = "Al", .Age = 200, .Salary = 5000, .Email = "not-an-address", .CopyTo = "a@b.com; c@d.com", .Abn = "51 824 753 556"}
        person.Children.Add(child)
        ' Validating the person also validates its children, whose errors surface on the Children
        ' property.
        person.Validate()
        Assert.False(person.HasError(Person.NameDescriptor))
        ' The indexer returns the error text for a property name, or Nothing when that property is
        ' valid.
        Assert.Equal("Age must be between 0 and 150.", person(NameOf(Person.Age)))
        Assert.Equal("Salary must be between 0.00 and 1,000.00.", person("Salary"))
        Assert.StartsWith("Email is not in a valid e-mail address.", person("Email"))
        ' Several addresses split by semicolons pass, and this Abn passes as given.
        Assert.Null(person("CopyTo"))
        Assert.Null(person("Abn"))
        ' The parent has no Nickname. Since Nickname is Preferred, that gives a warning, not an
        ' error.
        Assert.Equal("Nickname shouldn't be empty.", person.GetWarning("Nickname"))
        Assert.True(person.HasWarnings())
        Assert.Equal("Name must contain at least 2 characters.", child("Name"))
        Assert.True(person.HasError(Person.ChildrenDescriptor))
        ' Error names every property in error, Children included. The verbose form indents each
        ' nested child error one tab deeper per level.
        Assert.Equal("These properties contain an error: Age, Salary, Email, Children", person.Error)
        Dim verbose = person.GetVerboseError().ToString()
        Assert.Contains(vbTab & "- Age: Age must be between 0 and 150.", verbose)
        Assert.Contains(vbTab & "- Children have errors:", verbose)
        Assert.Contains(vbTab & vbTab & vbTab & "- Name: Name must contain at least 2 characters.", verbose)

        ' Changing the Abn's last digit makes it fail, and an empty Name on a Mandatory property
        ' is an error. A comma-separated list with one bad address also fails.
        person.Abn = "51 824 753 557"
        person.Name = Nothing
        person.CopyTo = "a@b.com, nope"
        person.Born = Date.MaxValue
        person.Validate()
        Assert.Equal("Please enter a valid Abn.", person("Abn"))
        Assert.Equal("Name cannot be empty.", person("Name"))
        Assert.StartsWith("Copy To is not in a valid e-mail address.", person("CopyTo"))
        ' A value of the wrong shape gets the pattern message instead.
        person.Abn = "123"
        person.Validate()
        Assert.Equal("Abn must match the pattern ""## ### ### ###"".", person("Abn"))
        Assert.Equal(ValidationRequirementEnum.Mandatory, Person.NameDescriptor.ValidationRequirement)
        Assert.Equal(ValidationRequirementEnum.Preferred, Person.NicknameDescriptor.ValidationRequirement)
        Assert.Equal(ValidationRequirementEnum.None, Person.EmailDescriptor.ValidationRequirement)
    End Sub

    <Fact>
    Public Sub E4_PropertyDescriptorsFromLambdaTypeAndName()
        ' Descriptors are shared: a lambda, a type plus name, and the type's descriptor table all
        ' give the same instance.
        Dim descriptor = BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function(p As Person) p.CopyTo)
        Assert.Same(Person.CopyToDescriptor, descriptor)
        Assert.Same(descriptor, BusinessEntityPropertyDescriptor.GetPropertyDescriptorFromTypeAndPropertyName(GetType(Person), "CopyTo"))
        Assert.Same(descriptor, BusinessEntityPropertyDescriptor.GetPropertyDescriptors(GetType(Person))("CopyTo"))
        ' FriendlyName splits the property name at its inner capital, CopyTo into Copy To, while
        ' DatabaseColumnName keeps it whole.
        Assert.Equal("Copy To", descriptor.FriendlyName)
        Assert.Equal(GetType(String), descriptor.Type)
        Assert.Equal(SqlDbType.NVarChar, descriptor.DatabaseType.Value)
        Assert.Equal("CopyTo", descriptor.DatabaseColumnName)
        Dim someone As New Person
        ' A lambda that reads a property through a captured variable resolves too.
        Assert.Same(Person.NameDescriptor, BusinessEntityPropertyDescriptor.GetPropertyDescriptor(Function() someone.Name))
        ' The base class's CreatedOn property is stored under the column name CreatedOnUTC.
        Assert.Equal("CreatedOnUTC", BusinessEntityBaseWithSavePattern.CreatedOnDescriptor.DatabaseColumnName)
    End Sub

    <Fact>
    Public Sub E5_DataKeysCompareByTheirElements()
        Dim one As New DataKey(Of Integer, String)
        one.Element1 = one.GetNewElement(Person.AgeDescriptor, 7)
        one.Element2 = one.GetNewElement(Person.NameDescriptor, "x")
        Dim same As New DataKey(Of Integer, String)
        same.Element1 = same.GetNewElement(Person.AgeDescriptor, 7)
        same.Element2 = same.GetNewElement(Person.NameDescriptor, "x")
        Dim other As New DataKey(Of Integer, String)
        other.Element1 = other.GetNewElement(Person.AgeDescriptor, 7)
        other.Element2 = other.GetNewElement(Person.NameDescriptor, "y")
        ' Keys are equal, with equal hash codes, when every element value matches. One differing
        ' element, x against y, makes them unequal.
        Assert.Equal(one, same)
        Assert.Equal(one.GetHashCode, same.GetHashCode)
        Assert.NotEqual(one, other)
        ' GetElements gives the elements in order, and their values read back as 7 and x.
        Assert.Equal({CObj(7), "x"}, one.GetElements().Select(Function(e) e.GetValue()))
        Dim singleKey As New DataKey(Of Guid)
        Dim id = Guid.NewGuid
        singleKey.Element1 = DataKeyElement(Of Guid).GetElement(Person.NameDescriptor, id)
        Assert.Equal(id, singleKey.Element1.Value)
        Dim triple As New DataKey(Of Integer, Integer, Integer)
        triple.Element1 = triple.GetNewElement(Person.AgeDescriptor, 1)
        triple.Element2 = triple.GetNewElement(Person.AgeDescriptor, 2)
        triple.Element3 = triple.GetNewElement(Person.AgeDescriptor, 3)
        Assert.Equal(3, triple.GetElements().Count)
        ' The three-element key is not equal to the two-element key.
        Assert.NotEqual(Of DataKey)(triple, one)

        Dim a As New Widget(1, "A", 1D), b As New Widget(1, "B", 2D), c As New Widget(2, "C", 3D)
        ' Widgets compare by their data key, the ID. So 1/A and 1/B are equivalent despite
        ' different names and prices, and the comparer gives them equal hash codes.
        Assert.True(IDataKeySupport.Equivalent(a, b))
        Assert.False(IDataKeySupport.Equivalent(a, c))
        Dim comparer = GetComparerByDataKey()
        Assert.True(comparer.Equals(a, b))
        Assert.Equal(comparer.GetHashCode(a), comparer.GetHashCode(b))
    End Sub

    <Fact>
    Public Sub E6_DataContextReturnsARegisteredEntityByItsKey()
        Dim widget As New Widget(9001, "Registered", 1D)
        ' Registering returns the instance already held for that key. The second copy with ID 9001
        ' is therefore not kept, and lookups return the first.
        Assert.Same(widget, DataContext.RegisterEntity(widget))
        Assert.Same(widget, DataContext.RegisterEntity(New Widget(9001, "Second copy", 1D)))
        Dim key As New DataKey(Of Integer)
        key.Element1 = key.GetNewElement(Widget.IDDescriptor, 9001)
        Assert.Same(widget, DataContext.GetEntity(Of Widget)(key))
        Assert.Contains(widget, DataContext.GetEntities(Of Widget)())
        key.Element1 = key.GetNewElement(Widget.IDDescriptor, 9002)
        ' A key with nothing registered gives Nothing.
        Assert.Null(DataContext.GetEntity(Of Widget)(key))
        ' The cleanup task is started inside a suppressor's Using, and the test only requires that
        ' this does not throw.
        Using DataContext.GetCleanupSuppressor()
            DataContext.TryStartDataContextCleanupTask()
        End Using
    End Sub

    <Fact>
    Public Sub E7_CollectionsTrackDeletesInsertsAndTheGuidIndex()
        Dim loaded As New Person, created As New Person
        ' LoadAs makes the person a loaded entity. AddFromDataBase then adds it without a pending
        ' insert, unlike Add of a new one.
        loaded.LoadAs("Loaded")
        Dim people As New BusinessEntityCollection(Of Person)
        people.AddFromDataBase(loaded)
        people.Add(created)
        Assert.Equal(1, people.PendingInsertCount)
        Assert.True(people.ShouldSaveEntities)
        ' Removing an entity not yet saved just drops it, with no delete queued.
        people.Remove(created)
        Assert.False(people.HasPendingDeletes)
        ' Removing the loaded one queues it in DeleteBucket, and adding it back cancels the
        ' delete.
        people.Remove(loaded)
        Assert.Equal(1, people.PendingDeleteCount)
        Assert.Same(loaded, people.DeleteBucket.Single())
        people.Add(loaded)
        Assert.Equal(0, people.PendingDeleteCount)
        ' RemoveAll queues the one loaded entity, and EndSaveEntities empties the queue.
        people.RemoveAll()
        Assert.Equal(1, people.PendingDeleteCount)
        people.EndSaveEntities()
        Assert.False(people.HasDeletedEntities())

        ' The reference collection keeps the same insert and delete rules.
        Dim references As New BusinessEntityReferenceCollection(Of Person)
        references.AddFromDataBase(loaded)
        references.Add(created)
        Assert.Equal(1, references.PendingInsertCount)
        Assert.True(references.HasPendingInserts)
        references.Remove(created)
        Assert.Equal(0, references.PendingInsertCount)
        Assert.False(references.HasPendingDeletes)
        references.Remove(loaded)
        Assert.Equal(1, references.PendingDeleteCount)
        references.EndSaveEntities()
        Assert.False(references.ShouldSaveEntities)

        ' GuidIndex maps each added entity's Guid primary key to the entity and drops the entry on
        ' removal.
        Dim keyed As New BusinessEntityCollection(Of Keyed)
        Dim first As New Keyed, second As New Keyed
        keyed.Add(first)
        Assert.Same(first, keyed.GuidIndex(first.PrimaryKey))
        keyed.Add(second)
        Assert.Same(second, keyed.GuidIndex(second.PrimaryKey))
        keyed.Remove(first)
        Assert.False(keyed.GuidIndex.ContainsKey(first.PrimaryKey))
    End Sub

    ''' <summary>
    ''' A minimal entity whose Guid key is fixed when it is constructed.
    ''' </summary>
    Public Class Keyed
        Inherits BusinessEntityBase
        Implements IPrimaryKey(Of Guid)
        Public ReadOnly Property PrimaryKey As Guid = Guid.NewGuid Implements IPrimaryKey(Of Guid).PrimaryKey
    End Class

    <Fact>
    Public Sub E13_RollbackCopiesRevertPropertiesListsAndGroups()
        Dim person As New Person With {.Name = "Before", .Age = 1}
        person.Children.Add(New Person With {.Name = "Kid"})
        ' Property values are captured before any edit. Age is registered with checkChangesExist
        ' False, so changing it alone is not reported as a change, yet Revert still restores it.
        Dim rollback As New RollbackCopy(Of Person)(person)
        rollback.AddProperty(Function(p) p.Name, Sub(p, v) p.Name = v)
        rollback.AddProperty(Function(p) p.Age, Sub(p, v) p.Age = v, checkChangesExist:=False)
        ' The children collection is tracked for its members and each member's Name. Revert
        ' therefore drops the added child and restores Kid.
        Dim kids = rollback.AddCollection(Function(p) p.Children)
        kids.AddProperty(Function(k) k.Name, Sub(k, v) k.Name = v)
        Assert.False(rollback.DoChangesExist())
        person.Age = 2
        Assert.False(rollback.DoChangesExist())
        person.Name = "After"
        person.Children(0).Name = "Grown"
        person.Children.Add(New Person)
        Assert.True(rollback.DoChangesExist())
        rollback.Revert()
        Assert.Equal("Before", person.Name)
        Assert.Equal(1, person.Age)
        Assert.Equal("Kid", person.Children.Single().Name)
        Assert.False(rollback.DoChangesExist())

        ' A group reports changes and reverts through each of its rollback copies.
        Dim group As New RollbackGroup(Of Person)({rollback})
        person.Name = "Again"
        Assert.True(group.DoChangesExist())
        group.Revert()
        Assert.Equal("Before", person.Name)
    End Sub

    <Fact>
    Public Sub E14_SuppressorsNestAndRunTheirActionsOnce()
        Dim log As New List(Of String)
        ' The first action runs when the first suppressor is taken and the second when the last
        ' one is released, so nesting logs on and off once each.
        Dim generator As New SuppressorGenerator(Sub() log.Add("on"), Sub() log.Add("off"))
        Assert.False(generator.IsSuppressed())
        Using outer = generator.GetSuppressor()
            Using inner = generator.GetSuppressor()
                Assert.True(generator.IsSuppressed())
            End Using
            Assert.True(generator.IsSuppressed())
            ' Disposing the outer suppressor ends suppression, and the second Dispose from End
            ' Using adds nothing to the log.
            outer.Dispose()
            Assert.False(generator.IsSuppressed())
        End Using
        Assert.Equal({"on", "off"}, log)

        Dim ons = 0, offs = 0
        Dim busy As New SuppressorGenerator(Sub() Threading.Interlocked.Increment(ons), Sub() Threading.Interlocked.Increment(offs))
        ' Eight threads each take and release 20000 suppressors. Equal counts show the two actions
        ' stay paired when many threads contend.
        Dim threads = Enumerable.Range(0, 8).Select(Function(t) New Threading.Thread(Sub()
                                                                                          For i = 1 To 20000
                                                                                              busy.GetSuppressor().Dispose()
                                                                                          Next
                                                                                      End Sub)).ToList
        threads.ForEach(Sub(t) t.Start())
        threads.ForEach(Sub(t) t.Join())
        Assert.Equal(ons, offs)
    End Sub

End Class
