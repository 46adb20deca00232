''' <summary>
''' Maps CSV columns to properties by header text. Each importer instance keeps its own set of
''' registered load actions.
''' </summary>
Public Class CsvImporter(Of TType)

  Public Property ConstructorFunction As Func(Of TType)

  Private ReadOnly Property LoadActions As Dictionary(Of String, Action(Of TType, String))
    Get
      ' A Static local in an instance member is kept per instance, so each importer gets its own
      ' dictionary, created on first access.
      Static returnValue As New Dictionary(Of String, Action(Of TType, String))
      Return returnValue
    End Get
  End Property

  Public Sub AddLoadAction(businessEntityPropertyDescriptor As BusinessEntityPropertyDescriptor,
                                          loadAction As Action(Of TType, String),
                                          Optional prefix As String = Nothing,
                                          Optional customKey As String = Nothing)

    ' The key is the prefix plus customKey, or plus the column name when customKey is Nothing. For
    ' example, prefix "Ship" and column "City" give "ShipCity". Adding the same key twice throws.
    LoadActions.Add(prefix & (If(customKey, businessEntityPropertyDescriptor.DatabaseColumnName)),
                    loadAction)
  End Sub

  ''' <summary>
  ''' ConstructorFunction must be set before any data row is read. Returns Nothing when a header
  ''' cannot be matched. errorString is appended to, not cleared.
  ''' </summary>
  Public Function ReadCsvFile(csvFileLocation As String, Optional ByRef errorString As String = Nothing) As List(Of TType)
    Using parser As New FileIO.TextFieldParser(csvFileLocation)
      parser.TextFieldType = FileIO.FieldType.Delimited
      parser.SetDelimiters(",")

      Dim columnLoadActions As New List(Of Action(Of TType, String))
      ' Populate load actions based on first line (column headers).
      If Not PopulateLoadActions(If(parser.ReadFields(), New String() {}),
                                 columnLoadActions,
                                 errorString) Then
        Return Nothing
      End If

      Dim returnList As New List(Of TType)
      Do While Not parser.EndOfData
        Dim returnItem As TType = ConstructorFunction.Invoke
        returnList.Add(returnItem)
        Dim fieldEnumerator As IEnumerator = parser.ReadFields().GetEnumerator()
        Dim actionEnumerator As List(Of Action(Of TType, String)).Enumerator = columnLoadActions.GetEnumerator

        ' Fields and actions pair by position and stop at the shorter list. Extra fields are
        ' ignored, and missing ones leave the item as constructed.
        While fieldEnumerator.MoveNext() AndAlso
                actionEnumerator.MoveNext()

          Dim fieldString As String = fieldEnumerator.Current.ToString()
          Dim loadAction = actionEnumerator.Current

          ' Blank fields are skipped, so the property keeps whatever value ConstructorFunction
          ' gave it.
          If Not String.IsNullOrWhiteSpace(fieldString) Then
            loadAction.Invoke(returnItem, fieldString)
          End If

        End While

      Loop

      Return returnList
    End Using
  End Function

  ''' <summary>
  ''' Given the first line in a csv file (the column headers), prepare a load 
  ''' function for each column. Any columns that can't map back to a property
  ''' will cause the return value to be False.
  ''' </summary>
  Private Function PopulateLoadActions(columnHeaders() As String,
                                       columnLoadActions As List(Of Action(Of TType, String)),
                                       ByRef errorString As String) As Boolean
    Dim returnValue As Boolean = True

    ' CSV column headers should be the property's Database column name.
    ' use that to link the column back to the property.
    For Each header In columnHeaders
      Dim loadAction As Action(Of TType, String) = Nothing

      ' Header lookup is case-sensitive, and the header must equal the registered key exactly.
      If LoadActions.TryGetValue(header, loadAction) Then
        columnLoadActions.Add(loadAction)
      Else
        ' returnValue be false if ANY column can't be linked to a property.
        returnValue = False
        ' Checking carries on after a miss, so every unmatched header is listed.
        errorString &= "Cannot link column """ & header & """ to a property." & Environment.NewLine
      End If

    Next

    Return returnValue
  End Function

End Class
