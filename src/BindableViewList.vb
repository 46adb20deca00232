''' <summary>
''' Filtered view of a source list. Inserts and removes made through the view are passed on to
''' the source unless a refresh is rebuilding the view.
''' </summary>
Public Class BindableViewList(Of TType, TList As IList(Of TType)) : Inherits CsBindingList(Of TType)

    Public Sub New(ByVal sourceCollection As TList,
                   Optional ByVal isReadOnly As Boolean = False)
        MyBase.New()
        _IsReadOnly = isReadOnly
        _SourceCollection = sourceCollection
        Refresh()
    End Sub

    Public ReadOnly Property SourceCollection() As TList
        Get
            Return _SourceCollection
        End Get
    End Property

    Public Property ItemFilterFunction() As Func(Of TType, Boolean)
        Get
            ' With no filter set, every item is shown.
            If m_ItemFilterFunction Is Nothing Then
                Return Function(sp As TType) True
            Else
                Return m_ItemFilterFunction
            End If
        End Get
        Set(ByVal value As Func(Of TType, Boolean))
            ' Assigning an equal delegate does not re-filter; call Refresh to re-apply an
            ' unchanged filter.
            If Not Object.Equals(m_ItemFilterFunction, value) Then
                m_ItemFilterFunction = value
                Refresh()
            End If
        End Set
    End Property

    Protected m_ItemFilterFunction As Func(Of TType, Boolean)

    Public ReadOnly Property IsFiltered() As Boolean
        Get
            ' Compares counts only, so a filter that hides nothing reports False.
            Return Me.Count <> SourceCollection.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean
        Get
            Return _IsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Causes the data in the View to be re-filtered based on the current value of  ItemFilterFunction. 
    ''' </summary>
    Public Sub Refresh()

        ' Raised after the suppressors are disposed, so bound consumers get one Reset instead
        ' of a change per item. An override that returns False skips the Reset.
        If RefreshList_Internal() Then
            OnListChanged(New System.ComponentModel.ListChangedEventArgs(System.ComponentModel.ListChangedType.Reset, -1))
        End If

    End Sub

    ''' <summary>
    ''' Gets the <see cref="Suppressor" /> for the <c>RaiseListChangedEvents</c>. While this suppressor is not
    ''' disposed, no changes to the source collection or to this list will trigger consumers bound to this list. Please make sure to include <c>RaiseListChangedEvents</c> in a USING block
    ''' to ensure that the individual suppressions of are removed at the end of the using block.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetRaiseListChangedEventsSuppressor() As Suppressor
        Return RaiseListChangedEventsSuppressor.GetSuppressor()
    End Function

#Region "Source List Item Events"


    ''' <summary>
    ''' Occurs when an Item is added to the <c>SourceCollection</c> but isn't appearing in this view since it
    ''' doesn't match the current filter function.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event AddedItemNotDisplayed As EventHandler(Of AddedItemNotDisplayedEventArgs(Of TType))


    ''' <summary>
    ''' Occurs when an Item is added to the <c>SourceCollection</c>.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SourceListItemInserted As EventHandler(Of SourceListItemInserted(Of TType))

    ''' <summary>
    ''' Occurs when an Item is removed from the <c>SourceCollection</c>.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SourceListItemRemoved As EventHandler(Of SourceListItemRemoved(Of TType))

    Protected Overridable Sub OnAddedItemNotDisplayed(ByVal addedItem As TType)
        If AddedItemNotDisplayedEvent IsNot Nothing Then
            RaiseEvent AddedItemNotDisplayed(Me, New AddedItemNotDisplayedEventArgs(Of TType)(addedItem))
        End If
    End Sub

    Protected Overridable Sub OnSourceListItemInserted(ByVal index As Integer, ByVal insertedItem As TType)
        If SourceListItemInsertedEvent IsNot Nothing Then
            RaiseEvent SourceListItemInserted(Me, New SourceListItemInserted(Of TType)(index, insertedItem))
        End If
    End Sub

    Protected Overridable Sub OnSourceListItemRemoved(ByVal removedItem As TType)
        If SourceListItemRemovedEvent IsNot Nothing Then
            RaiseEvent SourceListItemRemoved(Me, New SourceListItemRemoved(Of TType)(removedItem))
        End If
    End Sub

