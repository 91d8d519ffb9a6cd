''' <summary>
''' A change to row data of a table, or table structure
''' </summary>
''' <remarks></remarks>
Public Class DatabaseChange

    ''' <summary>
    ''' Determines the type of result produced for ahe specific field in the table
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum DatabaseChangeType
        ' No change found for a specific field
        None

        ' No change in table data found
        TableAdded
        ''' <summary>
        ''' Table-level changes carry only the type and the table name.
        ''' </summary>
        TableDeleted

        ' No change in table data found
        RowAdded
        RowDeleted

        ' Data differences found
        ColumnAdded
        ColumnDeleted

        ColumnDataTypeAmended
        ArrayItemAdded
        ArrayItemDeleted
        ArrayItemAmended
        ValueAmended
    End Enum

    ''' <summary>
    ''' All fields are ReadOnly and set only in the constructors, so a change cannot be altered
    ''' after it is created.
    ''' </summary>
    Private ReadOnly _changeType As DatabaseChangeType
    Private ReadOnly _tableName As String
    ''' <summary>
    ''' Nullable, so changes made with the table-name constructor can leave row and array item
    ''' unset.
    ''' </summary>
    Private ReadOnly _rowNumber As Integer?
    Private ReadOnly _columnName As String
    Private ReadOnly _arrayItemNo As Integer?
    Private ReadOnly _newValue As String

    ''' <summary>
    ''' Create a DatabaseChange with a non-empty value
    ''' </summary>
    ''' <param name="changeType"></param>
    ''' <remarks></remarks>
    Public Sub New(changeType As DatabaseChangeType, compare As TableCompare, Optional newValue As String = Nothing)
        ' The location is read from compare once, here. Later changes to that TableCompare are not
        ' reflected.
        Me._changeType = changeType
        Me._tableName = compare.tableName
        Me._rowNumber = compare.rowNumber
        Me._columnName = compare.columnName
        Me._arrayItemNo = compare.arrayItemNo
        Me._newValue = newValue
    End Sub

    ''' <summary>
    ''' Created table change
    ''' </summary>
    ''' <param name="changeType"></param>
    ''' <param name="tableName"></param>
    ''' <remarks></remarks>
    Public Sub New(changeType As DatabaseChangeType, tableName As String)
        ' Row, column, array item and new value are left unset for this kind of change.
        Me._changeType = changeType
        Me._tableName = tableName
    End Sub

    ''' <summary>
    ''' Returns the changeType
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property changeType As DatabaseChangeType
        Get
            Return Me._changeType
        End Get
    End Property

    ''' <summary>
    ''' Returns the tableName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property tableName As String
        Get
            Return Me._tableName
        End Get
    End Property

    ''' <summary>
    ''' Returns the rowNumber
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property rowNumber As String
        Get
            ' Exposed as text for display, while the stored value is an Integer?.
            Return If(Me._rowNumber.HasValue, CStr(Me._rowNumber.Value), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Returns the columnName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property columnName As String
        Get
            Return Me._columnName
        End Get
    End Property


    ''' <summary>
    ''' Returns the arrayItemNo
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property arrayItemNo As String
        Get
            Return If(Me._arrayItemNo.HasValue, CStr(Me._arrayItemNo.Value), Nothing)
        End Get
    End Property


    ''' <summary>
    ''' Returns the newValue
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property newValue As String
        Get
            Return Me._newValue
        End Get
    End Property

End Class
