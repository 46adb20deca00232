' Builds a DynamicEntityBindingList from a sequence, adding the items in one bulk AddRange while
' ListChanged notifications are switched off.
Imports System.Collections.Generic

<HideModuleName()>
Public Module EnumerableOfTDynamicEntityExtensions

	<System.Runtime.CompilerServices.Extension()> _
		Public Function ToDynamicEntityBindingList(Of TDynamicEntity As DynamicEntity)(thisEnumerable As IEnumerable(Of TDynamicEntity)) As DynamicEntityBindingList(Of TDynamicEntity)

		Dim thisDynamicEntityBindingList As New DynamicEntityBindingList(Of TDynamicEntity)
		Dim previousRaiseListChangedEventsValue As Boolean = thisDynamicEntityBindingList.RaiseListChangedEvents
		' The earlier setting is saved and later restored rather than forced to True, so no
		' ListChanged fires for the added items.
		thisDynamicEntityBindingList.RaiseListChangedEvents = False

		thisDynamicEntityBindingList.AddRange(thisEnumerable)

		thisDynamicEntityBindingList.RaiseListChangedEvents = previousRaiseListChangedEventsValue

		Return (thisDynamicEntityBindingList)

	End Function

End Module
