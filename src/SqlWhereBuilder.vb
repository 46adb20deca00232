' Builds a SQL WHERE clause and its SqlParameter list from trees of condition nodes. Callers make
' exactly one Where call and then chain AndWhere or OrWhere. Each of these wraps its node in a new
' group node and records it with its joining keyword. Nodes grow through their own And and Or
' methods, which add children and return the same node for chaining. Parse walks the top-level
' list and each tree in insertion order to produce text. GetWhereParameters collects the
' parameters made by comparison nodes, plus any added directly.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports System.Text

Public Class SqlWhereBuilder

#Region "Components"

    ''' <summary>
    ''' A node holds either its own condition text or a list of children. Each child is keyed by
    ''' "AND", by "OR", or by an empty key when it comes first. When there are children, Parse
    ''' writes the condition and the children inside one pair of parentheses.
    ''' </summary>
    Public Class SqlWhereComponent
        ''' <summary>
        ''' Children are kept in insertion order, and Parse writes them in that order. The key is
        ''' written before the child's text.
        ''' </summary>
        Private m_SubComponents As New List(Of KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent))
        Private m_Condition As String
        ''' <summary>
        ''' Set only by the column/operator/value constructor. Nothing for raw-text, null-test and
        ''' group nodes.
        ''' </summary>
        Private m_Parameter As SqlClient.SqlParameter
        ''' <summary>
        ''' Passed to each child that the And or Or overloads create, so the whole tree refers to
        ''' the same builder.
        ''' </summary>
        Private m_ParentWhereBuilder As SqlWhereBuilder

        Protected Sub New(parentWhereBuilder As SqlWhereBuilder)
            m_ParentWhereBuilder = parentWhereBuilder
        End Sub

        ''' <summary>
        ''' The text is used as written and carries no parameter. Any value it names must be
        ''' supplied through the builder's AddParameter.
        ''' </summary>
        Public Sub New(condition As String, ByVal parentWhereBuilder As SqlWhereBuilder)
            Me.New(parentWhereBuilder)
            m_Condition = condition
        End Sub

        ''' <summary>
        ''' Puts the column's database name in square brackets before delegating.
        ''' </summary>
        Public Sub New(column As BusinessEntityPropertyDescriptor, ByVal [operator] As Op, fieldValue As Object, parentWhereBuilder As SqlWhereBuilder)
            Me.New("[" & column.DatabaseColumnName & "]", [operator], fieldValue, parentWhereBuilder)
        End Sub

        Public Sub New(columnName As String, ByVal [operator] As Op, fieldValue As Object, parentWhereBuilder As SqlWhereBuilder)
            Dim randomParameterName As String = StringExtensions.AppendUniqueSuffix("@p")
            m_Condition = columnName & ParseOperator([operator]) & " " & randomParameterName
            m_ParentWhereBuilder = parentWhereBuilder
            m_Parameter = New SqlClient.SqlParameter(randomParameterName, fieldValue)
        End Sub

        Public Sub New(column As BusinessEntityPropertyDescriptor, nullOperator As NullOp, parentWhereBuilder As SqlWhereBuilder)
            Me.New("[" & column.DatabaseColumnName & "]", nullOperator, parentWhereBuilder)
        End Sub

        ''' <summary>
        ''' Null tests take no value, so no parameter is created.
        ''' </summary>
        Public Sub New(columnName As String, nullOperator As NullOp, parentWhereBuilder As SqlWhereBuilder)
            m_Condition = columnName & ParseNullOperator(nullOperator)
            m_ParentWhereBuilder = parentWhereBuilder
        End Sub

        ''' <summary>
        ''' The wrapped node becomes the only child, with an empty key, so no keyword comes before
        ''' it. Because there is a child, Parse adds parentheses. m_Condition stays Nothing, and
        ''' StringBuilder appends nothing for it.
        ''' </summary>
        Public Sub New(whereComponent As SqlWhereComponent, parentWhereBuilder As SqlWhereBuilder)
            m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent)(String.Empty, whereComponent))
            m_ParentWhereBuilder = parentWhereBuilder
        End Sub

        ''' <summary>
        ''' All And/Or overloads return Me, not the new child, so chained calls add siblings to one
        ''' node. A group g around "x" with g.And("a").Or("b") renders as "(x AND a OR b)", and SQL
        ''' precedence orders the AND and OR.
        ''' </summary>
        Public Function [And](condition As String) As SqlWhereComponent
            m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent)("AND", New SqlWhereBuilder.SqlWhereComponent(condition, m_ParentWhereBuilder)))
            Return Me
        End Function

        Public Function [And](column As BusinessEntityPropertyDescriptor, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
            m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent)("AND", New SqlWhereBuilder.SqlWhereComponent(column, [operator], fieldValue, m_ParentWhereBuilder)))
            Return Me
        End Function

        Public Function [And](column As BusinessEntityPropertyDescriptor, nullOperator As NullOp) As SqlWhereComponent
            m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent)("AND", New SqlWhereBuilder.SqlWhereComponent(column, nullOperator, m_ParentWhereBuilder)))
            Return Me
        End Function

        ''' <summary>
        ''' Passing a node built by Group keeps that node's own parentheses. This is how nested
        ''' precedence is expressed.
        ''' </summary>
        Public Function [And](whereComponent As SqlWhereComponent) As SqlWhereComponent
            m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent)("AND", whereComponent))
            Return Me
        End Function

        Public Function [Or](condition As String) As SqlWhereComponent
            m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent)("OR", New SqlWhereBuilder.SqlWhereComponent(condition, m_ParentWhereBuilder)))
            Return Me
        End Function

        Public Function [Or](column As BusinessEntityPropertyDescriptor, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
            m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent)("OR", New SqlWhereBuilder.SqlWhereComponent(column, [operator], fieldValue, m_ParentWhereBuilder)))
            Return Me
        End Function

        Public Function [Or](column As BusinessEntityPropertyDescriptor, nullOperator As NullOp) As SqlWhereComponent
            m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent)("OR", New SqlWhereBuilder.SqlWhereComponent(column, nullOperator, m_ParentWhereBuilder)))
            Return Me
        End Function

        Public Function [Or](whereComponent As SqlWhereComponent) As SqlWhereComponent
            m_SubComponents.Add(New KeyValuePair(Of String, SqlWhereBuilder.SqlWhereComponent)("OR", whereComponent))
            Return Me
        End Function

        ''' <summary>
        ''' Writes the parentheses only when there are children, so a plain node gives just its
        ''' condition. Each child writes itself recursively, after its key surrounded by spaces.
        ''' </summary>
        Public Sub Parse(whereTextBuilder As StringBuilder)
            If m_SubComponents.Any Then whereTextBuilder.Append("(")
            whereTextBuilder.Append(m_Condition)
            If m_SubComponents.Any Then
                For Each whereComponent As KeyValuePair(Of String, SqlWhereComponent) In m_SubComponents
                    If Not String.IsNullOrEmpty(whereComponent.Key) Then
                        whereTextBuilder.Append(" ").Append(whereComponent.Key).Append(" ")
                    End If
                    whereComponent.Value.Parse(whereTextBuilder)
                Next
                whereTextBuilder.Append(")")
            End If
        End Sub

        Public Function GetParameters() As IEnumerable(Of System.Data.SqlClient.SqlParameter)
            ' Returns this node's own parameter first, then each child's parameters depth-first.
            ' Union drops any parameter object reached twice.
            Return If(m_Parameter Is Nothing, New SqlClient.SqlParameter() {}, New SqlClient.SqlParameter() {m_Parameter}).Union(m_SubComponents.SelectMany(Function(sc) sc.Value.GetParameters()))
        End Function

        ''' <summary>
        ''' Only equality and inequality are mapped.
        ''' </summary>
        Private Function ParseOperator([operator] As Op) As String
            Select Case [operator]
                Case Op.E
                    Return "="
                Case Op.NE
                    Return "!="
                Case Else
                    Throw New ArgumentException("Unhandled operator: " & [operator].ToString, NameOf([operator]))
            End Select
        End Function

        Private Function ParseNullOperator(nullOperator As NullOp) As String
            Select Case nullOperator
                Case NullOp.IsNull
                    Return "IS NULL"
                Case NullOp.IsNotNull
                    Return "IS NOT NULL"
                Case Else
                    Throw New ArgumentException("Unhandled null operator: " & nullOperator.ToString, "operator")
            End Select
        End Function

    End Class

