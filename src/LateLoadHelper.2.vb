Public Module LateLoadHelper


    <Serializable()>
    Friend NotInheritable Class AbstractCollectionLazyLoader(Of T0 As BusinessEntityBase, T1 As {BusinessEntityCollection(Of T0), New})

        Private Shared m_CollectionLateLoadHelper As AbstractCollectionLazyLoader(Of T0, T1)

        ''' <summary>
        ''' Runs once per closed T0/T1 pair.
        ''' </summary>
        Shared Sub New()
            'Create the AbstractCollectionLazyLoader class
            m_CollectionLateLoadHelper = New AbstractCollectionLazyLoader(Of T0, T1)

        End Sub

        ''' <summary>
        ''' T1 is created only on first access of Value, once per T0/T1 pair.
        ''' </summary>
        Private Shared ReadOnly factory As New Lazy(Of T1)(Function() New T1())


    End Class


End Module
