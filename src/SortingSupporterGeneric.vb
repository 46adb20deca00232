Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Reflection
Imports System.Threading

Public Class SortingSupporter(Of T)
    Inherits SortingSupporter

#Region " Inner Classes "

    Private MustInherit Class SortItemGeneric
        Inherits SortingSupporter.SortItem

        ''' <summary>
        ''' Static in a class nested in SortingSupporter(Of T), so each closed type T has its
        ''' own cache.
        ''' </summary>
        Private Shared s_compiledOrderByPropertyDescCache As ConcurrentDictionary(Of String, Func(Of IEnumerable(Of T), IEnumerable(Of T)))

        Protected Sub New(sortDirection As System.ComponentModel.ListSortDirection)
            MyBase.New(sortDirection)
        End Sub

        Public Function GetOrderByMethod() As Func(Of IEnumerable(Of T), IEnumerable(Of T))
            ' A SortStringItem whose name matches no property of T ends here. The error
            ' appears on the first ApplySort, not at Create.
            If GetPropertyDescriptor() Is Nothing Then
                Throw New NullReferenceException("Retrieved Property Descriptor must have a value.")
            End If

            Return CalculateOrderByMethod(GetPropertyDescriptor(), SortDirection)
        End Function

        ''' <summary>
        ''' Helper method for lowering the amount of used reflection
        ''' </summary>
        ''' <param name="prop"></param>
        ''' <param name="direction"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function CalculateOrderByMethod(ByVal prop As PropertyDescriptor, ByVal direction As ListSortDirection) _
                As Func(Of IEnumerable(Of T), IEnumerable(Of T))

            'this method and dictionary adds caching and minimizes multiple compilation for the same
            'output Lambda, to avoid it - save resulting function in cache var according to combination of
            'T's Guid-ID, propertyName and sort direction - basically these three vars should give unique function
            If s_compiledOrderByPropertyDescCache Is Nothing Then
                ' Creates the cache lazily. Only the first thread's dictionary is kept, and a
                ' dictionary built by a losing thread is discarded.
                Interlocked.CompareExchange(s_compiledOrderByPropertyDescCache, New ConcurrentDictionary(Of String, Func(Of IEnumerable(Of T), IEnumerable(Of T))), Nothing)
            End If

            ' GetOrAdd may run the factory more than once under contention, but only one
            ' compiled delegate is stored. The key uses only the name and direction, so the
            ' first descriptor compiled for a given name serves all later ones with that name.
            Return s_compiledOrderByPropertyDescCache.GetOrAdd(GetCacheKey(prop, direction), Function(ck As String) CreateOrderByMethod(prop, direction))

        End Function

        ''' <summary>
        '''     Heavy reflection OrderBy method for sorting an IEnumerable second attempt, utilizing runtime compilation with
        '''     linq expression trees
        ''' </summary>
        ''' <param name="prop"></param>
        ''' <param name="direction"></param>
        ''' <remarks></remarks>
        Private Shared Function CreateOrderByMethod(ByVal prop As PropertyDescriptor, ByVal direction As ListSortDirection) _
                As Func(Of IEnumerable(Of T), IEnumerable(Of T))

            'define param for lambda
            Dim parameter As ParameterExpression = Expression.Parameter(GetType(T))
            ' When T.GetProperty finds nothing by that name, the value is read through the
            ' descriptor's GetValue, which returns Object. It is then converted to
            ' PropertyType so the key type matches the generic OrderBy signature.
            Dim expr As Expression = Nothing
            ' if this property is inherited from base object, we must use the prop descriptor, because T.GetProperty
            ' would fail from binding flag filtration
            If GetType(T).GetProperty(prop.Name) Is Nothing Then
                'use TypeDescriptor based detection, since the property probably belongs to base type, which was not
                'detected by generic reflection alone - which in this case would fail due to internal 'GetProperty(filterflags)' logic
                expr = Expression.Convert(Expression.Call(Expression.Constant(prop), "GetValue", Nothing, parameter), prop.PropertyType)
            Else
                'this metods below is used if property is defined directly in T
                'use regular reflection - after all for those in class T the there is far lower overhead as they belong and are found easier
                'obviously, a better way is to use ByRef parameters and assign results to them instead of creating dynamic lambda expression etc.
                'but this was simplest unless we introduced additional wrappers for the IEnumerable source
                'property defn of type to variable
                expr = Expression.Property(parameter, prop.Name)
            End If

            ' get OrderBy(Descending) method name
            Dim orderBy = GetOrderByMethodName(direction)
            'use runtime reflection - it is heavy on reflection and finding the proper method - thus we try and
            'cache the result which is basically good since results are identical if type T and prop descriptor
            'are the same
            Dim orderByMethod = (From methodItem In GetType(Enumerable).GetMethods Where methodItem.Name = orderBy AndAlso
                                 methodItem.GetParameters().Length = 2).Single().MakeGenericMethod(New Type() {GetType(T), prop.PropertyType})
            'define the lambda call
            Dim qLambda = Expression.Parameter(GetType(IEnumerable(Of T)))
            ' The key selector is typed as a function from T to PropertyType, matching the
            ' generic arguments passed to MakeGenericMethod. Only the two-parameter OrderBy
            ' overload, without a comparer, is matched, and Single throws unless exactly one
            ' matches.
            Dim lambda = Expression.Lambda(expr, parameter)
            'create runtime/dynamic Expression to be compiled (which resolves to IEnumerable(Of T))
            Dim resultExp = Expression.Call(orderByMethod, qLambda, lambda)
            ' The resulting delegate is equivalent to src => Enumerable.OrderBy(src, x =>
            ' x.Prop), or OrderByDescending for that direction.
            Dim final = Expression.Lambda(Of Func(Of IEnumerable(Of T), IEnumerable(Of T)))(resultExp, New ParameterExpression() {qLambda})

            ' Compilation is the costly step that the cache above keeps to once per key.
            Return final.Compile()
        End Function

        Private Shared Function GetCacheKey(ByVal prop As PropertyDescriptor, ByVal direction As ListSortDirection) As String
            ' Example key: T's GUID text followed by "Age" and "OrderByDescending".
            Return GetType(T).GUID.ToString() + prop.Name + GetOrderByMethodName(direction)
        End Function

        Private Shared Function GetOrderByMethodName(ByVal direction As ListSortDirection) As String
            ' Any value other than Ascending sorts descending.
            Return If(direction <> ListSortDirection.Ascending, "OrderByDescending", "OrderBy")
        End Function

    End Class

    Private Class SortPropertyItem
        Inherits SortItemGeneric

        Private m_PropertyDescriptor As PropertyDescriptor

        Public Sub New(propertyDescriptor As PropertyDescriptor, sortDirection As ListSortDirection)
            MyBase.New(sortDirection)
            m_PropertyDescriptor = propertyDescriptor
        End Sub

        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor
            Get
                Return m_PropertyDescriptor
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyName As String
            Get
                Return m_PropertyDescriptor.Name
            End Get
        End Property

        Public Overrides Function GetPropertyDescriptor() As PropertyDescriptor
            Return m_PropertyDescriptor
        End Function

    End Class

    Private Class SortStringItem
        Inherits SortItemGeneric

        Private m_PropertyName As String

        Public Sub New(propertyName As String, sortDirection As ListSortDirection)
            MyBase.New(sortDirection)
            m_PropertyName = propertyName
        End Sub

        Public Overrides ReadOnly Property PropertyName As String
            Get
                Return m_PropertyName
            End Get
        End Property

        Public Overrides Function GetPropertyDescriptor() As PropertyDescriptor
            ' Case-insensitive lookup, resolved again on every call rather than stored.
            Return TypeDescriptor.GetProperties(GetType(T)).Find(PropertyName, True)
        End Function
    End Class

