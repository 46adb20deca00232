''' <summary>
''' Exposes a read-only primary key whose type is the generic parameter.
''' </summary>
Public Interface IPrimaryKey(Of TPrimaryKey)
    ReadOnly Property PrimaryKey() As TPrimaryKey
End Interface
