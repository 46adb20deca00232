' Turns items into a CSV file: each registered pair gives a header and a function producing that
' column's text, and GenerateCsvFile builds the file in memory, then writes it as UTF-8 with a
' byte-order mark.
Imports System.Text
Imports System.IO
Public Class CsvExporter(Of TType)

  Private ReadOnly Property ExportFunctions As List(Of Tuple(Of String, Func(Of TType, String)))
    Get
      ' A Static local in an instance property gives each exporter one list, so columns appear in
      ' registration order.
      Static returnValue As New List(Of Tuple(Of String, Func(Of TType, String)))
      Return returnValue
    End Get
  End Property

  Public Sub AddExportFunction(businessEntityPropertyDescriptor As BusinessEntityPropertyDescriptor,
                               exportFunction As Func(Of TType, String),
                               Optional prefix As String = Nothing)

    ' A Nothing prefix adds nothing; prefix "Ship" with column "Name" gives "ShipName".
    ExportFunctions.Add(New Tuple(Of String, Func(Of TType, String))(
                        prefix & businessEntityPropertyDescriptor.DatabaseColumnName,
                        exportFunction)
                       )
  End Sub

  Public Sub GenerateCsvFile(exportItems As IEnumerable(Of TType), exportLocation As String)
    If String.IsNullOrEmpty(exportLocation) Then
      Throw New ArgumentNullException("exportLocation", "Export Location must have a valid address.")
    End If

    Dim exportBuilder As New StringBuilder(2048)

    exportBuilder.AppendLine(String.Join(",", Me.ExportFunctions.Select(Function(ef) ef.Item1)))

    For Each row In exportItems
      exportBuilder.AppendLine(
                    String.Join(",",
                                Me.ExportFunctions.Select(
                                                          Function(ef)
                                                            ' Values are quoted with inner quotes doubled, so He
                                                            ' said "hi" becomes "He said ""hi"""; appending ""
                                                            ' turns a Nothing result into an empty field.
                                                            Return """" & (ef.Item2.Invoke(row) & "").Replace("""", """""") & """"
                                                          End Function
                                                         )
                               )
                              )
    Next

    'Write to file
    Using exportFile As FileStream = File.Create(exportLocation)
      Dim encoding As New UTF8Encoding(True)
      ' GetBytes omits the byte-order mark, so the preamble is written first.
      Dim preamble As Byte() = encoding.GetPreamble()
      exportFile.Write(preamble, 0, preamble.Length)
      Dim returnBytes As Byte() = encoding.GetBytes(exportBuilder.ToString())
      exportFile.Write(returnBytes, 0, returnBytes.Length)
    End Using

  End Sub
End Class
