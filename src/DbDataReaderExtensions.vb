Option Strict On
Option Explicit On

Imports System.Data.Common
Imports System.Text

''' <summary>
''' Each valueIfNull overload takes an extra argument, so it never hides the reader's own getter
''' of the same name. The null check comes first because the typed getters do not accept a null
''' column. Nothing is converted here, so the column type must match the getter called.
''' </summary>
Public Module DbDataReaderExtensions

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetBoolean(dataReader As DbDataReader, ordinal As Integer, valueIfNull As Boolean) As Boolean
        If dataReader.IsDBNull(ordinal) Then
            Return valueIfNull
        Else
            Return dataReader.GetBoolean(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDateTime(dataReader As DbDataReader, ordinal As Integer, valueIfNull As DateTime) As DateTime
        If dataReader.IsDBNull(ordinal) Then
            Return valueIfNull
        Else
            Return dataReader.GetDateTime(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDecimal(dataReader As DbDataReader, ordinal As Integer, valueIfNull As Decimal) As Decimal
        If dataReader.IsDBNull(ordinal) Then
            Return valueIfNull
        Else
            Return dataReader.GetDecimal(ordinal)

        End If
    End Function

    ''' <summary>
    ''' Get a Guid from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetGuid(dataReader As DbDataReader, ordinal As Integer, valueIfNull As Guid) As Guid
        If dataReader.IsDBNull(ordinal) Then
            Return valueIfNull
        Else
            Return dataReader.GetGuid(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetInt32(dataReader As DbDataReader, ordinal As Integer, valueIfNull As Integer) As Integer
        If dataReader.IsDBNull(ordinal) Then
            Return valueIfNull
        Else
            Return dataReader.GetInt32(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetNullableBoolean(dataReader As DbDataReader, ordinal As Integer) As Boolean?
        If dataReader.IsDBNull(ordinal) Then
            Return Nothing
        Else
            Return dataReader.GetBoolean(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetNullableGuid(dataReader As DbDataReader, ordinal As Integer) As Guid?
        If dataReader.IsDBNull(ordinal) Then
            Return Nothing
        Else
            Return dataReader.GetGuid(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetNullableInt32(dataReader As DbDataReader, ordinal As Integer) As Integer?
        If dataReader.IsDBNull(ordinal) Then
            Return Nothing
        Else
            Return dataReader.GetInt32(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetNullableInt64(dataReader As DbDataReader, ordinal As Integer) As Long?
        If dataReader.IsDBNull(ordinal) Then
            Return Nothing
        Else
            Return dataReader.GetInt64(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetNullableDateTime(dataReader As DbDataReader, ordinal As Integer) As DateTime?
        If dataReader.IsDBNull(ordinal) Then
            Return Nothing
        Else
            Return dataReader.GetDateTime(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetNullableString(dataReader As DbDataReader, ordinal As Integer, Optional valueIfNull As String = Nothing) As String
        If dataReader.IsDBNull(ordinal) Then
            Return valueIfNull
        Else
            Return dataReader.GetString(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetNullableValue(dataReader As Data.Common.DbDataReader, ordinal As Integer, Optional valueIfNull As Object = Nothing) As Object
        ' Returns valueIfNull (Nothing by default) in place of DBNull.Value.
        If dataReader.IsDBNull(ordinal) Then
            Return valueIfNull
        Else
            Return dataReader.GetValue(ordinal)
        End If
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function GetOrdinal(dataReader As DbDataReader, propertyDescriptor As BusinessEntityPropertyDescriptor) As Integer
        ' Looks the column up by the descriptor's DatabaseColumnName.
        Return dataReader.GetOrdinal(propertyDescriptor.DatabaseColumnName)
    End Function

    ''' <summary>
    ''' Get a value from the data reader  
    ''' </summary>
    ''' <remarks>
    ''' Added valueIfNull in case local test and Citrix return DBNull.Value for some strings
    ''' </remarks>
    <Runtime.CompilerServices.Extension()>
    Public Function GetString(dataReader As DbDataReader, ordinal As Integer, valueIfNull As String) As String
        If dataReader.IsDBNull(ordinal) Then
            Return valueIfNull
        Else
            Return dataReader.GetString(ordinal)
        End If
    End Function

    ''' <summary>
    ''' Reads the reader to its end and leaves it open, so the rows cannot be read again
    ''' afterwards. With no rows the result is an empty string, and no header is written either.
    ''' separator must be a non-empty string, because the last-field Replace throws on an empty
    ''' one.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function ToCSV(dataReader As DbDataReader, includeHeaderAsFirstRow As Boolean, separator As String) As String
        Dim builder As New StringBuilder(1024)

        If dataReader.HasRows Then

            ' Return header for .CSV
            If includeHeaderAsFirstRow Then
                For index As Integer = 0 To dataReader.FieldCount - 1
                    ' A null name leaves the cell empty, but the separator is still written so
                    ' the header stays aligned with the data columns.
                    If dataReader.GetName(index) IsNot Nothing Then
                        builder.Append(dataReader.GetName(index))
                    End If
                    If index < dataReader.FieldCount - 1 Then
                        builder.Append(separator)
                    End If
                Next
                builder.AppendLine()
            End If

            Do While dataReader.Read
                ' Covers every field but the last, so each field here is followed by a
                ' separator. With a single column this loop does not run. The last field is
                ' written after the loop whatever its type: each separator in it becomes a
                ' space ("a,b" with "," gives "a b"), and it is never quoted.
                For index As Integer = 0 To dataReader.FieldCount - 2

                    ' A null column is written as an empty field.
                    If Not dataReader.IsDBNull(index) Then
                        Dim value As Object = dataReader.GetValue(index)
                        Dim valueString As String = value.ToString
                        ' Only String values are escaped. Other types go out through ToString
                        ' under the current culture and are never quoted. Quotes are always
                        ' doubled, but the value is wrapped in quotes only when it also holds
                        ' the separator: with ",", a"b,c becomes "a""b,c".
                        If TypeOf value Is String Then

                            ' Quote and indicate an embedded quote with two quotes
                            If valueString.IndexOf("""") >= 0 Then
                                valueString = valueString.Replace("""", """""")
                            End If

                            ' Quote a string with embedded separators
                            If valueString.IndexOf(separator) >= 0 Then
                                valueString = Convert.ToString("""") & valueString & """"
                            End If
                        End If
                        builder.Append(valueString)
                    End If

                    If index < dataReader.FieldCount - 1 Then
                        builder.Append(separator)
                    End If
                Next

                ' the last field
                If Not dataReader.IsDBNull(dataReader.FieldCount - 1) Then
                    ' replace on delimiter in the <nextRow> data element for now, handle delimiters and line feeds in the Open4 driver
                    builder.Append(dataReader.GetValue(dataReader.FieldCount - 1).ToString.Replace(separator, " "))
                End If

                ' Each row ends with Environment.NewLine.
                builder.AppendLine()
            Loop
        End If
        Return builder.ToString

    End Function

End Module