#End Region

#Region "Parsing"

#Region "Public Methods"

    ''' <summary>
    ''' Pairs a top-level group with the keyword that joins it to the entry before it. The keyword
    ''' is Nothing for the first entry.
    ''' </summary>
    Private Class SqlWhereComponentAndOperand
        Public Property SqlWhereComponent As SqlWhereBuilder.SqlWhereComponent
        Public Property Operand As String
    End Class

    ''' <summary>
    ''' Entries are rendered in insertion order by Parse.
    ''' </summary>
    Private m_WhereConditions As New List(Of SqlWhereComponentAndOperand)
    Private m_ParameterIndex As Integer
    ''' <summary>
    ''' Parameters for raw-text conditions, added through AddParameter or AddParameters. They are
    ''' returned after the condition parameters.
    ''' </summary>
    Private m_AdditionalParameters As New List(Of SqlParameter)

    Public Function AndWhere(condition As String) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent(condition, Me), "AND")
    End Function

    Public Function AndWhere(column As BusinessEntityPropertyDescriptor, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent("[" & column.DatabaseColumnName & "]", [operator], fieldValue, Me), "AND")
    End Function

    Public Function AndWhere(columnName As String, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent(columnName, [operator], fieldValue, Me), "AND")
    End Function

    Public Function AndWhere(column As BusinessEntityPropertyDescriptor, nullOperator As NullOp) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent(column, nullOperator, Me), "AND")
    End Function

    Public Function AndWhere(whereComponent As SqlWhereComponent) As SqlWhereComponent
        Return Where(whereComponent, "AND")
    End Function

    Public Function OrWhere(condition As String) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent(condition, Me), "OR")
    End Function

    Public Function OrWhere(column As BusinessEntityPropertyDescriptor, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent("[" & column.DatabaseColumnName & "]", [operator], fieldValue, Me), "OR")
    End Function

    Public Function OrWhere(columnName As String, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent(columnName, [operator], fieldValue, Me), "OR")
    End Function

    Public Function OrWhere(column As BusinessEntityPropertyDescriptor, nullOperator As NullOp) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent(column, nullOperator, Me), "OR")
    End Function

    Public Function OrWhere(whereComponent As SqlWhereComponent) As SqlWhereComponent
        Return Where(whereComponent, "OR")
    End Function

    Public Function Where(condition As String) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent(condition, Me), Nothing)
    End Function

    Public Function Where(column As BusinessEntityPropertyDescriptor, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent("[" & column.DatabaseColumnName & "]", [operator], fieldValue, Me), Nothing)
    End Function

    Public Function Where(columnName As String, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent(columnName, [operator], fieldValue, Me), Nothing)
    End Function

    Public Function Where(column As BusinessEntityPropertyDescriptor, nullOperator As NullOp) As SqlWhereComponent
        Return Where(New SqlWhereBuilder.SqlWhereComponent(column, nullOperator, Me), Nothing)
    End Function

    Public Function Where(whereComponent As SqlWhereComponent) As SqlWhereComponent
        Return Where(whereComponent, Nothing)
    End Function

    Private Function Where(whereComponent As SqlWhereComponent, operand As String) As SqlWhereComponent
        ' These two checks enforce the order of calls. The first entry must have no keyword, and
        ' every later entry must have one.
        If String.IsNullOrEmpty(operand) And m_WhereConditions.Any Then Throw New Exception("Cannot call Where twice, use AndWhere or Orwhere instead.")
        If Not String.IsNullOrEmpty(operand) And Not m_WhereConditions.Any Then Throw New Exception("Cannot call AndWhere or Orwhere before calling Where.")
        ' Every entry is wrapped in a group, so each renders in parentheses. The group is
        ' returned, so further And/Or calls land inside them. Where("a=1").Or("b=2") then
        ' AndWhere("c=3") gives "WHERE (a=1 OR b=2) AND (c=3)".
        Dim whereGroup As SqlWhereComponent = Group(whereComponent)
        m_WhereConditions.Add(New SqlWhereComponentAndOperand() With {.SqlWhereComponent = whereGroup, .Operand = operand})
        Return whereGroup
    End Function

    Public Function Group(condition As String) As SqlWhereComponent
        Return Group(New SqlWhereComponent(condition, Me))
    End Function

    Public Function Group(column As BusinessEntityPropertyDescriptor, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
        Return Group(New SqlWhereComponent(column, [operator], fieldValue, Me))
    End Function

    Public Function Group(columnName As String, ByVal [operator] As Op, fieldValue As Object) As SqlWhereComponent
        Return Group(New SqlWhereComponent(columnName, [operator], fieldValue, Me))
    End Function

    Public Function Group(column As BusinessEntityPropertyDescriptor, nullOperator As NullOp) As SqlWhereComponent
        Return Group(New SqlWhereComponent(column, nullOperator, Me))
    End Function

    ''' <summary>
    ''' Makes a standalone node that is not recorded anywhere. It takes effect only when passed to
    ''' Where, AndWhere, OrWhere or a node's And/Or. Passing it to Where wraps it again, which gives
    ''' doubled parentheses.
    ''' </summary>
    Public Function Group(whereComponent As SqlWhereComponent) As SqlWhereComponent
        Return New SqlWhereBuilder.SqlWhereComponent(whereComponent, Me)
    End Function

    Public Function IsEmpty() As Boolean
        Return Not m_WhereConditions.Any
    End Function

    ''' <summary>
    ''' These parameters are returned only while at least one condition exists, because
    ''' GetWhereParameters returns nothing when the builder is empty.
    ''' </summary>
    Public Sub AddParameter(parameterName As String, parameterValue As Object)
        m_AdditionalParameters.Add(New SqlParameter(parameterName, parameterValue))
    End Sub

    Public Sub AddParameter(sqlParameter As SqlParameter)
        m_AdditionalParameters.Add(sqlParameter)
    End Sub

    Public Sub AddParameters(sqlParameters As IEnumerable(Of SqlParameter))
        m_AdditionalParameters.AddRange(sqlParameters)
    End Sub

    Public Function Parse() As String
        ' With no conditions the result is an empty string, not a bare "WHERE", so callers can
        ' append it without checking.
        If Me.IsEmpty Then Return String.Empty
        Dim whereTextBuilder As New StringBuilder(128)
        whereTextBuilder.Append("WHERE ")
        For Each whereCondition As SqlWhereComponentAndOperand In m_WhereConditions
            If Not String.IsNullOrEmpty(whereCondition.Operand) Then
                whereTextBuilder.Append(" ").Append(whereCondition.Operand).Append(" ")
            End If
            whereCondition.SqlWhereComponent.Parse(whereTextBuilder)
        Next
        Return whereTextBuilder.ToString
    End Function

    Public Function GetWhereParameters() As IEnumerable(Of SqlParameter)
        ' Condition parameters come first, in entry order. Union then adds the additional
        ' parameters, skipping any object already present.
        If Me.IsEmpty Then Return Enumerable.Empty(Of SqlParameter)
        Return m_WhereConditions.SelectMany(Function(c) c.SqlWhereComponent.GetParameters).Union(m_AdditionalParameters)
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Only the condition entries are cleared. Parameters added through AddParameter stay.
    ''' </summary>
    Private Sub ClearWhere()
        m_WhereConditions.Clear()
    End Sub

    Private Function GetParameterIndex() As Integer
        ' Returns the current value and then advances it, so the first call returns 0.
        Dim index As Integer = m_ParameterIndex
        m_ParameterIndex += 1
        Return index
    End Function

#End Region

#End Region

End Class
