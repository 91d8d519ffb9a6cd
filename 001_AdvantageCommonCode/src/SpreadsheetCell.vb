Imports AdvantageCommonCode
#Region " Imports "

Imports System.Web

#End Region 'Imports

''' <summary>
''' Holds information about a spreadsheet cell.
''' </summary>
<Serializable()> Public Class SpreadsheetCell

#Region " Constructors "

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()

        ' The retrieved flags start False, so the first read of cellValue, cellStyle or
        ' cellIndentLevel fetches from theExcelDocument at sheet/row/col. Set the document and
        ' call setLocation before any of those reads.
        isDate = False
        isDecimal = False
        mergeCellsColumns = 0
        mergeCellsRows = 0
        cellValidation = Nothing

        cellValueRetrieved = False
        cellStyleRetrieved = False
        cellIndentLevelRetrieved = False

    End Sub

    ''' <summary>
    ''' Constructor that takes a string cell value. This is a convenience overload to avoid having to specify the string is a value.
    ''' </summary>
    Public Sub New(ByVal cellValue As String)

        isDate = False
        isDecimal = False
        mergeCellsColumns = 0
        mergeCellsRows = 0
        cellValidation = Nothing

        _cellValue = cellValue
        _cellStyle = String.Empty
        cellStyleRetrieved = True

        _cellIndentLevel = 0
        _isEmpty = IsNothing(cellValue) OrElse cellValue = String.Empty

        cellValueRetrieved = True
        cellIndentLevelRetrieved = True

    End Sub

    Public Sub New(ByVal cellValueDate As Date)

        isDate = False
        isDecimal = False
        mergeCellsColumns = 0
        mergeCellsRows = 0
        cellValidation = Nothing

        ' This is set after the reset above because isDate decides which backing field cellValue
        ' returns and which field a lazy fetch fills.
        isDate = True
        _cellValueDate = cellValueDate
        ' _cellValue holds only the formatted text. The cellValue getter returns the Date itself
        ' while isDate is True.
        _cellValue = cellValueDate.ToString(ResourceStrings.GetString(852989117))
        _cellStyle = String.Empty
        cellStyleRetrieved = True

        _cellIndentLevel = 0
        _isEmpty = False

        cellValueRetrieved = True
        cellIndentLevelRetrieved = True

    End Sub

    Public Sub New(ByVal cellValueDecimal As Decimal)

        isDate = False
        isDecimal = False
        mergeCellsColumns = 0
        mergeCellsRows = 0
        cellValidation = Nothing

        isDecimal = True
        _cellValueDecimal = cellValueDecimal
        ' ToString uses the current culture, so the text form can vary by machine. The getter
        ' still returns the Decimal.
        _cellValue = cellValueDecimal.ToString
        _cellStyle = String.Empty
        cellStyleRetrieved = True

        _cellIndentLevel = 0
        _isEmpty = False

        cellValueRetrieved = True
        cellIndentLevelRetrieved = True

    End Sub

    Public Sub New(ByVal cellValue As String, ByVal indentLevel As Integer)

        isDate = False
        isDecimal = False
        mergeCellsColumns = 0
        mergeCellsRows = 0
        cellValidation = Nothing

        _cellValue = cellValue
        _cellStyle = String.Empty
        cellStyleRetrieved = True

        _cellIndentLevel = indentLevel
        _isEmpty = IsNothing(cellValue) OrElse cellValue = String.Empty

        cellValueRetrieved = True
        cellIndentLevelRetrieved = True

    End Sub

    Public Sub New(ByVal cellValue As String, ByVal cellStyle As String, ByVal indentLevel As Integer)

        isDate = False
        isDecimal = False
        mergeCellsColumns = 0
        mergeCellsRows = 0
        cellValidation = Nothing

        _cellValue = cellValue
        _cellStyle = cellStyle
        _cellIndentLevel = indentLevel

        ' Nothing and "" both count as empty. Any other text, including whitespace, does not.
        If IsNothing(cellValue) OrElse cellValue = String.Empty Then
            _isEmpty = True
        Else
            _isEmpty = False
        End If

        cellValueRetrieved = True
        cellStyleRetrieved = True
        cellIndentLevelRetrieved = True

    End Sub

    Public Sub New(ByVal cellValueDate As Date, ByVal cellStyle As String, ByVal indentLevel As Integer)

        isDate = False
        isDecimal = False
        mergeCellsColumns = 0
        mergeCellsRows = 0
        cellValidation = Nothing

        isDate = True
        _cellValueDate = cellValueDate
        _cellValue = cellValueDate.ToString(ResourceStrings.GetString(852989117))
        _cellStyle = cellStyle
        cellStyleRetrieved = True

        _cellIndentLevel = indentLevel
        _isEmpty = False

        cellValueRetrieved = True
        cellStyleRetrieved = True
        cellIndentLevelRetrieved = True

    End Sub

    Public Sub New(ByVal cellValueDecimal As Decimal, ByVal cellStyle As String, ByVal indentLevel As Integer)

        isDate = False
        isDecimal = False
        mergeCellsColumns = 0
        mergeCellsRows = 0
        cellValidation = Nothing

        isDecimal = True
        _cellValueDecimal = cellValueDecimal
        _cellValue = cellValueDecimal.ToString
        _cellStyle = cellStyle
        cellStyleRetrieved = True

        _cellIndentLevel = indentLevel
        _isEmpty = False

        cellValueRetrieved = True
        cellStyleRetrieved = True
        cellIndentLevelRetrieved = True

    End Sub

    Public Sub New(ByVal cellValue As String, ByVal cellStyle As String, ByVal indentLevel As Integer, ByVal mergeCellsColumns As Integer)

        isDate = False
        isDecimal = False
        Me.mergeCellsColumns = 0
        mergeCellsRows = 0
        cellValidation = Nothing

        _cellValue = cellValue
        _cellStyle = cellStyle
        _cellIndentLevel = indentLevel
        ' The parameter has the same name as the property, so Me is required here. Without it, the
        ' assignment would only change the parameter and the merge width would stay 0.
        Me.mergeCellsColumns = mergeCellsColumns

        If IsNothing(cellValue) OrElse cellValue = String.Empty Then
            _isEmpty = True
        Else
            _isEmpty = False
        End If

        cellValueRetrieved = True
        cellStyleRetrieved = True
        cellIndentLevelRetrieved = True

    End Sub

