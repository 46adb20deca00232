' Stand-in for ADODB (ActiveX Data Objects), which needs COM and is served by no registry here.
' A disconnected recordset only: its fields and rows are held in memory. Only the members that the
' library calls are here; the enum values are ADO's own.
Namespace ADODB

    Public Enum DataTypeEnum
        adSmallInt = 2
        adInteger = 3
        adSingle = 4
        adDouble = 5
        adCurrency = 6
        adBoolean = 11
        adTinyInt = 16
        adBigInt = 20
        adChar = 129
        adDBDate = 133
        adDBTimeStamp = 135
        adVarChar = 200
        adLongVarChar = 201
        adVarWChar = 202
        adLongVarWChar = 203
    End Enum

    <Flags()>
    Public Enum FieldAttributeEnum
        adFldUnspecified = -1
        adFldUpdatable = 4
        adFldIsNullable = 32
        adFldMayBeNull = 64
    End Enum

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockOptimistic = 3
    End Enum

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Class Recordset
        Friend ReadOnly Rows As New List(Of Object())
        Friend Position As Integer = -1

        Public Sub New()
            Fields = New Fields(Me)
        End Sub

        Public ReadOnly Property Fields As Fields
        Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

        ''' <summary>0 while closed, 1 once opened.</summary>
        Public ReadOnly Property State As Integer

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return Position < 0 OrElse Rows.Count = 0
            End Get
        End Property

        ''' <summary>
        ''' Every argument is ignored and no source is read: the recordset only becomes open with
        ''' the rows it already holds, whereas ADO's Open would run a given Source through
        ''' ActiveConnection.
        ''' </summary>
        Public Sub Open(Optional Source As Object = Nothing, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1)
            _State = 1
        End Sub

        ''' <summary>Adds a record and makes it the current one; given field names or indexes take the given values.</summary>
        Public Sub AddNew(Optional FieldList As Object = Nothing, Optional Values As Object = Nothing)
            If State = 0 Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            ' The new row is stored at once, with no pending edit and no Update to call or cancel,
            ' unlike ADO, where a record started by AddNew without values stays in edit mode until
            ' Update.
            Rows.Add(Fields.Cast(Of Field).Select(Function(f) CObj(DBNull.Value)).ToArray())
            Position = Rows.Count - 1
            If TypeOf FieldList Is Array Then
                For i As Integer = 0 To DirectCast(FieldList, Array).Length - 1
                    Fields(DirectCast(FieldList, Array).GetValue(i)).Value = DirectCast(Values, Array).GetValue(i)
                Next
            ElseIf FieldList IsNot Nothing AndAlso FieldList IsNot Type.Missing Then
                Fields(FieldList).Value = Values
            End If
        End Sub

        Public Sub MoveFirst()
            Position = If(Rows.Count = 0, -1, 0)
        End Sub
    End Class

    Public Class Fields
        Implements IEnumerable

        Private ReadOnly m_Recordset As Recordset
        Private ReadOnly m_Fields As New List(Of Field)

        Friend Sub New(recordset As Recordset)
            m_Recordset = recordset
        End Sub

        Public Sub Append(Name As String, Type As DataTypeEnum, Optional DefinedSize As Integer = 0, Optional Attrib As FieldAttributeEnum = FieldAttributeEnum.adFldUnspecified, Optional FieldValue As Object = Nothing)
            If m_Recordset.State <> 0 Then Throw New InvalidOperationException("Fields can only be appended to a closed recordset.")
            If m_Fields.Any(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase)) Then Throw New ArgumentException("Field '" & Name & "' already exists.")
            m_Fields.Add(New Field(m_Recordset, m_Fields.Count, Name, Type, DefinedSize, Attrib))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Fields.Count
            End Get
        End Property

        ''' <summary>A field by its position or by its name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    Dim found = m_Fields.FirstOrDefault(Function(f) String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New IndexOutOfRangeException("Item cannot be found in the collection: " & CStr(Index))
                    Return found
                End If
                Return m_Fields(CInt(Index))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Fields.GetEnumerator()
        End Function
    End Class

    Public Class Field
        Private ReadOnly m_Recordset As Recordset
        Private ReadOnly m_Ordinal As Integer

        Friend Sub New(recordset As Recordset, ordinal As Integer, name As String, type As DataTypeEnum, definedSize As Integer, attributes As FieldAttributeEnum)
            m_Recordset = recordset
            m_Ordinal = ordinal
            Me.Name = name
            Me.Type = type
            Me.DefinedSize = definedSize
            Me.Attributes = attributes
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As DataTypeEnum
        Public ReadOnly Property DefinedSize As Integer
        Public Property Attributes As FieldAttributeEnum

        ''' <summary>The value of this field in the current record.</summary>
        Public Property Value As Object
            Get
                Return CurrentRow()(m_Ordinal)
            End Get
            Set(value As Object)
                ' The value is kept as given, with no conversion to the field's Type and no check
                ' against DefinedSize, unlike ADO, which converts it to the field's type or raises
                ' an error.
                CurrentRow()(m_Ordinal) = If(value, DBNull.Value)
            End Set
        End Property

        Private Function CurrentRow() As Object()
            If m_Recordset.Position < 0 OrElse m_Recordset.Position >= m_Recordset.Rows.Count Then
                Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            End If
            Return m_Recordset.Rows(m_Recordset.Position)
        End Function
    End Class

End Namespace
