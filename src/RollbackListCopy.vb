''' <summary>
''' Watches a list. At construction it takes a snapshot of the list's membership and makes one
''' RollbackCopy per item, so that both membership changes and per-item value changes can be
''' detected and undone. The registration methods apply to each item's copy or create per-item child
''' rollbacks, which are returned as a RollbackGroup for further chaining. Revert restores item
''' values first, then removes added items and re-adds removed ones through overridable hooks.
''' </summary>
Public Class RollbackListCopy(Of TClass)
    Inherits RollbackCopyBase

    Private m_InitialCollection As IList(Of TClass)
    Private m_InitialObjects As List(Of TClass)
    Private m_RollbackCopies As List(Of RollbackCopy(Of TClass))

    Public Sub New(ByVal listToWatch As IList(Of TClass))
        MyBase.New()
        m_InitialCollection = listToWatch
        ' This snapshot is kept apart from the live list, so later edits to the list show up as
        ' differences.
        m_InitialObjects = listToWatch.ToList
        ' Only the items present now get a copy; items added later are not value-tracked.
        m_RollbackCopies = (From i In listToWatch
                            Select New RollbackCopy(Of TClass)(i)).ToList
    End Sub

    Public Overloads Sub AddProperty(Of TProperty)(ByVal getValueFunc As Func(Of TClass, TProperty), ByVal revertValueSub As Action(Of TClass, TProperty), Optional ByVal checkChangesExist As Boolean = True)
        m_RollbackCopies.ForEach(Sub(r) r.AddProperty(getValueFunc, revertValueSub, checkChangesExist))
    End Sub

    Public Overloads Function AddSubObject(Of TChildClass)(ByVal getObjectFunc As Func(Of TClass, TChildClass), ByVal revertObjectSub As Action(Of TClass, TChildClass)) As RollbackGroup(Of TChildClass)
        AddProperty(getObjectFunc, revertObjectSub)

        ' The snapshot is used rather than the live list, so children of items removed since
        ' construction are still tracked.
        Dim initialValues = (From i In m_InitialObjects
                             Select getObjectFunc(i)).ToList
        Dim rollbackCopies = (From i In initialValues
                              Select New RollbackCopy(Of TChildClass)(i)).ToList

        m_LinkedRollbacks.AddRange(rollbackCopies)

        Return New RollbackGroup(Of TChildClass)(rollbackCopies)
    End Function

    Public Overloads Function AddCollection(Of TChildClass)(ByVal getCollectionFunc As Func(Of TClass, IList(Of TChildClass))) As RollbackGroup(Of TChildClass)
        Dim initialValues = (From i In m_InitialObjects
                             Select getCollectionFunc(i)).ToList
        Dim rollbackCopies = (From i In initialValues
                              Select New RollbackListCopy(Of TChildClass)(i)).ToList

        m_LinkedRollbacks.AddRange(rollbackCopies)

        Return New RollbackGroup(Of TChildClass)(rollbackCopies)
    End Function

    Public Overrides Function DoChangesExist() As Boolean
        ' Except compares as sets, so a reordering or a changed duplicate count is not seen: [a,b]
        ' to [b,a], or [a] to [a,a], gives no difference.
        If m_InitialObjects.Except(m_InitialCollection).Any OrElse m_InitialCollection.Except(m_InitialObjects).Any Then
            Return True
        Else
            Return m_RollbackCopies.Any(Function(r) r.DoChangesExist) OrElse MyBase.DoChangesExist
        End If
    End Function

    Public Overrides Sub Revert()
        MyBase.Revert()
        m_RollbackCopies.ForEach(Sub(r) r.Revert())

        ' ToList materialises the difference before the list is modified; otherwise the deferred
        ' Except would enumerate the list while it changes.
        For Each objectToRemove In m_InitialCollection.Except(m_InitialObjects).ToList
            RemoveItemAddedToInitialCollection(objectToRemove)
        Next
        ' Add appends, so re-added items end up at the end rather than in their original
        ' positions.
        For Each objectToReAdd In m_InitialObjects.Except(m_InitialCollection).ToList
            ReAddItemRemovedFromInitialCollection(objectToReAdd)
        Next
    End Sub

    ''' <summary>
    ''' Overridable so that derived classes can change how an item is put back into the list.
    ''' </summary>
    Protected Overridable Sub ReAddItemRemovedFromInitialCollection(ByVal objectToReAdd As TClass)
        m_InitialCollection.Add(objectToReAdd)
    End Sub

    Protected Overridable Sub RemoveItemAddedToInitialCollection(ByVal objectToRemove As TClass)
        m_InitialCollection.Remove(objectToRemove)
    End Sub

End Class
