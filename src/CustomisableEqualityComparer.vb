''' <summary>
''' Lets callers plug delegates into a standard EqualityComparer(Of T), so collections and LINQ can
''' compare and hash T by their own rules. Equals tries EqualsFunction first, then
''' ValueEqualsFunction, then the default comparer for T. GetHashCode uses GetHashCodeFunction or
''' falls back to the default. The setters keep the two equality delegates mutually exclusive, while
''' the hash delegate is set on its own.
''' </summary>
Public Class CustomisableEqualityComparer(Of T)
    Inherits EqualityComparer(Of T)
    Private m_EqualsFunction As Func(Of T, T, Boolean)
    Private m_ValueEqualsFunction As Func(Of T, T, Boolean)

    Public Property EqualsFunction As Func(Of T, T, Boolean)
        <DebuggerStepThrough()>
        Get
            Return m_EqualsFunction
        End Get
        <DebuggerStepThrough()>
        Set(value As Func(Of T, T, Boolean))
            ' The check looks only at the other delegate, not at value, so even assigning Nothing
            ' here throws while ValueEqualsFunction is set; to switch modes, clear the other
            ' property first.
            If Not m_ValueEqualsFunction Is Nothing Then
                Throw New InvalidOperationException("CustomisableEqualityComparer(of " + GetType(T).Name + ") cannot be used with both EqualsFunction and ValueEqualsFunction properties set. Use one or the other but not both properties.")
            Else
                m_EqualsFunction = value
            End If

        End Set
    End Property

    Public Property ValueEqualsFunction As Func(Of T, T, Boolean)
        <DebuggerStepThrough()>
        Get
            Return m_ValueEqualsFunction
        End Get
        <DebuggerStepThrough()>
        Set(value As Func(Of T, T, Boolean))
            If Not m_EqualsFunction Is Nothing Then
                Throw New InvalidOperationException("CustomisableEqualityComparer(of " + GetType(T).Name + ") cannot be used with both EqualsFunction and ValueEqualsFunction properties set. Use one or the other but not both properties.")
            Else
                m_ValueEqualsFunction = value
            End If
        End Set
    End Property

    Private _GetHashCodeFunction As Func(Of T, Integer)
    Public Property GetHashCodeFunction As Func(Of T, Integer)
        Get
            Return _GetHashCodeFunction
        End Get
        Set(value As Func(Of T, Integer))
            _GetHashCodeFunction = value
        End Set
    End Property

    Public Overloads Overrides Function Equals(x As T, y As T) As Boolean
        If Not EqualsFunction Is Nothing Then
            Return EqualsFunction(x, y)
        ElseIf Not ValueEqualsFunction Is Nothing Then
            ' The same reference, including both arguments being Nothing, counts as equal, and
            ' exactly one Nothing counts as unequal, so ValueEqualsFunction only ever receives two
            ' non-null arguments, unlike EqualsFunction.
            If ReferenceEquals(x, y) Then
                Return True
            ElseIf x Is Nothing OrElse y Is Nothing Then
                Return False
            Else
                Return ValueEqualsFunction(x, y)
            End If
        Else
            Return EqualityComparer(Of T).Default.Equals(x, y)
        End If
    End Function

    Public Overrides Function GetHashCode(obj As T) As Integer
        ' A custom hash should agree with the chosen equality, because hashed collections only
        ' call Equals on items whose hashes match.
        If Not GetHashCodeFunction Is Nothing Then
            Return GetHashCodeFunction(obj)
        Else
            Return EqualityComparer(Of T).Default.GetHashCode(obj)
        End If
    End Function

End Class
