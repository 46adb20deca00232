Imports System.Data.SqlClient
Imports System.Threading

Public Module LateLoadHelper

#Region " Objects "
	''' <summary>
	''' Evaluate wheter an object should be late loaded and if it is, perform the loading. Leaves the
	''' <paramref name="objectToInstantiate"/> parameter with a value of the late loaded object if and only if
	''' the late loading was performed. Returns the same value that <paramref name="objectToInstantiate"/>
	''' parameter will have on return for convenience.
	''' </summary>
	''' <remarks>
	''' If <paramref name="sqlConn"/> is <c>Nothing</c>, a connection will be obtained via the call to:
	''' <code><paramref name="connectivity"/>.GetSqlConnection()</code>
	''' </remarks>
	Public Function EnsureObjectIsLateLoaded(Of TObjectBeingLateLoaded As BusinessEntityBase)(
		owningObject As BusinessEntityBase, loadingFunction As Func(Of SqlConnection, SqlTransaction, CancellationToken,
		TObjectBeingLateLoaded), ByRef objectToInstantiate As TObjectBeingLateLoaded,
		objectPropertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection,
		Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing,
		Optional cancellationTokenSource As CancellationTokenSource = Nothing,
		Optional owningObjectInCreatedStateInstantiationFunction As Func(Of TObjectBeingLateLoaded) = Nothing) As Boolean

		If objectToInstantiate IsNot Nothing Then
			Return False
		End If

		Dim cancellationToken As CancellationToken = If(cancellationTokenSource Is Nothing,
																									 Nothing, cancellationTokenSource.Token)
		Dim instantiatedObject As TObjectBeingLateLoaded = Nothing
		If ShouldLateLoadObject(owningObject, objectPropertyDescriptor) Then
			If sqlConn Is Nothing Then
				Using conn = connectivity.GetSqlConnection()
					conn.Open()
					instantiatedObject = loadingFunction.Invoke(conn, sqlTrans, cancellationToken)
				End Using
			Else
				instantiatedObject = loadingFunction.Invoke(sqlConn, sqlTrans, cancellationToken)
			End If
		ElseIf Not owningObject.IsLoading And owningObject.PersistenceState = IPersistenceState.PersistenceStateEnum.Created And
					 owningObjectInCreatedStateInstantiationFunction IsNot Nothing Then
			'PropertyDescriptors because if the property is emtpy in the dataset (i.e. no child rows),
			'but in the business object it has a value, that means that it was programmatically provided by a calling layer,
			'so this object must not be null nor empty (even when mark for delete...forget about user changing the state of a bo)
			instantiatedObject = owningObjectInCreatedStateInstantiationFunction.Invoke()
		Else
			Return False
		End If

		'Cancellation was requested --> don't assign value & return false
		If cancellationToken.IsCancellationRequested Then
			Return False
		End If

		'No cancellation --> Assign the value to the intended placveholder
		Return Interlocked.CompareExchange(objectToInstantiate, instantiatedObject, Nothing) Is Nothing
	End Function

#End Region

