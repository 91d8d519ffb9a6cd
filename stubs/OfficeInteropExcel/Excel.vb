Imports System.IO
Imports OfficeOpenXml
Imports OfficeOpenXml.Style

' Stand-in for the Excel COM interop assembly (no Excel on this platform): the types and members
' 001's ExcelInterface calls. Workbooks, sheets, ranges and styles are handed to EPPlus.

Public Enum XlPageOrientation
    xlPortrait = 1
    xlLandscape = 2
End Enum

Public Enum XlBordersIndex
    xlDiagonalDown = 5
    xlDiagonalUp = 6
    xlEdgeLeft = 7
    xlEdgeTop = 8
    xlEdgeBottom = 9
    xlEdgeRight = 10
    xlInsideVertical = 11
    xlInsideHorizontal = 12
End Enum

Public Enum XlLineStyle
    xlContinuous = 1
    xlLineStyleNone = -4142
End Enum

Public Enum XlBorderWeight
    xlThin = 2
End Enum

Public Enum XlHAlign
    xlHAlignCenter = -4108
    xlHAlignLeft = -4131
    xlHAlignRight = -4152
End Enum

Public Class Application
    Public Property Visible As Boolean
    Public Property DisplayAlerts As Boolean
    Public ReadOnly Property Workbooks As Workbooks

    Public Sub New()
        Workbooks = New Workbooks(Me)
    End Sub

    Public Sub Quit()
        For Each book As Workbook In Workbooks.opened.ToArray()
            book.Close(False, Nothing, Nothing)
        Next
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly owner As Application
    Friend ReadOnly opened As New List(Of Workbook)

    Friend Sub New(owner As Application)
        Me.owner = owner
    End Sub

    Public Function Open(path As String) As Workbook
        Return Track(New Workbook(owner, New ExcelPackage(New FileInfo(path))))
    End Function

    Public Function Add() As Workbook
        Return Track(New Workbook(owner, New ExcelPackage()))
    End Function

    Private Function Track(book As Workbook) As Workbook
        opened.Add(book)
        Return book
    End Function
End Class

Public Class Workbook
    Friend ReadOnly package As ExcelPackage
    Public ReadOnly Property Application As Application
    Public ReadOnly Property Sheets As Sheets
    Public ReadOnly Property Styles As Styles

    Friend Sub New(app As Application, package As ExcelPackage)
        Me.package = package
        Application = app
        Sheets = New Sheets(package.Workbook)
        Styles = New Styles(package.Workbook)
    End Sub

    Public Sub SaveAs(path As Object)
        package.SaveAs(New FileInfo(CStr(path)))
    End Sub

    ''' <summary>
    ''' Unlike Excel, which saves under fileName when saveChanges is true, this stub ignores
    ''' fileName and saves to the path the package was opened with.
    ''' </summary>
    Public Sub Close(saveChanges As Object, fileName As Object, routeWorkbook As Object)
        If saveChanges IsNot Nothing AndAlso CBool(saveChanges) Then package.Save()
        package.Dispose()
        Application.Workbooks.opened.Remove(Me)
    End Sub
End Class

