''' <summary>
''' Records chosen values of one object so they can later be compared with the current values or
''' written back. Each AddProperty wraps a getter/setter pair in a nested PropertyRollBack, which
''' reads the starting value at once. AddSubObject and AddCollection also build child rollbacks for
''' a referenced object or list and store them in the base's linked list. DoChangesExist and Revert
''' cover both the own properties and those children. Revert restores the children before its own
''' properties, so a replaced sub-object is first restored in its original instance and then put
''' back.
''' </summary>
Public Class RollbackCopy(Of TClass)
    Inherits RollbackCopyBase

    Private m_InitialObject As TClass
    Private m_Properties As List(Of PropertyRollBack)

    ''' <summary>
    ''' Holds one watched value, and also the object it reads, so the getter and setter need no
    ''' argument at check or revert time.
    ''' </summary>
    Private Class PropertyRollBack
        Private m_InitialObject As TClass
        Private m_InitialValue As Object
        Private m_CheckChangesExist As Boolean
        Private m_GetLambda As System.Func(Of TClass, Object)
        Private m_SetLambda As System.Action(Of TClass, Object)

        Public Sub New(ByVal initialObject As TClass, ByVal checkChangesExist As Boolean)
            m_InitialObject = initialObject
            m_CheckChangesExist = checkChangesExist
        End Sub

        Public Sub InitialiseGetLambda(Of TProperty)(ByVal getLambda As Func(Of TClass, TProperty))
            ' Wrapping turns the typed getter into one returning Object, boxing value types, so
            ' properties of different types fit in one list.
            m_GetLambda = Function(x) getLambda.Invoke(x)
            ' The starting value is taken when the property is registered, not when the
            ' RollbackCopy was constructed.
            m_InitialValue = getLambda(m_InitialObject)
        End Sub

        Public Sub InitialiseSetLambda(Of TProperty)(ByVal setLambda As Action(Of TClass, TProperty))
            m_SetLambda = Sub(i, x) setLambda.Invoke(i, x)
        End Sub

        Public Function DoChangesExist() As Boolean
            If Not m_CheckChangesExist Then
                Return False
            Else
                Dim currentValue = m_GetLambda(m_InitialObject)
                ' For strings, Nothing and the empty string count as equal: initial Nothing with
                ' current "" gives False, but initial "abc" with current "" falls through to
                ' Equals and gives True.
                If TypeOf (currentValue) Is String OrElse TypeOf (m_InitialValue) Is String Then
                    If m_InitialValue Is Nothing And Object.Equals(currentValue, String.Empty) Then
                        Return False
                    ElseIf currentValue Is Nothing And Object.Equals(m_InitialValue, String.Empty) Then
                        Return False
                    End If
                End If
                Return Not Object.Equals(m_InitialValue, currentValue)
            End If
        End Function

        Public Sub Revert()
            ' Writes the captured starting value back through the caller's setter.
            m_SetLambda.Invoke(m_InitialObject, m_InitialValue)
        End Sub
    End Class

    Public Sub New(ByVal objectToWatch As TClass)
        MyBase.New()
        m_Properties = New List(Of PropertyRollBack)
        m_InitialObject = objectToWatch
    End Sub

    Public Overloads Sub AddProperty(Of TProperty)(ByVal getValueFunc As Func(Of TClass, TProperty), ByVal revertValueSub As Action(Of TClass, TProperty), Optional ByVal checkChangesExist As Boolean = True)
        ' The current value is read here, so register properties while the object is still in the
        ' state to return to.
        Dim p As New PropertyRollBack(m_InitialObject, checkChangesExist)
        p.InitialiseGetLambda(getValueFunc)
        p.InitialiseSetLambda(revertValueSub)
        m_Properties.Add(p)
    End Sub

    Public Overloads Function AddSubObject(Of TChildClass)(ByVal getObjectFunc As Func(Of TClass, TChildClass), ByVal revertObjectSub As Action(Of TClass, TChildClass)) As RollbackCopy(Of TChildClass)
        ' Registering the reference itself means that assigning a different child object is
        ' detected and undone, separately from edits inside the child.
        AddProperty(getObjectFunc, revertObjectSub)
        ' The child copy watches the instance held now; if the property later points elsewhere,
        ' this copy still tracks and reverts the original instance.
        Dim childRollbackCopy As New RollbackCopy(Of TChildClass)(getObjectFunc.Invoke(m_InitialObject))
        m_LinkedRollbacks.Add(childRollbackCopy)
        Return childRollbackCopy
    End Function

    Public Overloads Function AddCollection(Of TChildClass)(ByVal getListFunc As Func(Of TClass, IList(Of TChildClass))) As RollbackListCopy(Of TChildClass)
        ' Unlike AddSubObject, the list reference is not registered as a property: only the list's
        ' membership and its items are tracked.
        Dim listRollbackCopy As New RollbackListCopy(Of TChildClass)(getListFunc.Invoke(m_InitialObject))
        m_LinkedRollbacks.Add(listRollbackCopy)
        Return listRollbackCopy
    End Function

    Public Overrides Function DoChangesExist() As Boolean
        ' Own properties are checked first; Any stops at the first change found.
        Return m_Properties.Any(Function(p) p.DoChangesExist) OrElse MyBase.DoChangesExist
    End Function

    Public Overrides Sub Revert()
        ' Children are reverted first, and the own setters run afterwards.
        MyBase.Revert()
        m_Properties.ForEach(Sub(p) p.Revert())
    End Sub
End Class