#Region " Collections "
	''' <summary>
	''' Evaluate whether a collection resides in a persisted graph state and if it does it will load the collection
	''' with the appropriate data from the database if and only if the <paramref name="collectionToInstantiate"/>
	''' object is <c>Nothing</c>. If the loading operation takes place, sets the <paramref name="collectionToInstantiate"/>
	''' object to value of the newly constructed and filled collection.
	''' </summary>
	''' <remarks>
	''' If <paramref name="sqlConn"/> is <c>Nothing</c>, a connection will be obtained via the call to:
	''' <code><paramref name="connectivity"/>.GetSqlConnection()</code>
	''' </remarks>
	''' <param name="collectionToInstantiate">
	''' The collection property passed ByRef which will become an instance of TCollectionType on the passed in <paramref name="owningObject"/>
	''' </param>
	''' <param name="collectionPropertyDescriptor">
	''' Corresponds to the <paramref name="collectionToInstantiate"/> and can be obtained from <paramref name="owningObject"/> by calling
	''' <c>owningObject.GetPropertyDescriptorByPropertyName(<paramref name="collectionToInstantiate"/>.Name)</c>
	''' </param>
	''' <param name="connectivity">
	''' Connectivity wrapper around a SqlConnection which will be opened (and disposed of)
	''' to hand to TCollectionType's GetData_ method from the base class pattern code in this instance
	''' </param>
	''' <returns>
	''' Returns back a boolean value set to True if <paramref name="collectionToInstantiate"/> is instantiated,
	''' otherwise if the <paramref name="collectionToInstantiate"/> was not empty and a value was not overwritten as a reference object,
	''' this value is set to False
	''' </returns>
	Public Function EnsureCollectionIsLateLoaded(Of TObjectBeingLoaded As BusinessEntityBase,
																								TCollectionType As {New, BusinessEntityCollection(Of TObjectBeingLoaded)})(
		owningObject As BusinessEntityBase, loadingFunction As Func(Of SqlConnection, SqlTransaction,
		CancellationToken, IEnumerable(Of TObjectBeingLoaded)), ByRef collectionToInstantiate As TCollectionType,
		collectionPropertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection,
		Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing,
		Optional cancellationToken As CancellationToken = Nothing,
		Optional suppressionRetriever As Func(Of TCollectionType, Suppressor) = Nothing) As Boolean

		Return EnsureCollectionIsLateLoaded(Of TObjectBeingLoaded, TCollectionType, TCollectionType)(owningObject,
																																loadingFunction, collectionToInstantiate, Function() New TCollectionType,
																																collectionPropertyDescriptor, connectivity, sqlConn, sqlTrans, cancellationToken, suppressionRetriever)
	End Function

	''' <summary>
	''' Evaluate whether a collection resides in a persisted graph state and if it does it will load the collection
	''' with the appropriate data from the database if and only if the <paramref name="collectionToInstantiate"/>
	''' object is <c>Nothing</c>. If the loading operation takes place, sets the <paramref name="collectionToInstantiate"/>
	''' object to value of the newly constructed and filled collection.
	''' </summary>
	''' <remarks>
	''' NOTE: This method is Meant to be only used with interfaced collections, to allow the <paramref name="collectionToInstantiate"/> 
	''' to enforce the interfaced collection, while using the specific instance type to call the constructor.
	''' 
	''' If <paramref name="sqlConn"/> is <c>Nothing</c>, a connection will be obtained via the call to:
	''' <code><paramref name="connectivity"/>.GetSqlConnection()</code>
	''' </remarks>
	Public Function EnsureCollectionIsLateLoaded(Of TObjectBeingLoaded As BusinessEntityBase,
																							 TCollectionRefenceType As BusinessEntityCollection(Of TObjectBeingLoaded),
																							 TCollectionInstanceType As TCollectionRefenceType)(
																							 owningObject As BusinessEntityBase, loadingFunction As Func(Of SqlConnection, SqlTransaction, CancellationToken, IEnumerable(Of TObjectBeingLoaded)),
																							 ByRef collectionToInstantiate As TCollectionRefenceType, collectionConstructorFunction As Func(Of TCollectionInstanceType),
																							 collectionPropertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection,
																							 Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing,
																							 Optional cancellationToken As CancellationToken = Nothing,
																							 Optional suppressionRetriever As Func(Of TCollectionRefenceType, Suppressor) = Nothing) As Boolean

		If collectionToInstantiate IsNot Nothing Then
			Return False
		End If

		Dim instantiatedCollection As TCollectionRefenceType = collectionConstructorFunction.Invoke()
		Using suppressor = If(suppressionRetriever?.Invoke(instantiatedCollection), Nothing)
			If ShouldLateLoadObject(owningObject, collectionPropertyDescriptor) Then
				If sqlConn Is Nothing Then
					Using conn = connectivity.GetSqlConnection()
						conn.Open()
						instantiatedCollection.AddRangeFromDatabase(loadingFunction.Invoke(conn, sqlTrans, cancellationToken))
					End Using
				Else
					instantiatedCollection.AddRangeFromDatabase(loadingFunction.Invoke(sqlConn, sqlTrans, cancellationToken))
				End If
			End If
		End Using

		If cancellationToken <> Nothing AndAlso cancellationToken.IsCancellationRequested Then
			Return False
		End If

		Return Interlocked.CompareExchange(collectionToInstantiate, instantiatedCollection, Nothing) Is Nothing
	End Function

#End Region

#Region " Lists "

	''' <summary>
	''' Evaluate whether a list resides in a persisted graph state and if it does it will load the list
	''' with the appropriate data from the database if and only if the <paramref name="ListToInstantiate"/>
	''' object is <c>Nothing</c>. If the loading operation takes place, sets the <paramref name="ListToInstantiate"/>
	''' object to value of the newly constructed and filled list.
	''' </summary>
	''' <typeparam name="TListType">A derivation of List(Of TObjectBeingLoaded) corresponding to a collection</typeparam>
	''' <remarks>
	''' If <paramref name="sqlConn"/> is <c>Nothing</c>, a connection will be obtained via the call to:
	''' <code><paramref name="connectivity"/>.GetSqlConnection()</code>
	''' </remarks>
	''' <param name="ListPropertyDescriptor">
	''' Corresponds to the <paramref name="ListToInstantiate"/> and can be obtained from <paramref name="owningObject"/> by calling
	''' <c>owningObject.GetPropertyDescriptorByPropertyName(<paramref name="ListToInstantiate"/>.Name)</c>
	''' </param>
	''' <param name="connectivity">
	''' Connectivity wrapper around a SqlConnection which will be opened (and disposed of)
	''' to hand to TCollectionType's GetData_ method from the base class pattern code in this instance
	''' </param>
	''' <returns>
	''' Returns back a boolean value set to True if <paramref name="ListToInstantiate"/> is instantiated,
	''' otherwise if the <paramref name="ListToInstantiate"/> was not empty and a value was not overwritten as a reference object,
	''' this value is set to False
	''' </returns>
	Public Function EnsureListIsLateLoaded(Of TObjectBeingLoaded As BusinessEntityBase, TListType As {
																								 New, List(Of TObjectBeingLoaded)})(
		owningObject As BusinessEntityBase, loadingFunction As Func(Of SqlConnection, SqlTransaction,
		CancellationToken, IEnumerable(Of TObjectBeingLoaded)), ByRef ListToInstantiate As TListType,
		ListPropertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection,
		Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing,
		Optional cancellationToken As CancellationToken = Nothing,
		Optional suppressionRetriever As Func(Of TListType, Suppressor) = Nothing) As Boolean

		Return EnsureListIsLateLoaded(Of TObjectBeingLoaded, TListType, TListType)(owningObject, loadingFunction,
																																 ListToInstantiate, Function() New TListType, ListPropertyDescriptor, connectivity, sqlConn, sqlTrans,
																																 cancellationToken, suppressionRetriever)
	End Function
	''' <summary>
	''' Evaluate whether a list resides in a persisted graph state and if it does it will load the list
	''' with the appropriate data from the database if and only if the <paramref name="ListToInstantiate"/>
	''' object is <c>Nothing</c>. If the loading operation takes place, sets the <paramref name="ListToInstantiate"/>
	''' object to value of the newly constructed and filled list.
	''' </summary>
	''' <remarks>
	''' NOTE:  This method is meant to be only used with interfaced collections, to allow the <paramref name="ListToInstantiate"/> 
	''' to enforce the interface collection, while using the specific instance type to call the constructor.
	'''  
	''' If <paramref name="sqlConn"/> is <c>Nothing</c>, a connection will be obtained via the call to:
	''' <code><paramref name="connectivity"/>.GetSqlConnection()</code>
	''' </remarks>
	''' <param name="ListPropertyDescriptor">
	''' Corresponds to the <paramref name="ListToInstantiate"/> and can be obtained from <paramref name="owningObject"/> by calling
	''' <c>owningObject.GetPropertyDescriptorByPropertyName(<paramref name="ListToInstantiate"/>.Name)</c>
	''' </param>
	''' <param name="connectivity">
	''' Connectivity wrapper around a SqlConnection which will be opened (and disposed of)
	''' to hand to TCollectionType's GetData_ method from the base class pattern code in this instance
	''' </param>
	''' <returns>
	''' Returns back a boolean value set to True if <paramref name="ListToInstantiate"/> is instantiated,
	''' otherwise if the <paramref name="ListToInstantiate"/> was not empty and a value was not overwritten as a reference object,
	''' this value is set to False
	''' </returns>
	''' <typeparam name="TListRefenceType">An enumerated list, may be an enumerated list interface</typeparam>
	''' <typeparam name="TListInstanceType">An enumerated list that instantiates the <paramref name="ListToInstantiate"/></typeparam>
	Public Function EnsureListIsLateLoaded(Of TObjectBeingLoaded As BusinessEntityBase, TListRefenceType As List(Of
																								 TObjectBeingLoaded), TListInstanceType As TListRefenceType)(
		owningObject As BusinessEntityBase, loadingFunction As Func(Of SqlConnection, SqlTransaction,
		CancellationToken, IEnumerable(Of TObjectBeingLoaded)), ByRef ListToInstantiate As TListRefenceType,
		ListConstructorFunction As Func(Of TListInstanceType), ListPropertyDescriptor As BusinessEntityPropertyDescriptor,
		connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing,
		Optional sqlTrans As SqlTransaction = Nothing, Optional cancellationToken As CancellationToken = Nothing,
		Optional suppressionRetriever As Func(Of TListRefenceType, Suppressor) = Nothing) As Boolean

		If ListToInstantiate IsNot Nothing Then
			Return False
		End If

		Dim instantiatedList As TListRefenceType = ListConstructorFunction.Invoke()
		Using suppressor = If(suppressionRetriever?.Invoke(instantiatedList), Nothing)
			If ShouldLateLoadObject(owningObject, ListPropertyDescriptor) Then
				If sqlConn Is Nothing Then
					Using conn = connectivity.GetSqlConnection()
						conn.Open()
						instantiatedList.AddRange(loadingFunction.Invoke(conn, sqlTrans, cancellationToken))
					End Using
				Else
					instantiatedList.AddRange(loadingFunction.Invoke(sqlConn, sqlTrans, cancellationToken))
				End If
			End If
		End Using

		' Checking the cancellation token
		If cancellationToken <> Nothing AndAlso cancellationToken.IsCancellationRequested Then
			Return False
		End If

		Return Interlocked.CompareExchange(ListToInstantiate, instantiatedList, Nothing) Is Nothing
	End Function
#End Region

#Region " Persisted Lists "
	Public Function EnsurePersistedListIsLateLoaded(Of TObjectBeingLoaded As BusinessEntityBase,
																TListType As {New, PersistedList(Of TObjectBeingLoaded)})(
		owningObject As BusinessEntityBase, loadingFunction As Func(Of SqlConnection, SqlTransaction,
		CancellationToken, IEnumerable(Of TObjectBeingLoaded)), ByRef ListToInstantiate As TListType,
		ListPropertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection,
		Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing,
		Optional cancellationToken As CancellationToken = Nothing,
		Optional suppressionRetriever As Func(Of TListType, Suppressor) = Nothing) As Boolean


		Return EnsurePersistedListIsLateLoaded(Of TObjectBeingLoaded, TListType)(owningObject, loadingFunction,
																																						ListToInstantiate, Function() New TListType,
																																						ListPropertyDescriptor, connectivity, sqlConn, sqlTrans, cancellationToken, suppressionRetriever)
	End Function
	Public Function EnsurePersistedListIsLateLoaded(Of TObjectBeingLoaded As BusinessEntityBase)(
																owningObject As BusinessEntityBase, loadingFunction As Func(Of SqlConnection, SqlTransaction,
																CancellationToken, IEnumerable(Of TObjectBeingLoaded)), ByRef ListToInstantiate As PersistedList(Of TObjectBeingLoaded),
																ListPropertyDescriptor As BusinessEntityPropertyDescriptor, connectivity As ConnectivitySqlConnection,
																Optional sqlConn As SqlConnection = Nothing, Optional sqlTrans As SqlTransaction = Nothing,
																Optional cancellationToken As CancellationToken = Nothing,
																Optional suppressionRetriever As Func(Of PersistedList(Of TObjectBeingLoaded), Suppressor) = Nothing) As Boolean


		Return EnsurePersistedListIsLateLoaded(Of TObjectBeingLoaded, PersistedList(Of TObjectBeingLoaded))(owningObject, loadingFunction,
																																						ListToInstantiate, Function() PersistedList(Of TObjectBeingLoaded).CreateSimple(),
																																						ListPropertyDescriptor, connectivity, sqlConn, sqlTrans, cancellationToken, suppressionRetriever)
	End Function

	''' <typeparam name="TListType">Potentially a sub type of PersistedList</typeparam>
	Public Function EnsurePersistedListIsLateLoaded(Of TObjectBeingLoaded As BusinessEntityBase, TListType As PersistedList(
																Of TObjectBeingLoaded))(
																owningObject As BusinessEntityBase, loadingFunction As Func(Of SqlConnection, SqlTransaction,
																CancellationToken, IEnumerable(Of TObjectBeingLoaded)), ByRef ListToInstantiate As TListType,
																ListConstructorFunction As Func(Of TListType), ListPropertyDescriptor As BusinessEntityPropertyDescriptor,
																connectivity As ConnectivitySqlConnection, Optional sqlConn As SqlConnection = Nothing,
																Optional sqlTrans As SqlTransaction = Nothing, Optional cancellationToken As CancellationToken = Nothing,
																Optional suppressionRetriever As Func(Of TListType, Suppressor) = Nothing) As Boolean

		If ListToInstantiate IsNot Nothing Then
			Return False
		End If

		Dim instantiatedList As TListType = ListConstructorFunction.Invoke()
		Dim suppressor As Suppressor
		If ShouldLateLoadObject(owningObject, ListPropertyDescriptor) Then

			suppressor = If(suppressionRetriever?.Invoke(instantiatedList), Nothing)
			Using suppressor
				If sqlConn Is Nothing Then
					Using conn = connectivity.GetSqlConnection()
						conn.Open()
						instantiatedList.AddRange(loadingFunction.Invoke(conn, sqlTrans, cancellationToken))
					End Using
				Else
					instantiatedList.AddRange(loadingFunction.Invoke(sqlConn, sqlTrans, cancellationToken))
				End If
			End Using
		End If


		' Checking the cancellation token
		If cancellationToken <> Nothing AndAlso cancellationToken.IsCancellationRequested Then
			Return False
		End If

		Return Interlocked.CompareExchange(ListToInstantiate, instantiatedList, Nothing) Is Nothing
	End Function

#End Region

	Private Function ShouldLateLoadObject(owningObject As BusinessEntityBase, propertyDescriptor As BusinessEntityPropertyDescriptor) As Boolean
		'PropertyDescriptors because if the property is emtpy in the dataset (i.e. no child rows),
		'but in the business object it has a value, that means that it was programmatically provided by a calling layer,
		'so this object must not be null nor empty (even when mark for delete, user selects upon object deletion)
		Return Not owningObject.IsLoading And owningObject.PersistenceState <> IPersistenceState.PersistenceStateEnum.Created And
					 owningObject.IsPropertyPersisted(propertyDescriptor)
	End Function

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