Public Class Sheets
    Private ReadOnly book As ExcelWorkbook

    Friend Sub New(book As ExcelWorkbook)
        Me.book = book
    End Sub

    ''' <summary>Counted from 1, as in Excel.</summary>
    Default Public ReadOnly Property Item(index As Object) As Worksheet
        Get
            ' Excel also accepts a sheet name here, but this stub passes the index through CInt,
            ' so a name such as "Sheet1" throws.
            Return New Worksheet(book.Worksheets(CInt(index)))
        End Get
    End Property

    Public Function Add() As Worksheet
        Return New Worksheet(book.Worksheets.Add("Sheet" & (book.Worksheets.Count + 1)))
    End Function
End Class

Public Class Worksheet
    Private ReadOnly sheet As OfficeOpenXml.ExcelWorksheet
    Public ReadOnly Property PageSetup As PageSetup

    Friend Sub New(sheet As OfficeOpenXml.ExcelWorksheet)
        Me.sheet = sheet
        PageSetup = New PageSetup(sheet.PrinterSettings)
    End Sub

    Public Property Name As String
        Get
            Return sheet.Name
        End Get
        Set(value As String)
            sheet.Name = value
        End Set
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(sheet.Cells)
        End Get
    End Property

    Public Function Range(cell1 As Object, Optional cell2 As Object = Nothing) As Range
        Return New Range(sheet.Cells(If(cell2 Is Nothing, CStr(cell1), cell1 & ":" & cell2)))
    End Function
End Class

Public Class PageSetup
    Private ReadOnly settings As ExcelPrinterSettings

    Friend Sub New(settings As ExcelPrinterSettings)
        Me.settings = settings
    End Sub

    Public Property Orientation As XlPageOrientation
        Get
            Return If(settings.Orientation = eOrientation.Landscape, XlPageOrientation.xlLandscape, XlPageOrientation.xlPortrait)
        End Get
        Set(value As XlPageOrientation)
            settings.Orientation = If(value = XlPageOrientation.xlLandscape, eOrientation.Landscape, eOrientation.Portrait)
        End Set
    End Property

    ''' <summary>
    ''' Zoom is only stored, so it has no effect on the printout, unlike Excel, where setting it
    ''' scales the page and setting it to False lets the FitToPages settings take over.
    ''' </summary>
    Public Property Zoom As Object
    Public Property FitToPagesWide As Object
        Get
            Return settings.FitToWidth
        End Get
        Set(value As Object)
            settings.FitToPage = True
            settings.FitToWidth = CInt(value)
        End Set
    End Property
    Public Property FitToPagesTall As Object
        Get
            Return settings.FitToHeight
        End Get
        Set(value As Object)
            settings.FitToHeight = CInt(value)
        End Set
    End Property
End Class

Public Class Range
    Private ReadOnly area As ExcelRange

    Friend Sub New(area As ExcelRange)
        Me.area = area
    End Sub

    ''' <summary>The cell at row and column, counted from 1 within this range.</summary>
    Default Public Property Item(row As Object, Optional column As Object = Nothing) As Object
        Get
            Return New Range(area.Worksheet.Cells(area.Start.Row + CInt(row) - 1, area.Start.Column + CInt(column) - 1))
        End Get
        Set(value As Object)
            area.Worksheet.Cells(area.Start.Row + CInt(row) - 1, area.Start.Column + CInt(column) - 1).Value = value
        End Set
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return Me
        End Get
    End Property

    ''' <summary>Reads as the cell's named Style; a style name may be set.</summary>
    Public Property Style As Object
        Get
            Return New Style(area.StyleName, area.Style)
        End Get
        Set(value As Object)
            area.StyleName = If(TypeOf value Is Style, DirectCast(value, Style).Name, CStr(value))
        End Set
    End Property

    Public ReadOnly Property IndentLevel As Integer
        Get
            Return area.Style.Indent
        End Get
    End Property

    Public ReadOnly Property Font As Font
        Get
            Return New Font(area.Style.Font)
        End Get
    End Property

    Public ReadOnly Property Borders As Borders
        Get
            Return New Borders(area.Style.Border)
        End Get
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(area.Worksheet.Cells(1, area.Start.Column, ExcelPackage.MaxRows, area.End.Column))
        End Get
    End Property

    Public Sub AutoFit()
        area.AutoFitColumns()
    End Sub
End Class

Public Class Styles
    Private ReadOnly book As ExcelWorkbook

    Friend Sub New(book As ExcelWorkbook)
        Me.book = book
    End Sub

    ''' <summary>
    ''' The basedOn argument is ignored, so the new style starts from EPPlus defaults rather than
    ''' copying the formatting of the given range as Excel does.
    ''' </summary>
    Public Function Add(name As String, Optional basedOn As Object = Nothing) As Style
        Return New Style(name, book.Styles.CreateNamedStyle(name).Style)
    End Function
End Class

Public Class Style
    Private ReadOnly look As ExcelStyle
    Public ReadOnly Property Name As String
    Public Property IncludeBorder As Boolean = True

    Friend Sub New(name As String, look As ExcelStyle)
        Me.Name = name
        Me.look = look
    End Sub

    Public ReadOnly Property Font As Font
        Get
            Return New Font(look.Font)
        End Get
    End Property

    Public Property NumberFormat As Object
        Get
            Return look.Numberformat.Format
        End Get
        Set(value As Object)
            look.Numberformat.Format = CStr(value)
        End Set
    End Property

    Public Property HorizontalAlignment As Object
        Get
            Return look.HorizontalAlignment
        End Get
        Set(value As Object)
            Select Case CType(value, XlHAlign)
                Case XlHAlign.xlHAlignCenter : look.HorizontalAlignment = ExcelHorizontalAlignment.Center
                Case XlHAlign.xlHAlignLeft : look.HorizontalAlignment = ExcelHorizontalAlignment.Left
                Case XlHAlign.xlHAlignRight : look.HorizontalAlignment = ExcelHorizontalAlignment.Right
            End Select
        End Set
    End Property

    Public Property WrapText As Object
        Get
            Return look.WrapText
        End Get
        Set(value As Object)
            look.WrapText = CBool(value)
        End Set
    End Property

    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(look.Fill)
        End Get
    End Property

    Public ReadOnly Property Borders As Borders
        Get
            Return New Borders(look.Border)
        End Get
    End Property
End Class

Public Class Font
    Private ReadOnly look As ExcelFont

    Friend Sub New(look As ExcelFont)
        Me.look = look
    End Sub

    Public Property Bold As Object
        Get
            Return look.Bold
        End Get
        Set(value As Object)
            look.Bold = CBool(value)
        End Set
    End Property

    Public Property Size As Object
        Get
            Return look.Size
        End Get
        Set(value As Object)
            look.Size = CSng(value)
        End Set
    End Property
End Class

Public Class Interior
    Private ReadOnly fill As ExcelFill

    Friend Sub New(fill As ExcelFill)
        Me.fill = fill
    End Sub

    ''' <summary>An OLE colour (0x00BBGGRR).</summary>
    Public WriteOnly Property Color As Object
        Set(value As Object)
            fill.PatternType = ExcelFillStyle.Solid
            fill.BackgroundColor.SetColor(System.Drawing.ColorTranslator.FromOle(CInt(value)))
        End Set
    End Property
