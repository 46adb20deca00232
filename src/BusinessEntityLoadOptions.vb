' Builds a SQL Server global temporary table holding the key columns of primary-table rows that
' pass a set of filters, and drops it again. A derived class supplies the command object and, by
' overriding GetPopulatedQueryBuilder, a LoadOptionsQueryBuilder that collects filter text, joins,
' CTEs and numbered parameters. GetCreateAndPopulateFilterTableQuery fills one SQL template from
' that builder, and CreateAndPopulateFilterTable runs it. Creation and cleanup both reach linked
' load options before this one. The returned LoadOptionsFilterTable keeps the connection and
' transaction, so disposing it drops the table while the connection is still open.
Imports System.Data.SqlClient

Public MustInherit Class BusinessEntityLoadOptions

#Region " Constants "

    Private Const SCHEMA As String = "dbo"

#End Region

#Region " Declarations "

    ''' <summary>
    ''' One descriptor shared by every instance; its column name and Bit type are written into the
    ''' CREATE TABLE when IncludeMeetsFilterCriteriaColumn is set.
    ''' </summary>
    Public Shared ReadOnly IncludeMeetsFilterCriteriaColumnDescriptor As New BusinessEntityPropertyDescriptor("MeetsFilterCriteria", SqlDbType.Bit)

    ''' <summary>
    ''' Set only after the CREATE/INSERT batch has run, and reset to Nothing by CleanupFilterTable,
    ''' so a non-Nothing value means the table should exist.
    ''' </summary>
    Private m_FilterTableInformation As LoadOptionsFilterTable

#End Region

