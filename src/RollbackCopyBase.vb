''' <summary>
''' Forwards change checks and reverts to every linked child rollback, and subclasses extend both
''' with their own tracked state.
''' </summary>
Public MustInherit Class RollbackCopyBase
    Protected m_LinkedRollbacks As New List(Of RollbackCopyBase)

    Public Overridable Function DoChangesExist() As Boolean
        Return m_LinkedRollbacks.Any(Function(r) r.DoChangesExist)
    End Function

    Public Overridable Sub Revert()
        m_LinkedRollbacks.ForEach(Sub(r) r.Revert())
    End Sub
End Class