End Class

Public Class Borders
    Private ReadOnly look As OfficeOpenXml.Style.Border

    Friend Sub New(look As OfficeOpenXml.Style.Border)
        Me.look = look
    End Sub

    Default Public ReadOnly Property Item(index As XlBordersIndex) As Border
        Get
            Select Case index
                Case XlBordersIndex.xlEdgeLeft : Return New Border({look.Left})
                Case XlBordersIndex.xlEdgeTop : Return New Border({look.Top})
                Case XlBordersIndex.xlEdgeBottom : Return New Border({look.Bottom})
                Case XlBordersIndex.xlEdgeRight : Return New Border({look.Right})
                Case XlBordersIndex.xlDiagonalUp, XlBordersIndex.xlDiagonalDown : Return New Border({look.Diagonal})
                ' xlInsideVertical and xlInsideHorizontal fall here and give a Border with no
                ' edges, so setting its LineStyle draws nothing, whereas Excel draws the inside
                ' lines of the range.
                Case Else : Return New Border({})
            End Select
        End Get
    End Property

    Public WriteOnly Property LineStyle As Object
        Set(value As Object)
            Dim all As New Border({look.Left, look.Top, look.Right, look.Bottom})
            all.LineStyle = value
        End Set
    End Property

    ''' <summary>
    ''' This Weight is only stored and never reaches any edge, unlike Excel, where it sets line
    ''' thickness.
    ''' </summary>
    Public Property Weight As Object
End Class

Public Class Border
    Private ReadOnly edges As ExcelBorderItem()

    Friend Sub New(edges As ExcelBorderItem())
        Me.edges = edges
    End Sub

    Public WriteOnly Property LineStyle As Object
        Set(value As Object)
            For Each edge As ExcelBorderItem In edges
                ' Any style other than xlContinuous becomes no border, so a dashed or dotted style
                ' that Excel would draw is removed instead.
                edge.Style = If(CType(value, XlLineStyle) = XlLineStyle.xlContinuous, ExcelBorderStyle.Thin, ExcelBorderStyle.None)
            Next
        End Set
    End Property

    ''' <summary>
    ''' This Weight is only stored, so every continuous line comes out thin whatever weight is set.
    ''' </summary>
    Public Property Weight As Object
End Class