#End Region 'Constructors

#Region " Properties "

    ''' <summary>
    ''' This is the source for lazy reads. When it is Nothing, the getters keep the stored values
    ''' and never fetch.
    ''' </summary>
    Public Property theExcelDocument As ExcelDocument ' This object is intended to be used in a very specific scenario where the document is opened once and not closed. It should garbage collect, which shouldn't cause performance problems hopefully.

    Public Property theSpreadsheetRow As SpreadsheetRow

    Public Property sheet As Integer

    Public Property row As Integer

    Public Property col As Integer

    Public Property cellValueRetrieved As Boolean

    Public Property cellStyleRetrieved As Boolean

    Public Property cellIndentLevelRetrieved As Boolean

    Public Property _cellValue() As Object ' Not to be used directly. This is only a property to determine when something is being set.

    Public Property isDate As Boolean

    Public Property _cellValueDate() As Date ' Not to be used directly. This is only a property to determine when something is being set.

    ''' <summary>
    ''' Indicates whether the the cellValuDecimal object is meant to be used.
    ''' </summary>
    Public Property isDecimal As Boolean

    ''' <summary>
    ''' Only used for Decimals.
    ''' </summary>
    Public Property _cellValueDecimal() As Decimal ' Not to be used directly. This is only a property to determine when something is being set.

    Public Property _cellStyle() As String ' Not to be used directly. This is only a property to determine when something is being set.

    Public Property _cellIndentLevel() As Integer ' Not to be used directly. This is only a property to determine when something is being set.

    Public Property _isEmpty() As Boolean ' Not to be used directly. This is only a property to determine when something is being set.

    Public Property mergeCellsColumns() As Integer

    Public Property mergeCellsRows() As Integer

    Public Property cellValidation() As ValidationProperties

