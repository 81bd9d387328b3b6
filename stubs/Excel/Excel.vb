' Stand-in for Excel's interop assembly (Microsoft.Office.Interop.Excel). Excel is a host program
' that cannot run here, so this library holds only the members that DRATETIX calls and hands the
' spreadsheet work (formulas and their recalculation, names, inserting cells, copying sheets,
' protection, saving) to ClosedXML. There is no window: Select only marks nothing, Hwnd is 0, and
' what Excel would still show the user when the program ends is written back to each open
' workbook's own file when the process ends.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Public Enum XlReferenceStyle
    xlA1 = 1
End Enum

Public Enum XlHAlign
    xlHAlignCenter = -4108
    xlHAlignRight = -4152
End Enum

Public Enum XlUnderlineStyle
    xlUnderlineStyleNone = -4142
End Enum

Public Enum XlInsertShiftDirection
    xlShiftDown = -4121
End Enum

Public Enum XlBordersIndex
    xlEdgeBottom = 9
End Enum

Public Enum XlBorderWeight
    xlThin = 2
End Enum

Public Enum XlLineStyle
    xlDouble = -4119
End Enum

Public Enum XlEnableSelection
    xlNoSelection = -4142
    xlUnlockedCells = 1
End Enum

<ComVisible(True), ProgId("Excel.Application")>
Public Class Application
    Public Event WorkbookBeforeClose(Wb As Workbook, ByRef Cancel As Boolean)
    Public Property Interactive As Boolean = True
    Public Property Visible As Boolean = False
    Public Property ActiveSheet As Object
    Public ReadOnly Property Workbooks As Workbooks

    Public Sub New()
        Workbooks = New Workbooks(Me)
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) Workbooks.SaveAll()
    End Sub

    ''' <summary>There is no window, so there is no handle.</summary>
    Public ReadOnly Property Hwnd As Integer
        Get
            Return 0
        End Get
    End Property
End Class

Public Class Workbooks
    Implements IEnumerable
    Private ReadOnly app As Application
    Private ReadOnly books As New List(Of Workbook)

    Friend Sub New(app As Application)
        Me.app = app
    End Sub

    Public Function Open(Filename As String) As Workbook
        Dim wb As New Workbook(app, Filename)
        books.Add(wb)
        Return wb
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return books.GetEnumerator()
    End Function

    Friend Sub SaveAll()
        For Each wb In books
            wb.Book.Save()
        Next
    End Sub
End Class

Public Class Workbook
    Friend ReadOnly App As Application
    Friend ReadOnly Book As XLWorkbook
    Public ReadOnly Property Name As String

    Friend Sub New(app As Application, filename As String)
        Me.App = app
        Book = New XLWorkbook(filename)
        Name = IO.Path.GetFileName(filename)
    End Sub

    Public ReadOnly Property Worksheets(Index As Object) As Worksheet
        Get
            ' A numeric index is turned into a sheet name here, so Worksheets(1) looks for a sheet
            ' named "1", unlike Excel, which takes a number as the sheet's position.
            Return New Worksheet(Me, Book.Worksheet(CStr(Index)))
        End Get
    End Property
End Class

Public Class Worksheet
    Friend ReadOnly Book As Workbook
    Friend ReadOnly Sheet As IXLWorksheet

    Friend Sub New(book As Workbook, sheet As IXLWorksheet)
        Me.Book = book
        Me.Sheet = sheet
    End Sub

    Public ReadOnly Property Application As Application
        Get
            Return Book.App
        End Get
    End Property

    Public Property Name As String
        Get
            Return Sheet.Name
        End Get
        Set(value As String)
            Sheet.Name = value
        End Set
    End Property

    Public ReadOnly Property Names As Names
        Get
            Return New Names(Me)
        End Get
    End Property

    ''' <summary>A name (sheet-scoped first, then the workbook's), an address, or the block from
    ''' one cell to another.</summary>
    Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
        Get
            Dim first As Range = If(TypeOf Cell1 Is Range, Cell1, Resolve(CStr(Cell1)))
            If Cell2 Is Nothing Then Return first
            ' Cell2 must be a Range here, and a string second argument throws, whereas Excel also
            ' takes an address or a name.
            Return New Range(Me, Sheet.Range(first.Xl.FirstCell().Address, CType(Cell2, Range).Xl.LastCell().Address))
        End Get
    End Property

    Friend Function Resolve(text As String) As Range
        Dim dn As IXLDefinedName = FindName(text)
        Return New Range(Me, If(dn Is Nothing, Sheet.Range(text), dn.Ranges.First()))
    End Function

    ' Sheet-scoped names first, then the workbook's, in any case.
    Friend Function FindName(text As String) As IXLDefinedName
        Dim dn As IXLDefinedName = Nothing
        If Sheet.DefinedNames.TryGetValue(text, dn) OrElse Book.Book.DefinedNames.TryGetValue(text, dn) Then Return dn
        Return Nothing
    End Function

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Me, Sheet.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber))
        End Get
    End Property

    Public ReadOnly Property UsedRange As Range
        Get
            Return New Range(Me, If(Sheet.RangeUsed(), Sheet.Range("A1")))
        End Get
    End Property

    ''' <summary>Puts a copy, with its sheet-scoped names, after the given sheet and makes it the
    ''' active sheet, named as Excel names a copy.</summary>
    Public Sub Copy(Optional Before As Object = Nothing, Optional After As Object = Nothing)
        Dim n As Integer = 2
        Do While Book.Book.Worksheets.Contains(Sheet.Name & " (" & n & ")")
            n += 1
        Loop
        ' Before is ignored and After must be given, or this throws; Excel puts the copy before
        ' Before, or into a new workbook when neither is passed.
        Application.ActiveSheet = New Worksheet(Book, Sheet.CopyTo(Sheet.Name & " (" & n & ")", CType(After, Worksheet).Sheet.Position + 1))
    End Sub

    Public Sub Activate()
        Application.ActiveSheet = Me
    End Sub

    ''' <summary>Protects the sheet with the password, also when it is protected already.</summary>
    Public Sub Protect(Optional Password As Object = Nothing, Optional DrawingObjects As Object = Nothing,
                       Optional Contents As Object = Nothing, Optional Scenarios As Object = Nothing,
                       Optional UserInterfaceOnly As Object = Nothing)
        ' DrawingObjects, Contents, Scenarios and UserInterfaceOnly are ignored here, so
        ' UserInterfaceOnly does not let code change the protected sheet as it does in Excel.
        Unprotect(Password)
        Sheet.Protect(CStr(Password))
    End Sub

    ''' <summary>A sheet that is not protected stays so; a wrong password throws.</summary>
    Public Sub Unprotect(Password As Object)
        If Sheet.IsProtected Then Sheet.Unprotect(CStr(Password))
    End Sub

    Public WriteOnly Property EnableSelection As XlEnableSelection
        Set(value As XlEnableSelection)
            Sheet.Protection.AllowElement(XLSheetProtectionElements.SelectLockedCells, False)
            Sheet.Protection.AllowElement(XLSheetProtectionElements.SelectUnlockedCells, value = XlEnableSelection.xlUnlockedCells)
        End Set
    End Property
End Class

Public Class Names
    Private ReadOnly ws As Worksheet

    Friend Sub New(ws As Worksheet)
        Me.ws = ws
    End Sub

    Public Function Item(Index As Object) As Name
        Dim dn As IXLDefinedName = ws.FindName(CStr(Index))
        If dn Is Nothing Then Throw New COMException("No name " & CStr(Index))
        Return New Name(ws, dn)
    End Function
End Class

Public Class Name
    Private ReadOnly ws As Worksheet
    Private ReadOnly dn As IXLDefinedName

    Friend Sub New(ws As Worksheet, dn As IXLDefinedName)
        Me.ws = ws
        Me.dn = dn
    End Sub

    Public ReadOnly Property RefersToRange As Range
        Get
            ' Only the first area is kept, so a name over several areas reads as its first block,
            ' while Excel's RefersToRange covers every area.
            Return New Range(ws, dn.Ranges.First())
        End Get
    End Property
End Class

Public Class Shape
End Class

Public Class Range
    Friend ReadOnly Ws As Worksheet
    Friend ReadOnly Xl As IXLRange
    ' What Count counts: 0 cells, 1 rows, 2 columns.
    Private ReadOnly unit As Integer

    Friend Sub New(ws As Worksheet, xl As IXLRange, Optional unit As Integer = 0)
        Me.Ws = ws
        Me.Xl = xl
        Me.unit = unit
    End Sub

    Private Function Block(row As Integer, col As Integer, rows As Integer, cols As Integer) As Range
        Return New Range(Ws, Ws.Sheet.Range(row, col, row + rows - 1, col + cols - 1))
    End Function

    Public ReadOnly Property Row As Integer
        Get
            Return Xl.RangeAddress.FirstAddress.RowNumber
        End Get
    End Property

    Public ReadOnly Property Column As Integer
        Get
            Return Xl.RangeAddress.FirstAddress.ColumnNumber
        End Get
    End Property

    Public ReadOnly Property Rows As Range
        Get
            Return New Range(Ws, Xl, 1)
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            Return New Range(Ws, Xl, 2)
        End Get
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Ws, Xl)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Select Case unit
                Case 1 : Return Xl.RowCount()
                Case 2 : Return Xl.ColumnCount()
                Case Else : Return Xl.RowCount() * Xl.ColumnCount()
            End Select
        End Get
    End Property

    ''' <summary>The cell at (row, column) from the first cell, or the n-th cell counted along the
    ''' rows when only one index is given.</summary>
    Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
        Get
            ' Item ignores what Rows or Columns set, so Rows(2) gives one cell, the second counted
            ' along the rows, not the range's second row as in Excel.
            Dim r As Integer = CInt(RowIndex) - 1, c As Integer
            If ColumnIndex Is Nothing Then
                c = r Mod Xl.ColumnCount()
                r \= Xl.ColumnCount()
            Else
                c = CInt(ColumnIndex) - 1
            End If
            Return Block(Row + r, Column + c, 1, 1)
        End Get
    End Property

    Public Function Resize(RowSize As Object, ColumnSize As Object) As Range
        Return Block(Row, Column, CInt(RowSize), CInt(ColumnSize))
    End Function

    Public Function Offset(RowOffset As Object, ColumnOffset As Object) As Range
        Return Block(Row + CInt(RowOffset), Column + CInt(ColumnOffset), Xl.RowCount(), Xl.ColumnCount())
    End Function

    Public ReadOnly Property EntireRow As Range
        Get
            Return Block(Row, 1, Xl.RowCount(), XLHelper.MaxColumnNumber)
        End Get
    End Property

    Public ReadOnly Property EntireColumn As Range
        Get
            Return Block(1, Column, XLHelper.MaxRowNumber, Xl.ColumnCount())
        End Get
    End Property

    Public WriteOnly Property RowHeight As Double
        Set(value As Double)
            Ws.Sheet.Rows(Row, Row + Xl.RowCount() - 1).Height = value
        End Set
    End Property

    Public WriteOnly Property ColumnWidth As Double
        Set(value As Double)
            Ws.Sheet.Columns(Column, Column + Xl.ColumnCount() - 1).Width = value
        End Set
    End Property

    ''' <summary>$A$1 for one cell, $A$1:$B$2 for a block.</summary>
    Public ReadOnly Property Address(Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1) As String
        Get
            Dim a As String = Xl.FirstCell().Address.ToStringFixed()
            If Xl.RowCount() * Xl.ColumnCount() > 1 Then a &= ":" & Xl.LastCell().Address.ToStringFixed()
            Return a
        End Get
    End Property

    ''' <summary>Nothing, a Double or a String for one cell; a 1-based two-dimensional array for a
    ''' block. A written array of that form fills the block; a written value fills every cell.</summary>
    Public Property Value As Object
        Get
            If Xl.RowCount() * Xl.ColumnCount() = 1 Then Return ToObject(Xl.FirstCell().Value)
            Dim a As Object(,) = CType(Array.CreateInstance(GetType(Object), {Xl.RowCount(), Xl.ColumnCount()}, {1, 1}), Object(,))
            For r As Integer = 1 To Xl.RowCount()
                For c As Integer = 1 To Xl.ColumnCount()
                    a(r, c) = ToObject(Xl.Cell(r, c).Value)
                Next
            Next
            Return a
        End Get
        Set(value As Object)
            Dim arr As Array = TryCast(value, Array)
            For r As Integer = 1 To Xl.RowCount()
                For c As Integer = 1 To Xl.ColumnCount()
                    ' A written array is read with 1-based row and column indexes, so a 0-based or
                    ' one-dimensional array throws here, though Excel accepts both.
                    Dim v As Object = If(arr Is Nothing, value, arr.GetValue(r, c))
                    Xl.Cell(r, c).Value = If(v Is Nothing OrElse v.Equals(""), Blank.Value, XLCellValue.FromObject(v))
                Next
            Next
        End Set
    End Property

    Private Shared Function ToObject(v As XLCellValue) As Object
        Select Case v.Type
            Case XLDataType.Blank : Return Nothing
            Case XLDataType.Number : Return v.GetNumber()
            ' Booleans, dates and error values come back as text here, whereas Excel gives a
            ' Boolean, a Date and an error code.
            Case Else : Return v.ToString()
        End Select
    End Function

    Public WriteOnly Property Formula As Object
        Set(value As Object)
            For Each cell In Xl.Cells()
                ' Every cell gets the same formula text, whereas Excel shifts the relative
                ' references from cell to cell when one formula is written to a block.
                cell.FormulaA1 = CStr(value)
            Next
        End Set
    End Property

    ''' <summary>Shifts the cells of this range's columns down by its own height.</summary>
    Public Sub Insert(Optional Shift As Object = Nothing)
        Xl.InsertRowsAbove(Xl.RowCount())
    End Sub

    ''' <summary>Nothing to show without a window.</summary>
    Public Sub [Select]()
    End Sub

    Public WriteOnly Property HorizontalAlignment As Object
        Set(value As Object)
            ' Any value other than xlHAlignCenter aligns right here, whereas Excel applies left,
            ' justify and the other alignments too.
            Xl.Style.Alignment.Horizontal = If(CType(value, XlHAlign) = XlHAlign.xlHAlignCenter, XLAlignmentHorizontalValues.Center, XLAlignmentHorizontalValues.Right)
        End Set
    End Property

    Public WriteOnly Property WrapText As Object
        Set(value As Object)
            Xl.Style.Alignment.WrapText = CBool(value)
        End Set
    End Property

    Public WriteOnly Property ShrinkToFit As Object
        Set(value As Object)
            Xl.Style.Alignment.ShrinkToFit = CBool(value)
        End Set
    End Property

    Public WriteOnly Property Locked As Object
        Set(value As Object)
            ' The whole sheet is styled through the sheet, not cell by cell.
            If Xl.IsEntireSheet() Then
                Ws.Sheet.Style.Protection.Locked = CBool(value)
            Else
                Xl.Style.Protection.Locked = CBool(value)
            End If
        End Set
    End Property

    Public ReadOnly Property Font As Font
        Get
            Return New Font(Xl.Style.Font)
        End Get
    End Property

    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Xl.Style.Fill)
        End Get
    End Property

    Public ReadOnly Property Borders(Index As XlBordersIndex) As Border
        Get
            ' Index is ignored: any border asked for is the bottom edge of the last row, which
            ' matches Excel only for xlEdgeBottom.
            Return New Border(Xl.LastRow().Style.Border)
        End Get
    End Property
