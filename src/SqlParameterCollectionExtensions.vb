' All AddDescriptor overloads end in the first one. The two expression overloads turn a
' property-selecting lambda into a BusinessEntityPropertyDescriptor through GetPropertyDescriptor.
' The descriptor overload then builds the parameter with DataHelperModule.CreateNewSqlParameter,
' passing Nothing for its other two arguments, adds it to the collection and returns it so the
' caller can keep setting it up.
Imports System.Data.SqlClient
Imports System.Linq.Expressions
Imports System.Runtime.CompilerServices

Imports FenvoRix

<HideModuleName()>
Public Module SqlParameterCollectionExtensions

    <Extension()>
    Public Function AddDescriptor(parameterCollection As SqlParameterCollection, _
                                  propertyDescriptor As BusinessEntityPropertyDescriptor) As SqlParameter

        ' Create the parameter.
        Dim parameter As SqlParameter = DataHelperModule.CreateNewSqlParameter(propertyDescriptor, Nothing, Nothing)

        ' Add the parameter to the parameter collection.
        parameterCollection.Add(parameter)

        ' Return the added parameter.
        Return parameter

    End Function

    <Extension()>
    Public Function AddDescriptor(Of TProperty)(parameterCollection As SqlParameterCollection, _
                                                expression As Expression(Of Func(Of TProperty))) As SqlParameter

        ' Takes a parameterless lambda, such as Function() item.Name, while the overload below
        ' takes one that receives a TClass instance, such as Function(e) e.Name.
        Return parameterCollection.AddDescriptor(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(expression))

    End Function

    <Extension()>
    Public Function AddDescriptor(Of TClass As BusinessEntityBase, _
                                  TProperty)(parameterCollection As SqlParameterCollection, _
                                             expression As Expression(Of Func(Of TClass, TProperty))) As SqlParameter

        Return parameterCollection.AddDescriptor(BusinessEntityPropertyDescriptor.GetPropertyDescriptor(expression))

    End Function


End Module