#End Region 'Inner Classes

    Private m_SortOrderItems As List(Of SortItemGeneric)


#Region " Constructors "

    ''' <summary>
    ''' Private, so instances are only built through the Create overloads.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        m_SortOrderItems = New List(Of SortItemGeneric)()

    End Sub


#End Region 'Constructors

#Region " Properties "

    Public Overrides ReadOnly Property SortOrderItems() As IEnumerable(Of SortItem)
        Get
            ' Returns a read-only copy, so callers cannot change the sort list.
            Return m_SortOrderItems.ToList.AsReadOnly()
        End Get
    End Property

#End Region 'Properties

#Region " Public Shared Methods "

    Public Shared Function ApplySort(sourceItems As IEnumerable(Of T), sortingObject As SortingSupporter(Of T)) As IEnumerable(Of T)

        ' The source is copied here, so later changes to sourceItems do not show in the
        ' result. The OrderBy chain built below is still lazy and sorts again each time the
        ' result is enumerated.
        Dim tmp As IEnumerable(Of T) = sourceItems.ToList().AsEnumerable()

        Dim tmpSortOrders As List(Of SortItemGeneric) = sortingObject.m_SortOrderItems.ToList()
        ' Reversed so the first sort item is applied last. Enumerable.OrderBy is stable, so
        ' earlier passes survive as tie-breakers. For example, items (Name, Ascending) then
        ' (Age, Descending) sort by Age descending first, then by Name, giving Name as primary
        ' and Age as secondary. With no sort items, the copied list is returned unsorted.
        tmpSortOrders.Reverse()
        tmpSortOrders.ForEach(Sub(so) tmp = so.GetOrderByMethod().Invoke(tmp)
                              )

        Return tmp

    End Function

    Private Shared Function Create() As SortingSupporter(Of T)
        Return New SortingSupporter(Of T)()
    End Function

    ''' <summary>
    ''' Tuple order sets priority: the first tuple is the primary key.
    ''' </summary>
    Public Shared Function Create(ParamArray sortValues() As (propertyDescriptor As PropertyDescriptor, sortDirection As ComponentModel.ListSortDirection)) As SortingSupporter(Of T)
        Dim result As SortingSupporter(Of T) = [Create]()

        sortValues.ToList().ForEach(Sub(sv) result.AddSortItem(sv.propertyDescriptor, sv.sortDirection))

        Return result
    End Function

    ''' <summary>
    '''     Create sorting data from tuple data for each desired property and direction
    ''' </summary>
    ''' <param name="sortValues"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Create(ParamArray sortValues() As (propertyName As String, sortDirection As ComponentModel.ListSortDirection)) _
        As SortingSupporter(Of T)

        Dim result As SortingSupporter(Of T) = [Create]()

        sortValues.ToList().ForEach(Sub(sv) result.AddSortItem(sv.propertyName, sv.sortDirection))

        Return result
    End Function

    ''' <summary>
    '''     Create simplified sorting object based on propertyDescriptor, using default or provided sorting direction
    ''' </summary>
    ''' <param name="propertyDescriptor"></param>
    ''' <param name="direction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Create(propertyDescriptor As PropertyDescriptor, Optional direction As ListSortDirection = ListSortDirection.Ascending) _
        As SortingSupporter(Of T)
        Dim result As SortingSupporter(Of T) = [Create]()

        result.AddSortItem(propertyDescriptor, direction)
        Return result
    End Function

    ''' <summary>
    '''     Create simplified sorting object based on propertyName, using default or provided sorting direction
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <param name="direction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Create(propertyName As String, Optional direction As ListSortDirection = ListSortDirection.Ascending) _
        As SortingSupporter(Of T)
        Dim result As SortingSupporter(Of T) = [Create]()

        result.AddSortItem(propertyName, direction)
        Return result
    End Function

#End Region 'Public Shared Methods

#Region " Private Methods "

    Private Sub AddSortItem(propertyName As String, Optional direction As ListSortDirection = ListSortDirection.Ascending)
        m_SortOrderItems.Add(New SortStringItem(propertyName, direction))
    End Sub

    Private Sub AddSortItem(propertyDescrptor As PropertyDescriptor, Optional direction As ListSortDirection = ListSortDirection.Ascending)
        m_SortOrderItems.Add(New SortPropertyItem(propertyDescrptor, direction))
    End Sub

#End Region 'Private Methods

End Class