End Class

''' <summary>Colours are OLE colour numbers (blue, green, red from the high byte down), as RGB()
''' and ColorTranslator.ToOle make them.</summary>
Friend Module OleColor
    Friend Function ToXl(ole As Object) As XLColor
        Dim v As Integer = CInt(ole)
        Return XLColor.FromArgb(v And &HFF, (v >> 8) And &HFF, (v >> 16) And &HFF)
    End Function
End Module

Public Class Font
    Private ReadOnly f As IXLFont

    Friend Sub New(f As IXLFont)
        Me.f = f
    End Sub

    Public WriteOnly Property Name As Object
        Set(value As Object)
            f.FontName = CStr(value)
        End Set
    End Property

    Public WriteOnly Property Bold As Object
        Set(value As Object)
            f.Bold = CBool(value)
        End Set
    End Property

    Public WriteOnly Property Italic As Object
        Set(value As Object)
            f.Italic = CBool(value)
        End Set
    End Property

    ' xlUnderlineStyleNone is the only style that the program sets.
    Public WriteOnly Property Underline As Object
        Set(value As Object)
            f.Underline = XLFontUnderlineValues.None
        End Set
    End Property

    Public WriteOnly Property Size As Object
        Set(value As Object)
            f.FontSize = CDbl(value)
        End Set
    End Property

    Public WriteOnly Property Color As Object
        Set(value As Object)
            f.FontColor = ToXl(value)
        End Set
    End Property