#Region " Properties "

    Public ReadOnly Property WasFilterTableCreated As Boolean
        Get
            Return (m_FilterTableInformation IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property FilterTableInformation As LoadOptionsFilterTable
        Get
            Return m_FilterTableInformation
        End Get
    End Property

    Public ReadOnly Property FilterTableName As String
        Get
            ' A Static local in an instance getter is kept per instance, so the suffix is computed
            ' on first read and the same name is returned afterwards. That lets the create, the
            ' drop and the LoadOptionsFilterTable all use one name. The "##" prefix makes it a
            ' global temp table, visible to other sessions on the server.
            Static ftn As String = "##FilterTable".AppendUniqueSuffix
            Return ftn
        End Get
    End Property

    Public Property IncludeMeetsFilterCriteriaColumn As Boolean

    Public Property CreatePrimaryKeyOnTempTable As Boolean

    ''' <summary>
    ''' When True, the primary table and each EXISTS subquery built by AddExistsInTableFilter get a
    ''' WITH (NOLOCK) hint.
    ''' </summary>
    Public Property WithNoLock As Boolean

#End Region

#Region " Methods "

    ''' <summary>
    ''' Derived classes supply the command; CreateAndPopulateFilterTable and CleanupFilterTable
    ''' overwrite its connection, transaction and text, so only its other settings come from here.
    ''' </summary>
    Protected MustOverride Function GetSqlCommand() As SqlCommand

    Public Function CreateAndPopulateFilterTable(sqlConn As SqlConnection,
                                                 Optional sqlTrans As SqlTransaction = Nothing) As LoadOptionsFilterTable

        ' A second call returns the same object without touching the database. If the earlier call
        ' produced no query, the field is still Nothing, and the whole process, cascade included,
        ' runs again.
        If WasFilterTableCreated Then Return m_FilterTableInformation

        'Cascade the create operation to linked load options.
        For Each linkedLO In GetLinkedLoadOptions()

            ' Linked options are created first, so their tables exist before this table's batch
            ' runs.
            linkedLO.CreateAndPopulateFilterTable(sqlConn, sqlTrans)

        Next

        'Create and populate the temporary table.
        Dim qb As LoadOptionsQueryBuilder = GetPopulatedQueryBuilder()
        Dim filterTableQuery As String = qb.GetCreateAndPopulateFilterTableQuery()

        ' No filters, joins or forced creation means no table is made, and callers receive Nothing
        ' instead of a LoadOptionsFilterTable.
        If String.IsNullOrEmpty(filterTableQuery) Then Return Nothing

        Using cmd As SqlCommand = GetSqlCommand()

            cmd.Connection = sqlConn
            cmd.Transaction = sqlTrans
            ' The parameter names (@P1, @P2, ...) were put into the query text by the builder, so
            ' the text and this list must come from the same builder.
            cmd.Parameters.AddRange(qb.FilterParameters.ToArray())
            cmd.CommandText = filterTableQuery
            cmd.ExecuteNonQuery()

        End Using

        ' This hook runs before m_FilterTableInformation is set, so inside it
        ' WasFilterTableCreated is still False.
        OnFilterTableCreated(sqlConn, sqlTrans)

        m_FilterTableInformation = New LoadOptionsFilterTable(Me, sqlConn, sqlTrans)
        Return m_FilterTableInformation

    End Function

    ''' <summary>
    ''' Runs whether or not the table was created; the OBJECT_ID guard turns the DROP into a no-op
    ''' when the table is absent.
    ''' </summary>
    Public Sub CleanupFilterTable(sqlConn As SqlConnection,
                                  Optional sqlTrans As SqlTransaction = Nothing)

        'Cascade the cleanup operation to linked load options.
        For Each linkedLO In GetLinkedLoadOptions()

            linkedLO.CleanupFilterTable(sqlConn, sqlTrans)

        Next

        Using cmd As SqlCommand = GetSqlCommand()

            cmd.Connection = sqlConn
            cmd.Transaction = sqlTrans
            ' Global temp tables live in tempdb, so the existence check is qualified with tempdb..
            ' and uses the same generated name.
            cmd.CommandText = "IF OBJECT_ID(N'tempdb..<FilterTable>', N'U') IS NOT NULL DROP TABLE <FilterTable>".Replace("<FilterTable>", FilterTableName)
            cmd.ExecuteNonQuery()

        End Using

        ' Clearing the field lets a later CreateAndPopulateFilterTable build the table again
        ' instead of returning a stale object.
        m_FilterTableInformation = Nothing

    End Sub

    ''' <summary>
    ''' Overrides return other load options whose tables must be created and dropped together with
    ''' this one; the base has none.
    ''' </summary>
    Protected Overridable Function GetLinkedLoadOptions() As IEnumerable(Of BusinessEntityLoadOptions)

        Return Enumerable.Empty(Of BusinessEntityLoadOptions)()

    End Function

    ''' <summary>
    ''' The base builder has no primary table, keys or filters; overrides are expected to fill them
    ''' in by calling the builder's Add methods.
    ''' </summary>
    Protected Overridable Function GetPopulatedQueryBuilder() As LoadOptionsQueryBuilder

        Return New LoadOptionsQueryBuilder() With {.LoadOptions = Me}

    End Function

    ''' <summary>
    ''' When an override returns True, the table is built even with no filters or joins, so it then
    ''' holds the key of every primary-table row.
    ''' </summary>
    Protected Overridable Function ForceFilterTableCreation() As Boolean

        Return False

    End Function

    Protected Overridable Sub OnFilterTableCreated(sqlConn As SqlConnection,
                                                   Optional sqlTrans As SqlTransaction = Nothing)


    End Sub

#End Region

#Region " Nested Types "

    ''' <summary>
    ''' Handle returned to callers for one created filter table; disposing it is the path that drops
    ''' the table through the parent's CleanupFilterTable.
    ''' </summary>
    Public Class LoadOptionsFilterTable
        Implements IDisposable

#Region " Declarations "

        Private ReadOnly m_ParentLoadOptions As BusinessEntityLoadOptions
        Private ReadOnly m_SqlConn As SqlConnection
        Private ReadOnly m_SqlTrans As SqlTransaction

#End Region

#Region " Properties "

        Public ReadOnly Property FilterTableName As String
            Get
                Return m_ParentLoadOptions.FilterTableName
            End Get
        End Property

#End Region

#Region " Constructors "

        Public Sub New(parentLoadOptions As BusinessEntityLoadOptions,
                       sqlConn As SqlConnection,
                       sqlTrans As SqlTransaction)
            m_ParentLoadOptions = parentLoadOptions
            m_SqlConn = sqlConn
            m_SqlTrans = sqlTrans
        End Sub

#End Region

#Region " IDisposable "

        Private disposedValue As Boolean

        ''' <summary>
        ''' The table is dropped only when the connection is still open. disposedValue is set either
        ''' way, so a second Dispose, or one after the connection closed, does nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)

            If Not Me.disposedValue Then

                If disposing Then

                    If m_SqlConn.State = Data.ConnectionState.Open Then

                        m_ParentLoadOptions.CleanupFilterTable(m_SqlConn, m_SqlTrans)

                    End If

                End If

            End If

            Me.disposedValue = True

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose

            Dispose(True)
            GC.SuppressFinalize(Me)

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Collects the pieces of one filter-table query. Filter strings keep placeholders such as
    ''' &lt;PrimaryTableAlias&gt;, &lt;Schema&gt; and &lt;WITH NOLOCK&gt; until
    ''' GetCreateAndPopulateFilterTableQuery resolves them.
    ''' </summary>
    Protected Class LoadOptionsQueryBuilder

#Region " Properties "

        Public Property LoadOptions As BusinessEntityLoadOptions

        Public Property PrimaryTable As LoadOptionsQueryBuilderTable

        ''' <summary>
        ''' Order matters: the same list gives the column order for CREATE TABLE, the SELECT
        ''' DISTINCT list and the PRIMARY KEY clause.
        ''' </summary>
        Public Property PrimaryKeyColumns As New List(Of BusinessEntityPropertyDescriptor)

        Public Property JoinTables As New List(Of LoadOptionsQueryBuilderTable)

        Public Property CteStatements As New List(Of String)

        Public Property FilterConditions As New List(Of String)

        Public Property FilterParameters As New List(Of SqlParameter)

#End Region

#Region " Methods "

        Public Function GetCreateAndPopulateFilterTableQuery() As String


            ' Returns Nothing only when all three tests hold; any filter or join alone is enough
            ' to build the query.
            If Not LoadOptions.ForceFilterTableCreation() And
               Not FilterConditions.Any() And
               Not JoinTables.Any() Then Return Nothing

            Dim sb As New Text.StringBuilder(128)

            ' Square-bracketed tokens are optional pieces replaced by text or removed below;
            ' angle-bracketed tokens are always replaced by a value.
            sb.AppendLine("CREATE TABLE <FilterTable> (<FilterTableColumnsSchema>[, MeetsFilterCriteria][ PRIMARY KEY]);")
            sb.AppendLine("[WITH cte]")
            sb.AppendLine("INSERT INTO  <FilterTable>")
            ' DISTINCT collapses the duplicate key rows that one-to-many joins would otherwise
            ' insert.
            sb.AppendLine("SELECT DISTINCT <FilterTableColumns>[, MeetsFilterCriteriaValue]")
            sb.AppendLine("FROM <Schema>.<PrimaryTable> <PrimaryTableAlias> <WITH NOLOCK>")

            For Each jt In JoinTables

                sb.AppendLine(jt.TableJoinQuery)

            Next

            If FilterConditions.Any() Then

                sb.Append("WHERE ")
                ' Conditions are ANDed, so each Add method contributes one clause that every row
                ' must satisfy.
                sb.AppendLine(String.Join(" AND ", FilterConditions))

            End If

            ' For example, a column "ItemID" typed SqlDbType.Int becomes "ItemID Int NOT NULL", and
            ' text and decimal columns take the length, precision and scale of their descriptor,
            ' as in "Name NVarChar(50) NOT NULL". The key columns together form one PRIMARY KEY,
            ' put after the columns.
            Dim pkColList = PrimaryKeyColumns.Select(Function(bepd) String.Format("{0} {1}{2} NOT NULL",
                                                                                   bepd.DatabaseColumnName,
                                                                                   bepd.DatabaseType.ToString,
                                                                                   If(bepd.DatabaseType = SqlDbType.Decimal AndAlso bepd.Precision > 0, String.Format("({0}, {1})", bepd.Precision, bepd.Scale),
                                                                                      If({SqlDbType.Char, SqlDbType.NChar, SqlDbType.VarChar, SqlDbType.NVarChar}.Contains(bepd.DatabaseType.Value), String.Format("({0})", bepd.MaxLength), String.Empty))))

            ' StringBuilder.Replace with a Nothing value removes the token, so with no CTEs the
            ' line is left empty. With two CTEs "A AS (...)" and "B AS (...)", the result is "WITH
            ' A AS (...)," then a newline and "B AS (...)"; Trim removes only stray commas at the
            ' ends.
            sb.Replace("[WITH cte]", If(CteStatements.Any(), "WITH " & String.Join("," & Environment.NewLine, CteStatements).Trim(","c), Nothing))
            ' These replacements run after joins and filters are appended, so placeholders inside
            ' filter strings get resolved too.
            sb.Replace("<FilterTable>", LoadOptions.FilterTableName)
            sb.Replace("<FilterTableColumnsSchema>", String.Join(", ", pkColList))
            sb.Replace("<FilterTableColumns>", String.Join(", ", PrimaryKeyColumns.Select(Function(bepd) PrimaryTable.TableAlias & "." & bepd.DatabaseColumnName)))
            ' With keys ItemID and Version, this adds ", PRIMARY KEY (ItemID, Version)" inside the
            ' column list.
            sb.Replace("[ PRIMARY KEY]", If(LoadOptions.CreatePrimaryKeyOnTempTable, ", PRIMARY KEY (" & String.Join(", ", PrimaryKeyColumns.Select(Function(bepd) bepd.DatabaseColumnName)) & ")", String.Empty))
            sb.Replace("[, MeetsFilterCriteria]", If(LoadOptions.IncludeMeetsFilterCriteriaColumn, ", " & IncludeMeetsFilterCriteriaColumnDescriptor.DatabaseColumnName & " " & IncludeMeetsFilterCriteriaColumnDescriptor.DatabaseType.ToString & " NOT NULL", String.Empty))
            ' Every inserted row gets 1, because only rows that passed the WHERE clause are
            ' inserted.
            sb.Replace("[, MeetsFilterCriteriaValue]", If(LoadOptions.IncludeMeetsFilterCriteriaColumn, ", 1", String.Empty))
            sb.Replace("<PrimaryTable>", PrimaryTable.TableName)
            sb.Replace("<PrimaryTableAlias>", PrimaryTable.TableAlias)
            sb.Replace("<Schema>", SCHEMA)
            sb.Replace("<WITH NOLOCK>", If(LoadOptions.WithNoLock, "WITH (NOLOCK)", String.Empty))

            Return sb.ToString()

        End Function

        Public Function AddSqlParameter(value As Object) As SqlParameter

            Static seq As Int32 = 1

            ' Nothing goes as DBNull: a parameter whose Value is Nothing is not sent at all.
            Dim param As New SqlParameter("@P" & seq.ToString, If(value, DBNull.Value))

            FilterParameters.Add(param)

            seq += 1

            Return param

        End Function

        Public Sub AddEqualityFilter(Of TValue)(columnDescriptor As BusinessEntityPropertyDescriptor,
                                                columnParameterValue As TValue)

            ' A Nothing value on a non-nullable column adds no condition at all. For a value-type
            ' TValue the Is Nothing test is False, so even 0 becomes a parameter.
            If Not columnDescriptor.IsNullable And columnParameterValue Is Nothing Then Return

            Dim fs As New Text.StringBuilder(64)

            fs.Append("(<PrimaryTableAlias>.<Column> ")

            If columnParameterValue Is Nothing Then

                fs.Append("IS NULL")

            Else

                ' Example: on a fresh builder, an ItemID descriptor and value 5 give
                ' "(<PrimaryTableAlias>.ItemID = @P1)" with @P1 set to 5.
                fs.Append("= ").Append(AddSqlParameter(columnParameterValue).ParameterName)

            End If

            fs.AppendLine(")")

            fs.Replace("<Column>", columnDescriptor.DatabaseColumnName)

            FilterConditions.Add(fs.ToString)

        End Sub

        Public Sub AddNotEqualsFilter(Of TValue)(columnDescriptor As BusinessEntityPropertyDescriptor,
                                                 columnParameterValue As TValue)

            Dim fs As New Text.StringBuilder(64)

            ' Unlike the equality filter, there is no nullable check here: Nothing always yields
            ' IS NOT NULL. A real value uses <>, which in SQL also leaves out rows where the
            ' column is NULL.
            If columnParameterValue Is Nothing Then
                fs.AppendLine("(<PrimaryTableAlias>.<Column> IS NOT NULL)")
            Else
                fs.AppendLine("(<PrimaryTableAlias>.<Column> <> <ParameterValue>)")
                fs.Replace("<ParameterValue>", AddSqlParameter(columnParameterValue).ParameterName)
            End If

            fs.Replace("<Column>", columnDescriptor.DatabaseColumnName)

            FilterConditions.Add(fs.ToString)

        End Sub

        Public Sub AddIsNotNullFilter(columnDescriptor As BusinessEntityPropertyDescriptor)

            Dim filterStatement As New Text.StringBuilder(64)

            filterStatement.Append("(<PrimaryTableAlias>.<Column> IS NOT NULL)")
            filterStatement.Replace("<Column>", columnDescriptor.DatabaseColumnName)

            FilterConditions.Add(filterStatement.ToString)

        End Sub

        Public Sub AddLikeFilter(Of TValue)(columnDescriptor As BusinessEntityPropertyDescriptor,
                                            columnParameterValue As TValue)

            If Not columnDescriptor.IsNullable And columnParameterValue Is Nothing Then Return

            Dim fs As New Text.StringBuilder(64)

            fs.Append("(<PrimaryTableAlias>.<Column> ")

            If columnParameterValue Is Nothing Then

                fs.Append("IS NULL")

            Else

                ' The wildcards are concatenated in SQL around the parameter, so "abc" matches any
                ' value containing abc, while the value itself stays a parameter.
                fs.Append("LIKE '%' + ").Append(AddSqlParameter(columnParameterValue).ParameterName).Append(" + '%'")

            End If

            fs.AppendLine(")")

            fs.Replace("<Column>", columnDescriptor.DatabaseColumnName)

            FilterConditions.Add(fs.ToString)

        End Sub

        Public Sub AddDateRangeFilter(dateDescriptor As BusinessEntityPropertyDescriptor,
                                      dateRange As DateRangePickerState)

            If dateRange Is Nothing Then Return

            Dim qFrag = dateRange.GetSqlDateQuery("<PrimaryTableAlias>." & dateDescriptor.DatabaseColumnName)
            If qFrag Is Nothing Then Return

            'Set the filter conditions.
            FilterConditions.Add(qFrag.SqlString)
            FilterParameters.AddRange(qFrag.SqlParameters)

        End Sub

        Public Sub AddNumberRangeFilter(dateDescriptor As BusinessEntityPropertyDescriptor,
                                        numberRange As NumberRangePickerState)

            If numberRange Is Nothing Then Return

            Dim qFrag = numberRange.GetSqlNumberQuery("<PrimaryTableAlias>." & dateDescriptor.DatabaseColumnName)
            If qFrag Is Nothing Then Return

            'Set the filter conditions.
            FilterConditions.Add(qFrag.SqlString)
            FilterParameters.AddRange(qFrag.SqlParameters)

        End Sub

        ''' <summary>
        ''' Tests the first non-null column of the list. For ShipDate and OrderDate, the expression
        ''' is "COALESCE(&lt;PrimaryTableAlias&gt;.ShipDate,&lt;PrimaryTableAlias&gt;.OrderDate)".
        ''' </summary>
        Public Sub AddDateRangeFilter(dateDescriptors As IEnumerable(Of BusinessEntityPropertyDescriptor),
                                      dateRange As DateRangePickerState)

            If dateRange Is Nothing Then Return

            Dim dcList As New Text.StringBuilder
            dcList.Append("COALESCE(")
            dcList.Append(String.Join(",", dateDescriptors.Select(Function(dc) "<PrimaryTableAlias>." & dc.DatabaseColumnName)))
            dcList.Append(")")

            Dim qFrag = dateRange.GetSqlDateQuery(dcList.ToString)
            If qFrag Is Nothing Then Return

            'Set the filter conditions.
            FilterConditions.Add(qFrag.SqlString)
            FilterParameters.AddRange(qFrag.SqlParameters)

        End Sub

        Public Sub AddIDInCollectionFilter(Of TID)(iDDescriptor As BusinessEntityPropertyDescriptor,
                                                   iDs As IEnumerable(Of TID),
                                                   Optional tableAlias As String = "<PrimaryTableAlias>")

            ' The IDs are enumerated again by Count, Single and Select below.
            If iDs.IsNullOrEmpty Then Return

            ' A single ID on the primary table is routed to the equality filter, so it becomes a parameter.
            If iDs.Count = 1 AndAlso tableAlias = "<PrimaryTableAlias>" Then Me.AddEqualityFilter(iDDescriptor, iDs.Single) : Return

            Dim fs As New Text.StringBuilder(64)

            ' Unlike the other filters, these IDs are written into the SQL as literal text from
            ' GetSqlValueAsString, not as parameters. Any alias other than the default also keeps
            ' a single ID in this IN form.
            fs.AppendLine("<TableAlias>.<ID> IN (<IDs>)")
            fs.Replace("<TableAlias>", tableAlias)
            fs.Replace("<ID>", iDDescriptor.DatabaseColumnName)
            fs.Replace("<IDs>", String.Join(",", iDs.Select(Function(id) id.GetSqlValueAsString)))

            FilterConditions.Add(fs.ToString)

        End Sub

        Public Sub AddExistsInTableFilter(foreignTableName As String,
                                          primaryTableIdColumnDescriptor As BusinessEntityPropertyDescriptor,
                                          foreignTableIdColumnDescriptor As BusinessEntityPropertyDescriptor,
                                          foreignTableColumnDescriptor As BusinessEntityPropertyDescriptor,
                                          foreignTableColumnValue As Object)

            ' A Nothing value on a non-nullable foreign column adds no condition; on a nullable
            ' one it becomes an IS NULL test inside the EXISTS.
            If foreignTableColumnValue Is Nothing And Not foreignTableColumnDescriptor.IsNullable Then Return

            AddExistsInTableFilter(foreignTableName, primaryTableIdColumnDescriptor, foreignTableIdColumnDescriptor, foreignTableColumnDescriptor, foreignTableColumnValue, True)

        End Sub

        Public Sub AddExistsInTableFilter(foreignTableName As String,
                                          primaryTableIdColumnDescriptor As BusinessEntityPropertyDescriptor,
                                          foreignTableColumnDescriptor As BusinessEntityPropertyDescriptor)

            ' Only the ID link is tested: the third argument is passed on as the foreign table's
            ' ID column, and no value condition is added.
            AddExistsInTableFilter(foreignTableName, primaryTableIdColumnDescriptor, foreignTableColumnDescriptor, Nothing, Nothing, False)

        End Sub

        Private Sub AddExistsInTableFilter(foreignTableName As String,
                                           primaryTableIdColumnDescriptor As BusinessEntityPropertyDescriptor,
                                           foreignTableIdColumnDescriptor As BusinessEntityPropertyDescriptor,
                                           foreignTableColumnDescriptor As BusinessEntityPropertyDescriptor,
                                           foreignTableColumnValue As Object,
                                           useTableColumnValue As Boolean)

            Dim fs As New Text.StringBuilder(128)

            ' The foreign table is not aliased, so its name qualifies its columns. <Schema>, <WITH
            ' NOLOCK> and <PrimaryTableAlias> stay as tokens until the main query is built.
            ' Example: OrderLine joined on ItemID with Status = "Open" gives "EXISTS (SELECT NULL
            ' FROM <Schema>.OrderLine <WITH NOLOCK> WHERE <PrimaryTableAlias>.ItemID =
            ' OrderLine.ItemID AND OrderLine.Status = @P1)".
            fs.Append("EXISTS (SELECT NULL FROM <Schema>.<ForeignTable> <WITH NOLOCK> WHERE <PrimaryTableAlias>.<PrimaryTableID> = <ForeignTable>.<ForeignTableID>")

            If useTableColumnValue Then

                If foreignTableColumnValue Is Nothing Then

                    fs.Append(" AND <ForeignTable>.<Column> IS NULL")

                Else

                    fs.Append(" AND <ForeignTable>.<Column> = <ColumnParameter>")
                    fs.Replace("<ColumnParameter>", AddSqlParameter(foreignTableColumnValue).ParameterName)

                End If

                fs.Replace("<Column>", foreignTableColumnDescriptor.DatabaseColumnName)

            End If

            fs.AppendLine(")")

            fs.Replace("<ForeignTable>", foreignTableName)
            fs.Replace("<PrimaryTableID>", primaryTableIdColumnDescriptor.DatabaseColumnName)
            fs.Replace("<ForeignTableID>", foreignTableIdColumnDescriptor.DatabaseColumnName)

            FilterConditions.Add(fs.ToString)

        End Sub
        ''' <summary>
        ''' The text is ANDed in unchanged, and any placeholders in it are resolved with the rest;
        ''' parameters it names must be added separately, for example through AddSqlParameter.
        ''' </summary>
        Public Sub AddFilter(filter As String)

            FilterConditions.Add(filter)

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The primary table's name and alias fill the FROM line; for join tables, only TableJoinQuery
    ''' is read by the query builder.
    ''' </summary>
    Protected Class LoadOptionsQueryBuilderTable

#Region " Properties "

        Public Property TableName As String

        Public Property TableAlias As String

        ''' <summary>
        ''' Appended as its own line after FROM and before WHERE, in the order of the JoinTables
        ''' list, so it can use the primary alias and earlier joins.
        ''' </summary>
        Public Property TableJoinQuery As String

        'The join that should appear in the query.

#End Region

    End Class

#End Region

End Class
