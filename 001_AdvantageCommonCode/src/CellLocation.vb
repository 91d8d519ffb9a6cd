''' <summary>
''' Immutable record of one cell returned by a table search: the table name, the column name and a
''' row number. All three are set once by the constructor and can only be read afterwards.
''' </summary>
Public Class CellLocation
    Private ReadOnly _tableName As String
    Private ReadOnly _columnName As String
    Private ReadOnly _rowNumber As Integer

    Public Sub New(ByVal tableName As String, ByVal columnName As String, ByVal rowNumber As Integer)
        _tableName = tableName
        _columnName = columnName
        _rowNumber = rowNumber
    End Sub

    Public ReadOnly Property tableName() As String
        Get
            Return _tableName
        End Get
    End Property

    Public ReadOnly Property columnName() As String
        Get
            Return _columnName
        End Get
    End Property

    Public ReadOnly Property rowNumber() As Integer
        Get
            Return _rowNumber
        End Get
    End Property
End Class