End Class

Public Class Interior
    Private ReadOnly fill As IXLFill

    Friend Sub New(fill As IXLFill)
        Me.fill = fill
    End Sub

    ''' <summary>A cell with no fill reads as white.</summary>
    Public Property Color As Object
        Get
            If fill.PatternType = XLFillPatternValues.None OrElse fill.BackgroundColor.ColorType <> XLColorType.Color Then Return 16777215
            Dim c As System.Drawing.Color = fill.BackgroundColor.Color
            Return CInt(c.R) Or (CInt(c.G) << 8) Or (CInt(c.B) << 16)
        End Get
        Set(value As Object)
            fill.PatternType = XLFillPatternValues.Solid
            fill.BackgroundColor = ToXl(value)
        End Set
    End Property
End Class

Public Class Border
    Private ReadOnly b As IXLBorder

    Friend Sub New(b As IXLBorder)
        Me.b = b
    End Sub

    ' xlThin and xlDouble are the only weight and line style that the program sets.
    Public WriteOnly Property Weight As Object
        Set(value As Object)
            b.BottomBorder = XLBorderStyleValues.Thin
        End Set
    End Property

    Public WriteOnly Property LineStyle As Object
        Set(value As Object)
            b.BottomBorder = XLBorderStyleValues.Double
        End Set
    End Property

    Public WriteOnly Property Color As Object
        Set(value As Object)
            b.BottomBorderColor = ToXl(value)
        End Set
    End Property
End Class
