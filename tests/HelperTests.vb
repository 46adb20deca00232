Imports System.Text

Public Class HelperTests

    <Fact>
    Public Sub H1_StringExtensionsAndCsStrings()
        Assert.Equal("Hello...", "Hello world".LeftWithElispis(8))
        Assert.Equal("Order Line Item", "OrderLineItem".ToSpaceSeperatedPascalCaseString())
        Assert.True("a@b.com;c@d.org".IsValidEmailAddress())
        Assert.False("a@b.com;nope".IsValidEmailAddress())
        Assert.Equal("ababab", "ab".Repeat(3))
        Assert.Equal("x-y-z", New StringBuilder("x y z").ReplaceFirst(" ", "-", 2).ToString())
        Assert.Equal(12, CsStrings.GetRandomString(12).Length)
    End Sub

End Class

Public Class DataHelperTests

    <Fact>
    Public Sub Q3_SqlValuesAsTextAndParametersFromDescriptors()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("1.5", 1.5D.GetSqlValueAsString())
            Assert.Equal("2.25", 2.25F.GetSqlValueAsString())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal("'it''s'", "it's".GetSqlValueAsString())
        Assert.Equal("NULL", CType(Nothing, String).GetSqlValueAsString())
        Assert.Equal("CAST('True' AS BIT)", True.GetSqlValueAsString())
        Assert.Equal("CAST('2026-01-02T03:04:05.006' AS DateTime)", New Date(2026, 1, 2, 3, 4, 5, 6).GetSqlValueAsString())
        Assert.Throws(Of ArgumentException)(Function() 5L.GetSqlValueAsString())

        Dim descriptor As New BusinessEntityPropertyDescriptor("Amount", SqlDbType.Decimal) With {.Precision = 10, .Scale = 3}
        Dim parameter = CreateNewSqlParameter(descriptor, 1.25D)
        Assert.Equal("@Amount", parameter.ParameterName)
        Assert.Equal(CByte(3), parameter.Scale)
        Assert.Throws(Of ArgumentException)(Sub() CreateNewSqlParameter(New BusinessEntityPropertyDescriptor("Plain")))
        Dim command As New Data.SqlClient.SqlCommand
        command.Parameters.AddDescriptor(New BusinessEntityPropertyDescriptor("Name", SqlDbType.NVarChar) With {.MaxLength = 20}).Value = "x"
        Assert.Equal(20, command.Parameters("@Name").Size)
        Assert.Equal(DBNull.Value, DBNullString("  "))
        Assert.Equal(DBNull.Value, DBNullDateTime(Date.MinValue))
        Assert.Equal(DBNull.Value, DBNullInt32(Integer.MinValue))
        Assert.Equal(7, DBNullInt32(7))
        Assert.Equal(DBNull.Value, DBNullGuid(Guid.Empty))
    End Sub

End Class