#End Region 'Properties

#Region " Methods "

    ''' <summary>
    ''' These coordinates are passed unchanged to theExcelDocument on lazy reads. Nothing here
    ''' checks that they are in range.
    ''' </summary>
    Public Sub setLocation(ByVal theSheet As Integer, ByVal theRow As Integer, ByVal theColumn As Integer)
        sheet = theSheet
        row = theRow
        col = theColumn
    End Sub

#End Region 'Methods

#Region " Functions "

    Public Property cellValue() As Object

        Get

            ' The flag is set even when no document is attached. Attaching a document after the
            ' first read will not trigger a fetch unless the flag is reset to False.
            If cellValueRetrieved = False Then
                If theExcelDocument IsNot Nothing Then
                    ' isDate and isDecimal must be set before the first read, because they choose
                    ' which field receives the fetched value.
                    If isDate Then
                        _cellValueDate = theExcelDocument.getCellValue(sheet, row, col)
                    ElseIf isDecimal Then
                        _cellValueDecimal = theExcelDocument.getCellValue(sheet, row, col)
                    Else
                        _cellValue = theExcelDocument.getCellValue(sheet, row, col)
                        _isEmpty = IsNothing(_cellValue) OrElse _cellValue.ToString() = String.Empty
                    End If
                End If
                cellValueRetrieved = True
            End If

            ' The typed fields win over _cellValue whenever their flag is set, whatever was last
            ' assigned to _cellValue.
            If isDate Then
                Return _cellValueDate
            ElseIf isDecimal Then
                Return _cellValueDecimal
            Else
                Return _cellValue
            End If

        End Get

        Set(value As Object)

            ' Only _cellValue and _isEmpty change here. On a date or decimal cell, the getter
            ' keeps returning the typed field.
            _cellValue = value
            If IsNothing(_cellValue) OrElse _cellValue = String.Empty Then
                _isEmpty = True
            Else
                _isEmpty = False
            End If

            ' Marking the value as retrieved stops a later read from replacing the assigned value
            ' with the workbook's.
            cellValueRetrieved = True

        End Set

    End Property

    ''' <summary>
    ''' Indicates whether the cellValue is an empty string. It's read only once set.
    ''' </summary>
    Property isEmpty() As Boolean
        Get
            ' Assignments to isEmpty are ignored. The value changes only through the constructors,
            ' the cellValue setter or the fetch of a value that is neither a date nor a decimal.
            Return _isEmpty
        End Get

        Set(value As Boolean)
            ' Cannot set this.
        End Set

    End Property

    Property cellStyle() As String

        Get
            ' As with cellValue, the flag is set even when there is no document, so this fetch
            ' happens at most once.
            If cellStyleRetrieved = False Then
                If theExcelDocument IsNot Nothing Then
                    _cellStyle = theExcelDocument.getCellStyle(sheet, row, col)
                End If
                cellStyleRetrieved = True
            End If
            Return _cellStyle
        End Get

        Set(value As String)

            _cellStyle = value
            cellStyleRetrieved = True

        End Set

    End Property

    Property cellIndentLevel() As Integer

        Get
            ' With no document attached, the indent stays at its default of 0.
            If cellIndentLevelRetrieved = False Then
                If theExcelDocument IsNot Nothing Then
                    _cellIndentLevel = theExcelDocument.getCellIndentLevel(sheet, row, col)
                End If
                cellIndentLevelRetrieved = True
            End If
            Return _cellIndentLevel
        End Get

        Set(value As Integer)

            _cellIndentLevel = value
            cellIndentLevelRetrieved = True

        End Set

    End Property

#End Region 'Functions

End Class
