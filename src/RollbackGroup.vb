''' <summary>
''' Fans a registration call out to a set of rollbacks that share one element type, so that a single
''' call configures many copies, such as the per-item copies of a watched list. AddProperty forwards
''' to each matching member. AddSubObject and AddCollection forward in the same way and gather the
''' child rollbacks that each member returns into a new group, which lets callers chain
''' registrations down the object graph. Change checks and reverts come from the base and reach
''' every member.
''' </summary>
Public Class RollbackGroup(Of TClass)
    Inherits RollbackCopyBase

    Public Sub New(ByVal rollbackCopies As IEnumerable(Of RollbackCopyBase))
        MyBase.New()
        ' The group takes over the given rollbacks as its members; it does not build them.
        m_LinkedRollbacks = rollbackCopies.ToList
    End Sub

    ''' <summary>
    ''' Filtering is by runtime type. A member of another kind or element type is skipped by the
    ''' registration methods but still reached by DoChangesExist and Revert.
    ''' </summary>
    Private ReadOnly Property SingleRollbackCopies As List(Of RollbackCopy(Of TClass))
        Get
            Return m_LinkedRollbacks.OfType(Of RollbackCopy(Of TClass)).ToList
        End Get
    End Property

    Private ReadOnly Property RollbackListCopies As List(Of RollbackListCopy(Of TClass))
        Get
            Return m_LinkedRollbacks.OfType(Of RollbackListCopy(Of TClass)).ToList
        End Get
    End Property

    Private ReadOnly Property RollbackGroups As List(Of RollbackGroup(Of TClass))
        Get
            Return m_LinkedRollbacks.OfType(Of RollbackGroup(Of TClass)).ToList
        End Get
    End Property

    Public Overloads Sub AddProperty(Of TProperty)(ByVal getValueFunc As Func(Of TClass, TProperty), ByVal revertValueSub As Action(Of TClass, TProperty), Optional ByVal checkChangesExist As Boolean = True)
        ' Each kind is called separately because these registration methods are overloads on the
        ' concrete classes, not overridable members of the base.
        SingleRollbackCopies.ForEach(Sub(r) r.AddProperty(getValueFunc, revertValueSub, checkChangesExist))
        RollbackListCopies.ForEach(Sub(r) r.AddProperty(getValueFunc, revertValueSub, checkChangesExist))
        RollbackGroups.ForEach(Sub(r) r.AddProperty(getValueFunc, revertValueSub, checkChangesExist))
    End Sub

    Public Overloads Function AddSubObject(Of TChildClass)(ByVal getObjectFunc As Func(Of TClass, TChildClass), ByVal revertObjectSub As Action(Of TClass, TChildClass)) As RollbackGroup(Of TChildClass)
        ' The queries are deferred, so the members' AddSubObject calls run only when the new
        ' group's constructor calls ToList. OfType upcasts the results so that the three sequences
        ' can be joined.
        Dim rollbackCopiesCopies = (From r In SingleRollbackCopies
                                    Select r.AddSubObject(getObjectFunc, revertObjectSub)).OfType(Of RollbackCopyBase)
        Dim rollbackListCopiesCopies = (From r In RollbackListCopies
                                        Select r.AddSubObject(getObjectFunc, revertObjectSub)).OfType(Of RollbackCopyBase)
        Dim rollbackGroupCopies = (From r In RollbackGroups
                                   Select r.AddSubObject(getObjectFunc, revertObjectSub)).OfType(Of RollbackCopyBase)
        ' Union also drops any child that appears more than once.
        Dim newRollbackGroup = New RollbackGroup(Of TChildClass)(rollbackCopiesCopies.Union(rollbackListCopiesCopies).Union(rollbackGroupCopies))

        Return newRollbackGroup
    End Function

    Public Overloads Function AddCollection(Of TChildClass)(ByVal getCollectionFunc As Func(Of TClass, IList(Of TChildClass))) As RollbackGroup(Of TChildClass)
        ' This follows the same deferred pattern as AddSubObject, but no property is registered
        ' for the collection reference.
        Dim rollbackCopiesCopies = (From r In SingleRollbackCopies
                                    Select r.AddCollection(getCollectionFunc)).OfType(Of RollbackCopyBase)
        Dim rollbackListCopiesCopies = (From r In RollbackListCopies
                                        Select r.AddCollection(getCollectionFunc)).OfType(Of RollbackCopyBase)
        Dim rollbackGroupCopies = (From r In RollbackGroups
                                   Select r.AddCollection(getCollectionFunc)).OfType(Of RollbackCopyBase)
        Dim newRollbackGroup = New RollbackGroup(Of TChildClass)(rollbackCopiesCopies.Union(rollbackListCopiesCopies).Union(rollbackGroupCopies))

        Return newRollbackGroup
    End Function
End Class
