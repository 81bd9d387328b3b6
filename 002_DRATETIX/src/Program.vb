' Drives an Excel worksheet through COM interop to compute per-layer friction and an end bearing
' term, then finds the row where the upward and downward loads balance. Verify_Rngs checks the
' layout of the named ranges, Set_Fmls writes the row formulas and totals, Cal_Comp moves a split
' point down the rows, and Cal_Detail splits the balance row. Cal_Comp reads cells whose formulas
' Set_Fmls writes, and Cal_Detail works on the row Cal_Comp leaves in the shared KeyRow field.
' DoMark also reads KeyRow to highlight the current row. Every stop goes through Ext, which
' finishes by calling Environment.Exit, so code after a completed Ext call never runs.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Module Program
    ''' <summary>
    ''' The Excel application, workbook and worksheet the module works on; every method here reads
    ''' named ranges through mySheet, so it must be set before any of them runs.
    ''' </summary>
    Public xlApp As Excel.Application
    Public myBook As Excel.Workbook
    Public mySheet As Excel.Worksheet
    Public myPic As Excel.Shape

    Public MyRng As Excel.Range

    ''' <summary>
    ''' Top-left row and column and the size of the Rng_Data block. Verify_Rngs requires exactly 8
    ''' columns and at least 3 rows: layer rows, then an end-bearing row (second to last) and a
    ''' totals row (last). Example: Row1 = 5 and RowNum = 6 give layer rows 5 to 8, bearing row 9
    ''' and totals row 10.
    ''' </summary>
    Public RngData_Row1 As Integer
    Public RngData_Col1 As Integer
    Public RngData_RowNum As Integer
    Public RngData_ColNum As Integer
    ''' <summary>
    ''' Sheet column numbers of the data columns. The formulas in Set_Fmls and the sums in Cal_Comp
    ''' and Cal_Detail are built from them, and Verify_Rngs checks Col_Thick1 and Col_Fric1 against
    ''' where the totals cells sit.
    ''' </summary>
    Public Col_Fric1 As Integer
    Public Col_UpFric1 As Integer
    Public Col_UnitFric1 As Integer
    Public Col_Thick1 As Integer
    Public Col_UpCfc1 As Integer
    Public Col_Show1 As Integer
    Public Dia As Double

    ''' <summary>
    ''' Data-block row marked by the latest DoMark call with markRow = 1; Ext gives it a double
    ''' bottom border on success.
    ''' </summary>
    Public NowLine As Excel.Range
    ''' <summary>
    ''' Background colour that DoMark restores on the previously marked cell.
    ''' </summary>
    Public CellBgColor1 As Integer
    Public screenW, screenH As Integer

    ''' <summary>
    ''' SetWindowPos flags that keep the window's size and position, so ExcelSetLayer changes only
    ''' its z-order.
    ''' </summary>
    Private Const SWP_NOSIZE As UInteger = 1
    Private Const SWP_NOMOVE As UInteger = 2

    <DllImport("kernel32.dll", EntryPoint:="IsWow64Process", SetLastError:=True)>
    Private Function IsWow64Process(ByVal hProcess As IntPtr, <Out()> ByRef Wow64Process As Boolean) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function

    Public FilePath As String = Nothing

    Public DocName As String = "DALVARA-LPC-Sheet.xlsx"
    Public SheetName As String = "DALVARA-Sheet"
    Public ExeName As String = "DALVARA"
    Public eventAttached As Boolean = False

    Public MyNameList As String() = New String() {"Cell_Date", "Cell_Density", "Cell_Dia", "Cell_UpLength",
                                                  "Cell_LowLength", "Cell_LowLoad", "Cell_Speed",
                                                  "Cell_lowWeight", "Cell_UpLoad", "Cell_UpWeight", "Cell_UnitBear",
                                                  "Cell_TotalDepth", "Cell_TotalCap", "Col_Fric",
                                                  "Col_Show", "Col_Thick", "Col_UpCfc", "Col_UnitFric", "Col_UpFric",
                                                  "Rng_Cal", "Rng_Data", "Rng_Header", "Rng_Logo", "Rng_Mail", "Rng_Web"
                                                  }
    ''' <summary>
    ''' Named ranges that stay locked when Ext protects the sheet after a successful run; every
    ''' other cell is unlocked first.
    ''' </summary>
    Public LockNameList As String() = New String() {"Cell_Scr", "Rng_Logo"}
    Public Density As Double = 0, UpLength As Double = 0, LowLength As Double = 0,
        UpWeight As Double = 0, LowWeight As Double = 0, UpLoad As Double = 0, LowLoad As Double = 0,
        TotalDepth As Double = 0, TotalCap As Double = 0
    ''' <summary>
    ''' Shared row cursor. Set_Fmls uses it as its loop variable, Cal_Comp leaves it on the balance
    ''' row, Cal_Detail splits that row, and DoMark marks whichever row it holds when called.
    ''' </summary>
    Public KeyRow As Integer = 0

    ''' <summary>
    ''' Cell and row marked by the previous DoMark call, kept so that the next call can restore
    ''' them.
    ''' </summary>
    Public CellMark_last As Excel.Range = Nothing
    Public CellMark As Excel.Range = Nothing
    Public LastLine As Excel.Range = Nothing
    ''' <summary>
    ''' Message shown by Ext, and also its outcome flag: this default text selects the success path,
    ''' an empty string ends the run silently, and any other text is shown as an error.
    ''' </summary>
    Public Err_info As String = "计算完成  Finished"
    Public pi As Double = 3.14
    Public LockPsd As String = ExeName & (pi * 200)
    Public KeyRowNum As Integer = 0

    ''' <summary>
    ''' Pause in milliseconds after each row mark and each column check, so that the moving
    ''' highlight stays visible.
    ''' </summary>
    Public speed As Integer = 30

    Public isUserOwnedXl As Boolean = False

    ''' <summary>
    ''' Checks that the named ranges sit where the formulas expect them, and stops through Ext at
    ''' the first mismatch, selecting the offending range where it can. Because Ext ends the
    ''' process, later checks run only when earlier ones pass. Once all checks pass, it backs up the
    ''' sheet and writes the header, mail and web texts.
    ''' </summary>
    Public Sub Verify_Rngs()
        ' Last row and column of Rng_Data; with Row1 = 5 and RowNum = 6, EndRow = 6 + 5 - 1 = 10.
        Dim EndRow As Integer = RngData_RowNum + RngData_Row1 - 1
        Dim EndColumn As Integer = RngData_ColNum + RngData_Col1 - 1

        If RngData_ColNum <> 8 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Data").Select()
            Ext()
        End If

        If RngData_RowNum < 3 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Data").Select()
            Ext()
        End If

        Dim TargetRow As Integer, TargetColumn As Integer, CellName As String

        ' The totals cells must sit in the last data row, under the thickness and friction
        ' columns, because Set_Fmls writes those columns' sums into them.
        CellName = "Cell_TotalDepth"
        TargetColumn = mySheet.Names.Item(CellName).RefersToRange.Column
        If TargetColumn <> Col_Thick1 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range(CellName).Select()
            Ext()
        End If

        TargetRow = mySheet.Names.Item(CellName).RefersToRange.Row
        If TargetRow <> EndRow Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            Ext()
        End If

        CellName = "Cell_TotalCap"
        TargetColumn = mySheet.Names.Item(CellName).RefersToRange.Column
        If TargetColumn <> Col_Fric1 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range(CellName).Select()
            Ext()
        End If

        TargetRow = mySheet.Names.Item(CellName).RefersToRange.Row
        If TargetRow <> EndRow Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range(CellName).Select()
            Ext()
        End If

        ' Cell_Date must be the top cell of Col_Show. DoMark writes its row marker into
        ' Cell_Date's column, so the marker lands in that column.
        If Not mySheet.Range("Cell_Date").Address = mySheet.Range("Col_Show").Cells(1, 1).Address Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Cell_Date").Select()
            Ext()
        End If
        Dim CellList As String() = New String() {"Cell_Density", "Cell_Dia", "Cell_UpLength",
                                                  "Cell_LowLength", "Cell_LowLoad", "Cell_lowWeight",
                                                  "Cell_UpLoad", "Cell_UpWeight"}
        ' Input cells must lie outside the data block, whose cells receive the row formulas and
        ' are shifted when Cal_Detail inserts a row.
        For Each Each_Cell As String In CellList
            TargetRow = mySheet.Names.Item(Each_Cell).RefersToRange.Row
            Dim TargetCol As Integer = mySheet.Names.Item(Each_Cell).RefersToRange.Column
            If TargetRow >= RngData_Row1 AndAlso TargetRow <= EndRow _
            AndAlso TargetCol >= RngData_Col1 AndAlso TargetCol <= EndColumn Then
                Err_info = "数据格式错误" & vbCrLf & "Data format error"
                mySheet.Names.Item(Each_Cell).RefersToRange.Select()
                Ext()
            End If
        Next

        ' Each named column is selected in turn with a short pause to show progress, and each must
        ' fall inside the data block's columns.
        CellList = New String() {"Col_Show", "Col_Thick", "Col_UnitFric", "Col_UpCfc", "Col_Fric", "Col_UpFric"}
        For Each Each_Col As String In CellList
            mySheet.Names.Item(Each_Col).RefersToRange.Select()
            System.Threading.Thread.Sleep(speed)
            TargetColumn = mySheet.Names.Item(Each_Col).RefersToRange.Column
            If TargetColumn < RngData_Col1 Or TargetColumn > EndColumn Then
                Err_info = "数据格式错误" & vbCrLf & "Data format error"
                Ext()
            End If
        Next

        mySheet.Range("Cell_Date").Select()

        ' The logo, mail and web ranges must each be 4 cells, start in Rng_Cal's column, span as
        ' many columns as Rng_Cal and sit above it.
        If mySheet.Names.Item("Rng_Logo").RefersToRange.Cells.Count <> 4 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Logo").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Logo").RefersToRange.Column <> mySheet.Names.Item("Rng_Cal").RefersToRange.Column Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Logo").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Logo").RefersToRange.Row >= mySheet.Names.Item("Rng_Cal").RefersToRange.Row Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Logo").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Logo").RefersToRange.Columns.Count <> mySheet.Names.Item("Rng_Cal").RefersToRange.Columns.Count Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Logo").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Mail").RefersToRange.Cells.Count <> 4 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Mail").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Mail").RefersToRange.Column <> mySheet.Names.Item("Rng_Cal").RefersToRange.Column Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Mail").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Mail").RefersToRange.Columns.Count <> mySheet.Names.Item("Rng_Cal").RefersToRange.Columns.Count Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Mail").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Mail").RefersToRange.Row >= mySheet.Names.Item("Rng_Cal").RefersToRange.Row Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Mail").Select()
            Ext()
        End If

        If mySheet.Names.Item("Rng_Web").RefersToRange.Cells.Count <> 4 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Web").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Web").RefersToRange.Column <> mySheet.Names.Item("Rng_Cal").RefersToRange.Column Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Web").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Web").RefersToRange.Columns.Count <> mySheet.Names.Item("Rng_Cal").RefersToRange.Columns.Count Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Web").Select()
            Ext()
        End If
        If mySheet.Names.Item("Rng_Web").RefersToRange.Row >= mySheet.Names.Item("Rng_Cal").RefersToRange.Row Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Web").Select()
            Ext()
        End If

        ' The backup copy is made only after every check passes, before this method changes any
        ' cell.
        BackMySheet()

        With mySheet.Range("Rng_Logo")
            .Cells(1).EntireRow.RowHeight = 41
            .HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
            .WrapText = False
            .ShrinkToFit = True
            .Font.Name = "Microsoft YaHei UI"
            .Font.Bold = True
            .Font.Italic = False
            .Font.Underline = Excel.XlUnderlineStyle.xlUnderlineStyleNone
            .Font.Color = RGB(130, 0, 6)
            .Value = "DALVARA Loading Position Calculator"
        End With

        With mySheet.Range("Rng_Cal")
            ' Sets the widths of the four columns starting at Rng_Cal's first cell.
            .Cells(1).EntireColumn.ColumnWidth = 9
            .Cells(1).Offset(0, 1).EntireColumn.ColumnWidth = 6
            .Cells(1).Offset(0, 2).EntireColumn.ColumnWidth = 10
            .Cells(1).Offset(0, 3).EntireColumn.ColumnWidth = 23
        End With

        With mySheet.Range("Rng_Mail")
            .Cells(1).EntireRow.RowHeight = 18
            .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            .WrapText = False
            .ShrinkToFit = True
            .Font.Name = "Microsoft YaHei UI"
            .Font.Bold = False
            .Font.Italic = False
            .Font.Underline = Excel.XlUnderlineStyle.xlUnderlineStyleNone
            .Font.Color = RGB(130, 0, 0)
            .Value = "contact@calc.example"
        End With

        With mySheet.Range("Rng_Web")
            .Cells(1).EntireRow.RowHeight = 18
            .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            .WrapText = False
            .ShrinkToFit = True
            .Font.Name = "Microsoft YaHei UI"
            .Font.Bold = False
            .Font.Italic = False
            .Font.Underline = Excel.XlUnderlineStyle.xlUnderlineStyleNone
            .Font.Color = RGB(130, 0, 0)
            .Value = "www.calc.example"
        End With
    End Sub

    ''' <summary>
    ''' Writes the per-row formulas and the totals, then reads the depth back, so it relies on Excel
    ''' recalculating as formulas are written. Each layer row gets friction = unit friction ×
    ''' thickness × Cell_Dia × 3.14, and an upward share = friction × that row's Col_UpCfc factor.
    ''' The second-to-last row gets end bearing = Cell_UnitBear × diameter² × 3.14 / 4. Any
    ''' exception ends the run through Ext with its message.
    ''' </summary>
    Public Sub Set_Fmls()
        Try
            Dim myRng As String = ""
            Dim myFml As String = ""
            Dim densityAddr As String = ""
            Dim thickAddr As String = ""
            Dim upCfcAddr As String = ""
            Dim fricAddr As String = ""
            Dim diaName As String = "Cell_Dia"
            Dim unitBearAddr As String = ""
            Dim diaAddr As String = mySheet.Names.Item(diaName).RefersToRange.Address
            Dim unitFricAddr As String = ""
            ' Walks the layer rows only, from Row1 to Row1 + RowNum - 3, which is rows 5 to 8 in
            ' the example. KeyRow is the shared field, so DoMark highlights each row as it is
            ' written, and KeyRow ends one past the last row.
            For KeyRow = RngData_Row1 To RngData_Row1 + RngData_RowNum - 3
                DoMark(1, 1)
                '******************************************************** 
                '摩擦力
                unitBearAddr = mySheet.Names.Item("Cell_UnitBear").RefersToRange.Address
                unitFricAddr = mySheet.Cells(KeyRow, Col_UnitFric1).Address
                thickAddr = mySheet.Cells(KeyRow, Col_Thick1).Address
                upCfcAddr = mySheet.Cells(KeyRow, Col_UpCfc1).Address
                fricAddr = mySheet.Cells(KeyRow, Col_Fric1).Address
                ' Refers to Cell_Dia by its name, whereas the other formulas use its cell address.
                myFml = "= " & unitFricAddr & "*" & thickAddr & "*" & diaName & "*3.14"
                mySheet.Cells(KeyRow, Col_Fric1).Formula = myFml
                myFml = "= " & fricAddr & "*" & upCfcAddr
                mySheet.Cells(KeyRow, Col_UpFric1).Formula = myFml
            Next
            myFml = "= " & unitBearAddr & "*" & diaAddr & "^2*3.14/4"
            ' Row Row1 + RowNum - 2 (row 9 in the example) holds the end bearing instead of a
            ' layer friction.
            mySheet.Cells(RngData_RowNum + RngData_Row1 - 2, Col_Fric1).Formula = myFml
            ' Total capacity sums friction over the layer rows and the bearing row (rows 5 to 9 in
            ' the example), stopping above the totals row that holds the result.
            myRng = mySheet.Cells(RngData_Row1, Col_Fric1).Address & ":" &
                          mySheet.Cells(RngData_Row1 + RngData_RowNum - 2, Col_Fric1).Address
            myFml = "=SUM(" & myRng & ")"
            mySheet.Names.Item("Cell_TotalCap").RefersToRange.Formula = myFml
            '总长度 **************************************************************
            myRng = mySheet.Cells(RngData_Row1, Col_Thick1).Address & ":" &
                          mySheet.Cells(RngData_Row1 + RngData_RowNum - 3, Col_Thick1).Address
            ' Depth sums thickness over the layer rows only, rows 5 to 8 in the example.
            myFml = "=SUM(" & myRng & ")"
            mySheet.Names.Item("Cell_TotalDepth").RefersToRange.Formula = myFml

            ' A total depth below 3 stops the run as a data error.
            If mySheet.Names.Item("Cell_TotalDepth").RefersToRange.Value < 3 Then
                Err_info = "数据错误" & vbCrLf & "Data error"
                mySheet.Range("Cell_TotalDepth").Select()
                Ext()
            End If
            '单重 ***************************************************************
            densityAddr = mySheet.Names.Item("Cell_Density").RefersToRange.Address
            Dim upLengthAddr As String = mySheet.Names.Item("Cell_UpLength").RefersToRange.Address
            Dim lowLengthAddr As String = mySheet.Names.Item("Cell_LowLength").RefersToRange.Address
            ' Weight = density × length × diameter² × 3.14 / 4, scaled by 10. The lengths come
            ' from Cell_UpLength and Cell_LowLength, which Cal_Comp rewrites for each row, so the
            ' weights follow the current split point.
            myFml = "= " & densityAddr & "*" & upLengthAddr & "*" & diaAddr & "^2*3.14*10/4"
            mySheet.Names.Item("Cell_UpWeight").RefersToRange.Formula = myFml
            myFml = "= " & densityAddr & "*" & lowLengthAddr & "*" & diaAddr & "^2*3.14*10/4"
            mySheet.Names.Item("Cell_LowWeight").RefersToRange.Formula = myFml

            ' Walks the highlight back up to Row1. Afterwards KeyRow is Row1 - 1, so a caller that
            ' needs a row must set KeyRow again.
            For KeyRow = RngData_Row1 + RngData_RowNum - 3 To RngData_Row1 Step -1
                DoMark(1, 1)
            Next

        Catch ex As Exception
            Err_info = "Cal计算出错" & vbCrLf & ex.Message
            Ext()
        End Try
    End Sub

    ''' <summary>
    ''' Moves the split point down one layer row at a time. For a split at KeyRow: upper length =
    ''' thickness of rows Row1..KeyRow; lower length = total depth minus that; upward load = upward
    ''' friction of Row1..KeyRow plus upper weight; downward load = friction from KeyRow + 1 through
    ''' the bearing row, minus lower weight. A gap of at most 30 ends the run with success.
    ''' Otherwise KeyRow is left on the first row where the upward load reaches the downward load.
    ''' </summary>
    Public Sub Cal_Comp()
        Dim upWeightAddr As String = mySheet.Names.Item("Cell_UpWeight").RefersToRange.Address
        Dim lowWeightAddr As String = mySheet.Names.Item("Cell_lowWeight").RefersToRange.Address
        Dim myRng As String
        Dim myFml As String

        KeyRow = RngData_Row1
        Do
            ' Past the last layer row (Row1 + RowNum - 3) there is no split left to try, so the
            ' run ends with "No position".
            If KeyRow > RngData_RowNum + RngData_Row1 - 3 Then
                Err_info = "目前没有合适位置" & vbCrLf & "No position at present."
                Ext()
            End If
            myRng = mySheet.Cells(RngData_Row1, Col_Thick1).Address & ":" & mySheet.Cells(KeyRow, Col_Thick1).Address
            myFml = String.Format("=SUM({0})", myRng)
            mySheet.Names.Item("Cell_UpLength").RefersToRange.Formula = myFml

            '计算Low长度********************************
            myRng = mySheet.Range("Cell_TotalDepth").Address & "-" &
                    mySheet.Range("Cell_UpLength").Address
            myFml = "= " & myRng
            mySheet.Names.Item("Cell_LowLength").RefersToRange.Formula = myFml
            '计算总载荷   ***************************************************************************
            myRng = mySheet.Cells(RngData_Row1, Col_UpFric1).Address & ":" & mySheet.Cells(KeyRow, Col_UpFric1).Address
            myFml = "=SUM(" & myRng & ")+" & upWeightAddr
            mySheet.Names.Item("Cell_UpLoad").RefersToRange.Formula = myFml
            ' Example: Row1 = 5, RowNum = 6 and KeyRow = 6 sum friction over rows 7 to 9, so the
            ' bearing row counts on the lower side.
            myRng = mySheet.Cells(KeyRow + 1, Col_Fric1).Address & ":" & mySheet.Cells(RngData_Row1 + RngData_RowNum - 2, Col_Fric1).Address
            myFml = "=SUM(" & myRng & ")-" & lowWeightAddr
            mySheet.Names.Item("Cell_LowLoad").RefersToRange.Formula = myFml
            DoMark(1, 1)
            ' The values are read right after the formulas are written, relying on Excel
            ' recalculating. A gap of 30 or less ends on Ext's success path, because Err_info
            ' still holds its default text.
            If Math.Abs(mySheet.Names.Item("Cell_UpLoad").RefersToRange.Value - mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value) <= 30 Then
                Ext()
            End If
            ' The first layer where the upward load reaches the downward load holds the balance
            ' point. Cal_Detail then splits that layer.
            If mySheet.Names.Item("Cell_UpLoad").RefersToRange.Value >= mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value Then
                Exit Do
            End If
            KeyRow += 1
        Loop
    End Sub

    ''' <summary>
    ''' Splits the balance row that Cal_Comp left in KeyRow into two rows whose thicknesses add up
    ''' to the original. It then grows the upper part in steps of 0.1 until the upward load exceeds
    ''' the downward load.
    ''' </summary>
    Public Sub Cal_Detail()
        Dim EndCol = RngData_Col1 + RngData_ColNum - 1
        '空行
        DoMark(1, 0)
        Dim lastRowRng As Excel.Range
        lastRowRng = mySheet.Range(mySheet.Cells(KeyRow, RngData_Col1), mySheet.Cells(KeyRow, EndCol))
        ' Only the data block's columns shift down, so cells to its left or right stay put. The
        ' new row sits directly under KeyRow.
        mySheet.Range(mySheet.Cells(KeyRow + 1, RngData_Col1), mySheet.Cells(KeyRow + 1, EndCol)).Insert(Excel.XlInsertShiftDirection.xlShiftDown)
        Dim newRowRng As Excel.Range
        '将上一行的格式复制到新行
        newRowRng = mySheet.Range(mySheet.Cells(KeyRow + 1, RngData_Col1), mySheet.Cells(KeyRow + 1, EndCol))
        ' RowNum grows so that Set_Fmls and the sums below cover the inserted row.
        RngData_RowNum += 1
        ' Copies values only; Set_Fmls then writes fresh formulas into both rows.
        newRowRng.Value = lastRowRng.Value
        '计算公式
        Set_Fmls()
        ' Set_Fmls leaves KeyRow at Row1 - 1, so the split row is restored from lastRowRng, which
        ' sits above the insertion and keeps its row.
        KeyRow = lastRowRng.Row

        Dim upThick As Double = mySheet.Cells(KeyRow, Col_Thick1).value
        Dim addr As String = mySheet.Cells(KeyRow, Col_Thick1).Address
        ' The lower row gets the original thickness minus the upper row's. For a 2.35-thick layer
        ' in row 7 this is "=2.35-$C$7", so the pair always sums to the original and
        ' Cell_TotalDepth is unchanged.
        Dim fml As String = "=" & upThick & "-" & addr
        mySheet.Cells(KeyRow + 1, Col_Thick1).Formula = fml
        ' The upper part starts at 0, so the whole layer begins on the lower side.
        mySheet.Cells(KeyRow, Col_Thick1).value = 0

        ' The downward load is rebuilt to start at the new row KeyRow + 1 and run through the
        ' bearing row, which the insert moved down by one.
        Dim myRng As String = mySheet.Cells(KeyRow + 1, Col_Fric1).Address & ":" & mySheet.Cells(RngData_Row1 + RngData_RowNum - 2, Col_Fric1).Address
        Dim lowWeightAddr As String = mySheet.Names.Item("Cell_lowWeight").RefersToRange.Address
        fml = "=SUM(" & myRng & ")-" & lowWeightAddr
        mySheet.Names.Item("Cell_LowLoad").RefersToRange.Formula = fml

        upThick = 0
        DoMark(1, 1)
        ' Each 0.1 added to the upper row moves the same thickness out of the lower row through
        ' its formula; for 2.35 the steps are 0.1/2.25, then 0.2/2.15, and so on.
        Do Until mySheet.Names.Item("Cell_UpLoad").RefersToRange.Value > mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value
            upThick += 0.1
            mySheet.Cells(KeyRow, Col_Thick1).Value = upThick
        Loop
    End Sub

    ''' <summary>
    ''' Touches wb.Name; a COM call on a closed workbook or an ended Excel process throws, and that
    ''' is caught and reported as not alive.
    ''' </summary>
    Private Function WorkbookIsAlive(wb As Excel.Workbook) As Boolean
        If wb Is Nothing Then Return False
        Try
            Dim n = wb.Name
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the sheet directly after itself and names the copy "backup" plus a yyMMddHHmmss
    ''' stamp. The copy becomes the active sheet, so mySheet is activated again before the copy's
    ''' reference is released. A failure, such as a name already taken by a backup made in the same
    ''' second, is only shown as a warning, and the run goes on.
    ''' </summary>
    Public Sub BackMySheet()
        mySheet.Range("Cell_Date").Select()
        Try
            mySheet.Copy(Type.Missing, mySheet)
            Dim newsheet As Excel.Worksheet = mySheet.Application.ActiveSheet
            Dim ts = Now.ToString("yyMMddHHmmss")
            newsheet.Name = "backup" & ts
            mySheet.Activate()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(newsheet)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("备份失败：" & ex.Message, "提示", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    ' ----- 事件处理：用于阻止用户关闭已打开工作簿 -----
    Private Sub App_WorkbookBeforeClose(ByVal wb As Excel.Workbook, ByRef Cancel As Boolean)
        Try
            ' Setting Cancel to True vetoes the close; the Excel window is then sent to the back
            ' of the z-order.
            Cancel = True
            MessageBox.Show("当前Excel文档禁止关闭！" & vbCrLf & "Do not close this Excel document!", "提示",
                             MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
            ExcelSetLayer(0)
        Catch
        End Try
    End Sub

    Private Sub CheckBookAlive()
        ' 如果工作簿不存活，则退出程序
        If Not WorkbookIsAlive(myBook) Then
            MessageBox.Show("Excel进程已意外终止" & vbCrLf & "Workbook disappeared unexpectedly")
            Ext()
        End If
    End Sub

    ''' <summary>
    ''' Changes only the z-order of Excel's main window: 1 passes HWND_TOP (0), and any other value
    ''' passes HWND_BOTTOM (1). Errors, including a vanished Excel, are ignored.
    ''' </summary>
    Private Sub ExcelSetLayer(i As Byte)
        Try
            If xlApp Is Nothing Then Return
            Dim xlHwnd As IntPtr = New IntPtr(xlApp.Hwnd)
            Dim z As IntPtr
            If i = 1 Then
                z = New IntPtr(0)
            Else
                z = New IntPtr(1)
            End If
            SetWindowPos(xlHwnd, z, 0, 0, 0, 0, SWP_NOSIZE Or SWP_NOMOVE)

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Asks before clearing every running process named EXCEL. On OK, the caller's Excel reference
    ''' is released, then each process is killed; a failure for one process is ignored and the loop
    ''' moves on.
    ''' </summary>
    Private Sub CleanAllExcelOnMissingTarget(ByRef userXl As Excel.Application)
        ' 询问用户是否继续、并在需要时清理所有 EXCEL 进程
        Dim res As DialogResult = MessageBox.Show(
            "检测到现有与计算无关的 Excel 文档已经打开，你可以手动保存/关闭它们。" & vbCrLf & vbCrLf &
            "[OK] = 继续运行，程序会将它们清理，所有表格数据将会丢失！" & vbCrLf & vbCrLf &
            "Existing Excel documents unrelated to the calculation have been detected open. You can manually save/close them." & vbCrLf & vbCrLf &
            "[OK] = Continue. The program will clear them and all worksheet data will be lost !",
            "警告! Warning!",
            MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)

        ' 若用户不继续 → 退出
        If res = DialogResult.Cancel Then
            ' An empty Err_info makes Ext skip its message box and just exit.
            Err_info = ""
            Ext()
        End If

        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(userXl)
        Catch
        End Try
        ' ByRef makes the caller's variable Nothing as well, so it is not used after Excel is
        ' killed.
        userXl = Nothing

        ' 遍历并杀死所有 EXCEL 进程
        For Each proc In Process.GetProcessesByName("EXCEL")

            Try
                proc.Kill()
                ' Waits at most 900 ms for each process before moving on to the next.
                proc.WaitForExit(900)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Restores the previous marker cell and line. With markRow = 1 it then highlights row KeyRow
    ''' across the data columns, writes a dark-red "DALVARA" marker into the Cell_Date column of
    ''' that row, pauses speed ms, and remembers both for the next call.
    ''' </summary>
    Public Sub DoMark(y1 As Byte, markRow As Byte)
        If CellMark_last IsNot Nothing Then
            ' Restores the previous marker cell to an empty value and the CellBgColor1 background.
            CellMark_last.Value = ""
            CellMark_last.Interior.Color = CellBgColor1
        End If
        If LastLine IsNot Nothing Then
            With LastLine.Borders(Excel.XlBordersIndex.xlEdgeBottom)
                ' Returns the previous row's bottom edge to a thin black line.
                .Weight = Excel.XlBorderWeight.xlThin
                .Color = ColorTranslator.ToOle(Color.FromArgb(0, 0, 0))
            End With
        End If
        ' When markRow = 0 this only clears the previous mark and does not mark a new row.
        If markRow = 1 Then
            NowLine = mySheet.Range(mySheet.Cells(KeyRow, RngData_Col1), mySheet.Cells(KeyRow, RngData_Col1 + RngData_ColNum - 1))
            NowLine.Select()

            CellMark = mySheet.Cells(KeyRow, mySheet.Names.Item("Cell_Date").RefersToRange.Column)
            With (CellMark)
                .Font.Name = "微软雅黑"
                .Font.Bold = True
                .ShrinkToFit = False
                .Font.Size = 9
                .Interior.Color = ColorTranslator.ToOle(Color.FromArgb(139, 0, 0))
                .Font.Color = ColorTranslator.ToOle(ColorTranslator.FromHtml("#eeeeee"))
                .Value = "DALVARA"
            End With

            System.Threading.Thread.Sleep(speed)
            CellMark_last = CellMark
            LastLine = NowLine
        End If
    End Sub

    ''' <summary>
    ''' Protect's last argument (UserInterfaceOnly) set to True blocks user edits while still
    ''' letting this code change the sheet; locking also turns off cell selection. Unprotect must
    ''' use the same password.
    ''' </summary>
    Public Sub LockMySheet(ByVal LockYN As Boolean)
        If LockYN Then
            mySheet.Protect(LockPsd, True, True, True, True)
            mySheet.EnableSelection = Excel.XlEnableSelection.xlNoSelection
        Else
            mySheet.Unprotect(LockPsd)
        End If
    End Sub

    ''' <summary>
    ''' Single exit point for every outcome. It restores interactivity, unprotects the sheet, acts
    ''' on Err_info, then calls CleanUpCom(False) and terminates, so a caller never resumes after
    ''' calling it.
    ''' </summary>
    Public Sub Ext()
        If xlApp IsNot Nothing Then
            xlApp.Interactive = True
        End If

        If mySheet IsNot Nothing Then LockMySheet(False)

        If Err_info <> "" Then
            Dim cap As String
            ' The default Err_info is this "Finished" text, so calling Ext without setting
            ' Err_info counts as success. That path needs NowLine, which is only set by a DoMark
            ' call with markRow = 1.
            If Err_info = "计算完成  Finished" Then
                NowLine.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlDouble

                mySheet.Names.Item("Cell_Scr").RefersToRange.WrapText = False
                mySheet.Names.Item("Cell_Scr").RefersToRange.Value = "完成 / Completed   at: " & String.Format("{0}-{1:D2}-{2:D2}", DateTime.Today.Year, DateTime.Today.Month, DateTime.Today.Day)
                mySheet.Range("Cell_Org").Select()
                cap = "OK"
                ' Unlocks all cells, then relocks only the LockNameList ranges before protecting,
                ' so after a success the user can edit every other cell.
                mySheet.Cells.Locked = False
                mySheet.UsedRange.Locked = False

                For Each keyName In LockNameList
                    mySheet.Range(keyName).Locked = True
                Next
                LockMySheet(True)
                ' Comes after LockMySheet(True) and replaces its no-selection setting, so unlocked
                ' cells can be selected.
                mySheet.EnableSelection = Excel.XlEnableSelection.xlUnlockedCells

            Else
                cap = "Error"
                ' The error path checks mySheet because it may be Nothing here, unlike on the
                ' success path.
                If mySheet IsNot Nothing Then
                    mySheet.Names.Item("Cell_Scr").RefersToRange.Value = "出错 / Error"
                End If
            End If
            MessageBox.Show(Err_info, cap, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification)
        End If
        CleanUpCom(False)
        ' The exit code is 0 for errors as well as for success.
        System.Environment.Exit(0)
    End Sub
End Module