#End Region 'Source List Item Events

#Region "Refresh Utilities"

    ''' <summary>
    ''' Refreshes the contents of this List from the contents of the <c>SourceCollection</c>.
    ''' </summary>
    ''' <returns></returns>
    Protected Overridable Function RefreshList_Internal() As Boolean
        ' Turns off list-change events while the view is rebuilt.
        Using GetRaiseListChangedEventsSuppressor()
            ' While this is suppressed, InsertItem and RemoveItem change only this view.
            ' Without it, Clear would remove every item from the source.
            Using SourceListUpdateSuppressor.GetSuppressor()
                Me.Clear()
                Me.AddRange(SourceCollection.Where(Function(x) ItemFilterFunction.Invoke(x)))
                ReSort()
            End Using
        End Using
        Return True
    End Function

    Private m_RaiseListChangeEvents As Boolean

    Private ReadOnly Property RaiseListChangedEventsSuppressor As SuppressorGenerator =
                New SuppressorGenerator(Sub()
                                            ' Saves the prior setting so release restores it
                                            ' instead of forcing True.
                                            m_RaiseListChangeEvents = RaiseListChangedEvents
                                            RaiseListChangedEvents = False
                                        End Sub,
                                        Sub()
                                            RaiseListChangedEvents = m_RaiseListChangeEvents
                                        End Sub)

    ''' <summary>
    ''' Has no actions; only its suppressed state is read.
    ''' </summary>
    Private ReadOnly Property SourceListUpdateSuppressor As SuppressorGenerator = New SuppressorGenerator(Nothing, Nothing)

    ''' <summary>
    ''' Adds an item to the <c>SourceCollection</c>.
    ''' </summary>
    ''' <param name="item">The object to be added to this list and the <c>SourceCollection</c>.</param>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TType)
        If Not SourceListUpdateSuppressor.IsSuppressed() Then
            ' Fails before either list is changed.
            If IsReadOnly Then ThrowReadOnlyException()
            Dim passesFilter As Boolean = ItemFilterFunction.Invoke(item)
            ' The view's index maps to the source position of the view item there, or the source's end.
            Dim sourceIndex As Integer = If(index < Me.Count, SourceCollection.IndexOf(Me(index)), SourceCollection.Count)
            If passesFilter Then MyBase.InsertItem(index, item)
            ' The item goes into the source even when the filter hides it;
            ' AddedItemNotDisplayed then reports it.
            SourceCollection.Insert(sourceIndex, item)
            OnSourceListItemInserted(sourceIndex, item)
            If Not passesFilter Then OnAddedItemNotDisplayed(item)
        Else
            MyBase.InsertItem(index, item)
        End If
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        ' Read before removal, since the index refers to this view, not the source.
        Dim removedItem As TType = MyBase.Item(index)
        If IsReadOnly AndAlso Not SourceListUpdateSuppressor.IsSuppressed() Then ThrowReadOnlyException()
        MyBase.RemoveItem(index)

        If Not SourceListUpdateSuppressor.IsSuppressed() Then
            ' Raised only when the source held the item.
            If SourceCollection.Remove(removedItem) Then
                OnSourceListItemRemoved(removedItem)
            End If
        End If
    End Sub


    Private Sub ThrowReadOnlyException()
        Throw New System.Data.ReadOnlyException(
                "BindableViewList is read-only; please call  ""Refresh"" to refresh the contents of the list instead.")
    End Sub

    Private ReadOnly _IsReadOnly As Boolean

#End Region 'Refresh Utilities

    ''' <summary>
    ''' The source collection this view is based on.
    ''' </summary>
    Protected _SourceCollection As TList
End Class
