' Supplies helpers for ADO.NET code. The DBNull functions turn "no value" inputs and sentinel
' values into DBNull.Value for parameters. GetSqlValueAsString renders supported values as T-SQL
' literals, and CreateNewSqlParameter builds a typed parameter from a property descriptor. Two
' functions insert or delete a row in a link table between two Guid IDs. They fill table and
' column placeholders in a SQL template, bind the IDs as parameters, and run on the caller's
' connection and optional transaction.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Text

Public Module DataHelperModule

    ''' <summary>
    ''' Both Nothing and Date.MinValue become DBNull; any other date is returned boxed.
    ''' </summary>
    Public Function DBNullDateTime(suspectDateTime As DateTime?) As Object
        Return IIf(suspectDateTime.HasValue = False OrElse suspectDateTime.Equals(Date.MinValue), _
                   DBNull.Value, _
                   suspectDateTime)
    End Function

    ''' <summary>
    ''' A missing referenced object gives DBNull; otherwise the foreign-key column receives that
    ''' object's primary key value.
    ''' </summary>
    Public Function DBNullForeignKey(Of TPrimaryKey)(suspectIPrimaryKey As IPrimaryKey(Of TPrimaryKey)) As Object
        If suspectIPrimaryKey Is Nothing Then
            Return DBNull.Value
        Else
            Return suspectIPrimaryKey.PrimaryKey
        End If
    End Function

    ''' <summary>
    ''' Guid.Empty counts as no value, the same as Nothing.
    ''' </summary>
    Public Function DBNullGuid(suspectGuid As Guid?) As Object
        Return IIf(suspectGuid.HasValue = False OrElse suspectGuid.Equals(Guid.Empty), _
                   DBNull.Value, _
                   suspectGuid)
    End Function

    ''' <summary>
    ''' Int32.MinValue is treated as no value: Nothing and -2147483648 give DBNull, while 0 gives 0.
    ''' </summary>
    Public Function DBNullInt32(suspectInteger As Int32?) As Object
        If suspectInteger.HasValue = False Then
            Return DBNull.Value
        Else
            Return IIf(suspectInteger.HasValue = False OrElse suspectInteger.Equals(Int32.MinValue), _
                DBNull.Value, _
                suspectInteger.Value)
        End If
    End Function

    ''' <summary>
    ''' Color.Empty gives DBNull; any other colour is stored as its 32-bit ARGB integer, so opaque
    ''' red gives -65536.
    ''' </summary>
    Public Function DBNullColourAsInt32(suspectColour As Color?) As Object
        If suspectColour.HasValue = False Then
            Return DBNull.Value
        Else
            Return IIf(suspectColour.HasValue = False OrElse suspectColour.Value.IsEmpty, _
                DBNull.Value, _
                suspectColour.Value.ToArgb())
        End If
    End Function

    ''' <summary>
    ''' Empty and whitespace-only strings both become DBNull, so "   " is never stored.
    ''' </summary>
    Public Function DBNullString(suspectString As [String]) As Object
        If String.IsNullOrWhiteSpace(suspectString) Then
            Return DBNull.Value
        Else
            Return suspectString
        End If
    End Function

    ''' <summary>
    ''' Renders a value as SQL literal text; Nothing and DBNull give NULL.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetSqlValueAsString(Of T)(value As T) As String
        If value Is Nothing OrElse DBNull.Value.Equals(value) Then
            Return "NULL"
        ElseIf TypeOf value Is String Then
            ' Single quotes are doubled, so it's becomes 'it''s'.
            Return String.Format("'{0}'", value.ToString().Replace("'", "''"))
        ElseIf TypeOf value Is Guid Then
            Return String.Format("CAST('{0}' AS UniqueIdentifier)", value)
        ElseIf TypeOf value Is Integer Then
            ' Only Int32 is handled here; Long, Short and Double go on to the exception.
            Return value.ToString()
        ElseIf TypeOf value Is Decimal Then
            ' The invariant culture keeps the decimal point, so 1.5 stays 1.5 under any thread
            ' culture.
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        ElseIf TypeOf value Is Single Then
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        ElseIf TypeOf value Is Boolean Then
            ' Boolean text is True or False, which the CAST turns into a BIT 1 or 0.
            Return String.Format("CAST('{0}' AS BIT)", value)
        ElseIf TypeOf value Is Date Then
            'Dates need to be in the format YYYY-MM-DDThh:mm:ss.nnn
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "CAST('{0:yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fff}' AS DateTime)", value)
        Else
            ' Reached for any other type, for example Long or Double.
            Throw New ArgumentException("Cannot convert " + value.GetType().Name + " to safe SQL")
        End If
    End Function

    ''' <summary>
    ''' Size is set only for Text, VarChar and NVarChar, and precision and scale only for Decimal;
    ''' other types keep the provider defaults.
    ''' </summary>
    Public Function CreateNewSqlParameter(propertyDescriptor As BusinessEntityPropertyDescriptor, _
                                          Optional value As Object = Nothing, _
                                          Optional name As String = Nothing) As SqlClient.SqlParameter

        If propertyDescriptor.DatabaseType.HasValue = False Then
            Throw New ArgumentException("propertyDescriptor.DatabaseType must be a valid SqlDbType.", "propertyDescriptor")
        End If
        ' The parameter name is "@" plus the override name or else the column name, so column Name
        ' gives @Name.
        Dim sqlParam As New SqlParameter(("@"c + If(name, propertyDescriptor.DatabaseColumnName)), propertyDescriptor.DatabaseType.Value)

        Select Case propertyDescriptor.DatabaseType.Value
            Case SqlDbType.Text, SqlDbType.VarChar, SqlDbType.NVarChar
                sqlParam.Size = propertyDescriptor.MaxLength
            Case SqlDbType.Decimal
                sqlParam.Precision = propertyDescriptor.Precision
                sqlParam.Scale = propertyDescriptor.Scale
        End Select

        sqlParam.Value = value
        Return sqlParam
    End Function

    ''' <summary>
    ''' Inserts the link row only if the same pair is not already there, so repeating the call adds
    ''' no duplicate; returns what ExecuteNonQuery reports.
    ''' </summary>
    Public Function SaveCreatedReference(referenceTable As String, _
                                         owningObjectColumnName As String, _
                                         owningObjectID As Guid, _
                                         referencedObjectColumnName As String, _
                                         referencedObjectID As Guid, _
                                         sqlConn As SqlConnection, _
                                         Optional sqlTrans As SqlTransaction = Nothing) As Integer

        Dim rowsAffected As Integer = 0
        Dim sqlBldr As New StringBuilder(128)
        Const OwningObjectIDAlias As String = "OwningObject"
        Const ReferencedObjectIDAlias As String = "ReferencedObject"

        sqlBldr.AppendLine("IF NOT EXISTS(SELECT TOP 1 NULL FROM <ReferenceTable>")
        sqlBldr.Append(" WHERE <OwningObjectColumnName> = @<OwningObjectID> AND <ReferencedObjectColumnName> = @<ReferencedObjectID>)")
        sqlBldr.AppendLine("INSERT INTO <ReferenceTable> (<OwningObjectColumnName>, <ReferencedObjectColumnName>)")
        sqlBldr.AppendLine("VALUES (@<OwningObjectID>, @<ReferencedObjectID>)")
        ' Table and column names go into the text unchanged and only the two IDs are bound, so
        ' callers must pass valid identifiers.
        sqlBldr.Replace("<ReferenceTable>", referenceTable)
        sqlBldr.Replace("<OwningObjectColumnName>", owningObjectColumnName)
        sqlBldr.Replace("<ReferencedObjectColumnName>", referencedObjectColumnName)
        Dim owningObjectParameter As New SqlParameter(OwningObjectIDAlias, owningObjectID)
        Dim referencedObjectParameter As New SqlParameter(ReferencedObjectIDAlias, referencedObjectID)
        ' The placeholders become @OwningObject and @ReferencedObject, matching the bound
        ' parameter names.
        sqlBldr.Replace("<OwningObjectID>", owningObjectParameter.ParameterName)
        sqlBldr.Replace("<ReferencedObjectID>", referencedObjectParameter.ParameterName)

        ' A Nothing transaction runs the command outside any transaction; the connection must
        ' already be open.
        Using sqlCommand As New SqlCommand(sqlBldr.ToString(), sqlConn, sqlTrans)
            sqlCommand.Parameters.Add(owningObjectParameter)
            sqlCommand.Parameters.Add(referencedObjectParameter)

            rowsAffected += sqlCommand.ExecuteNonQuery()
        End Using

        Return rowsAffected
    End Function


    ''' <summary>
    ''' Deletes every row linking the two IDs and returns the affected count, which is 0 when no
    ''' link existed.
    ''' </summary>
    Public Function SaveDeletedReference(referenceTable As String, _
                                         owningObjectColumnName As String, _
                                         owningObjectID As Guid, _
                                         referencedObjectColumnName As String, _
                                         referencedObjectID As Guid, _
                                         sqlConn As SqlConnection, _
                                         Optional sqlTrans As SqlTransaction = Nothing) As Integer

        Dim rowsAffected As Integer = 0
        Dim sqlBldr As New StringBuilder(128)
        Const OwningObjectIDAlias As String = "OwningObject"
        Const ReferencedObjectIDAlias As String = "ReferencedObject"

        sqlBldr.AppendLine("DELETE FROM <ReferenceTable>")
        sqlBldr.AppendLine("WHERE <OwningObjectColumnName> = @<OwningObjectID> AND ")
        sqlBldr.AppendLine("      <ReferencedObjectColumnName> = @<ReferencedObjectID>")
        sqlBldr.Replace("<ReferenceTable>", referenceTable)
        sqlBldr.Replace("<OwningObjectColumnName>", owningObjectColumnName)
        sqlBldr.Replace("<ReferencedObjectColumnName>", referencedObjectColumnName)
        Dim referencedObjectParameter As New SqlParameter(ReferencedObjectIDAlias, referencedObjectID)
        Dim owningObjectParameter As New SqlParameter(OwningObjectIDAlias, owningObjectID)
        sqlBldr.Replace("<OwningObjectID>", owningObjectParameter.ParameterName)
        sqlBldr.Replace("<ReferencedObjectID>", referencedObjectParameter.ParameterName)

        Using sqlCommand As New SqlCommand(sqlBldr.ToString(), sqlConn, sqlTrans)
            ' Adding the parameters in the other order is harmless because they bind by name.
            sqlCommand.Parameters.Add(referencedObjectParameter)
            sqlCommand.Parameters.Add(owningObjectParameter)

            rowsAffected += sqlCommand.ExecuteNonQuery()
        End Using

        Return rowsAffected
    End Function


End Module
