' Checks a worksheet's named-range layout, backs the sheet up to a timestamped copy, writes
' friction, bearing, weight and total formulas into the copy, and then searches the layer rows of
' Rng_Data for the row where the load above balances the load below. Verify_Rngs, Set_Fmls,
' Cal_Comp and Cal_Detail share module state, chiefly mySheet, KeyRow and the RngData_* geometry.
' DoMark paints whichever row KeyRow points at as the search moves. Each failed check and a
' converged search go through Ext, which reports Err_info, relocks the sheet and ends the process,
' so no caller runs on after calling it. BackMySheet swaps mySheet to the copy partway through
' Verify_Rngs, so every later write lands on the copy.
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop
Imports system.Runtime.InteropServices

Partial Module Program
    <DllImport("kernel32.dll", EntryPoint:="IsWow64Process", SetLastError:=True)>
    Private Function IsWow64Process(ByVal hProcess As IntPtr, <Out()> ByRef Wow64Process As Boolean) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function
    ''' <summary>
    ''' SetWindowPos flags that keep the window's current position and size, so only its Z order
    ''' changes and the zero coordinates passed with them are ignored.
    ''' </summary>
    Private Const SWP_NOSIZE As UInteger = &H1
    Private Const SWP_NOMOVE As UInteger = &H2
    Public BitArgument As String = ""
    Public FilePath As String = Nothing
    Public DocName As String = "DALVARA-LPC-Sheet.xlsx"
    Public SheetName As String = "DALVARA-Sheet"
    Public ExeName As String = "DALVARA"
    Public td As Date = DateTime.Today()
    ''' <summary>
    ''' Date as a six-digit number: two-digit year times 10000, plus month times 100, plus day.
    ''' </summary>
    Public tdnum As Long = (td.Year() Mod 100) * 10000 + td.Month() * 100 + td.Day()
    Public pi As Double = 3.14
    ''' <summary>
    ''' Sheet protection password; LockMySheet passes this same value to both Protect and Unprotect,
    ''' so changing it breaks unlocking of sheets already protected with the old value.
    ''' </summary>
    Public LockPsd As String = ExeName & pi * 200

    Public xlApp As Excel.Application
    Public myBook As Workbook
    Public mySheet As Worksheet
    Public eventAttached As Boolean = False
    Public MyNameList As String() = {"Cell_Org", "Cell_Density", "Cell_Dia", "Cell_UpLength", "Cell_LowLength", "Cell_LowLoad", "Cell_Speed", "Cell_Scr", "Cell_lowWeight", "Cell_UpLoad", "Cell_UpWeight", "Cell_UnitBear", "Cell_TotalDepth", "Cell_TotalCap", "Col_Fric", "Col_Show", "Col_Thick", "Col_UpCfc", "Col_UnitFric", "Col_UpFric", "Rng_Cal", "Rng_Data", "Rng_Header", "Rng_Logo", "Rng_Mail", "Rng_Web"}
    ''' <summary>
    ''' Ranges that Ext relocks after a successful run, while every other cell is left unlocked.
    ''' </summary>
    Public LockNameList As String() = {"Cell_Scr", "Rng_Logo", "Rng_Mail", "Rng_Web"}
    ''' <summary>
    ''' Row and cell that DoMark painted last, kept so the next DoMark call can restore them.
    ''' </summary>
    Public LastLine As Range = Nothing
    Public CellMark_last As Range = Nothing
    Public CellMark As Range = Nothing
    Public myPic As Microsoft.Office.Interop.Excel.Shape
    Public Density As Double = 0
    Public UpLength As Double = 0
    Public LowLength As Double = 0
    Public UpWeight As Double = 0
    Public LowWeight As Double = 0
    Public LowLoad As Double = 0
    Public TotalLoad As Double = 0
    Public LP As Double = 0
    Public TotalDepth As Double = 0
    Public TotalCap As Double = 0
    Public MyRng As Range
    Public KeyLine As Range
    Public NewLine As Range
    Public NowLine As Range
    ''' <summary>
    ''' Shared row cursor: the loops in Set_Fmls, Cal_Comp and Cal_Detail set it, and DoMark reads
    ''' it to decide which row to paint.
    ''' </summary>
    Public KeyRow As Integer = 0
    ''' <summary>
    ''' Geometry of Rng_Data. The last two rows are the bearing row and the totals row, and the rows
    ''' above them are layers. Cal_Detail adds one to RngData_RowNum for each row it inserts.
    ''' </summary>
    Public RngData_Row1 As Integer
    Public RngData_Col1 As Integer
    Public RngData_RowNum As Integer
    Public RngData_ColNum As Integer
    ''' <summary>
    ''' Absolute worksheet column numbers of the Col_* named columns, used to address single cells
    ''' by row.
    ''' </summary>
    Public Col_Fric1 As Integer
    Public Col_UpFric1 As Integer
    Public Col_UnitFric1 As Integer
    Public Col_Thick1 As Integer
    Public Col_UpCfc1 As Integer
    Public Col_Show1 As Integer
    Public Dia As Double
    ''' <summary>
    ''' Ext treats this exact initial text as success, an empty string as a silent exit, and any
    ''' other text as an error, so the search finishes as success only if nothing has overwritten
    ''' it.
    ''' </summary>
    Public Err_info As String = "计算完成  Finished"
    ''' <summary>
    ''' Background colour that DoMark restores on the previously marked cell.
    ''' </summary>
    Public CellBgColor1 As Integer
    Public KeyRowNum As Integer = 0
    ''' <summary>
    ''' Delay in milliseconds after each mark. Verify_Rngs waits twice as long on each input cell it
    ''' highlights.
    ''' </summary>
    Public speed As Integer = 20
    Public isUserOwnedXl As Boolean = False
    ''' <summary>
    ''' Checks the named-range layout in a fixed order and calls Ext on the first mismatch, which
    ''' ends the process. It then backs up the sheet, formats the title and contact rows on the
    ''' copy, and reads the target lower load into LowLoad.
    ''' </summary>
    Public Sub Verify_Rngs()
        mySheet.Names.Item("Cell_Scr").RefersToRange.Value = "校验数据 / Verifying data"
        Dim r As Integer, c As Integer
        Dim rn As Integer, cn As Integer

        ' rn and cn are the last row and column of Rng_Data; for example Row1 = 5 and RowNum = 6
        ' give rn = 10.
        rn = (RngData_RowNum + RngData_Row1 - 1)
        cn = (RngData_ColNum + RngData_Col1 - 1)
        ' Eight data columns are required, and at least three rows: one layer, the bearing row and
        ' the totals row.
        If RngData_ColNum <> 8 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Data").Select()
            Ext()
        End If
        If RngData_RowNum < 3 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Data").Select
            Ext
        End If
        ' Total depth must sit in the thickness column and total capacity in the friction column,
        ' both on the last (totals) row of the data block.
        c = mySheet.Names.Item("Cell_TotalDepth").RefersToRange.Column
        If c <> Col_Thick1 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Cell_TotalDepth").Select()
            Ext()
        End If
        r = mySheet.Names.Item("Cell_TotalDepth").RefersToRange.Row
        If r <> rn Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            Ext()
        End If
        c = mySheet.Names.Item("Cell_TotalCap").RefersToRange.Column
        If c <> Col_Fric1 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Cell_TotalCap").Select()
            Ext()
        End If
        r = mySheet.Names.Item("Cell_TotalCap").RefersToRange.Row
        If r <> rn Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Cell_TotalCap").Select()
            Ext()
        End If
        Dim keyName As String
        Dim mr As Range = mySheet.Range("Cell_Org")
        Dim Mr2 As Range = mySheet.Range("Col_Show").Cells(1, 1)
        ' Cell_Org must be the first cell of Col_Show, because DoMark paints its marker in
        ' Cell_Org's column.
        If mr.Address(ReferenceStyle:=XlReferenceStyle.xlA1) <> Mr2.Address(ReferenceStyle:=XlReferenceStyle.xlA1) Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Cell_Org").Select()
            Ext()
        End If
        ' Each input cell is highlighted with the three cells to its right. It fails only when its
        ' row and its column both fall inside the data block, so cells above, below or beside the
        ' block pass.
        Dim kList As String() = {"Cell_Dia", "Cell_Density", "Cell_UpLength", "Cell_LowLength", "Cell_UpWeight", "Cell_lowWeight", "Cell_UpLoad", "Cell_LowLoad"}
        For Each keyName In kList
            r = mySheet.Names.Item(keyName).RefersToRange.Row
            c = mySheet.Names.Item(keyName).RefersToRange.Column
            Dim MyR1 As Range = mySheet.Names.Item(keyName).RefersToRange
            Dim MyR2 As Range = MyR1.Resize(1, 4)
            MyR2.Select()
            System.Threading.Thread.Sleep(speed * 2)
            If r >= RngData_Row1 AndAlso r <= rn Then
                If c >= RngData_Col1 AndAlso c <= cn Then
                    Err_info = "数据格式错误" & vbCrLf & "Data format error"
                    Ext()
                End If
            End If
        Next
        ' Every named column must lie between the first and last data columns.
        Dim kList2 As String() = {"Col_Show", "Col_Thick", "Col_UnitFric", "Col_UpCfc", "Col_Fric", "Col_UpFric"}
        For Each keyName In kList2
            Dim mr1 As Range = mySheet.Names.Item(keyName).RefersToRange
            mr1.Select()
            System.Threading.Thread.Sleep(speed)
            c = mySheet.Names.Item(keyName).RefersToRange.Column
            If c < RngData_Col1 Or c > cn Then
                Err_info = "数据格式错误" & vbCrLf & "Data format error"
                Ext()
            End If
        Next
        mySheet.Range("Cell_Org").Select()

        ' The logo, mail and web ranges must each hold exactly 4 cells, start in Rng_Cal's first
        ' column, span as many columns, and lie above Rng_Cal.
        Dim mr_Logo As Range = mySheet.Names.Item("Rng_Logo").RefersToRange
        If mr_Logo.Cells.Count <> 4 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Logo").Select()
            Ext()
        End If
        If mr_Logo.Column <> mySheet.Names.Item("Rng_Cal").RefersToRange.Column Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Logo").Select()
            Ext()
        End If
        If mr_Logo.Row >= mySheet.Names.Item("Rng_Cal").RefersToRange.Row Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Logo").Select()
            Ext()
        End If
        If mr_Logo.Columns.Count <> mySheet.Names.Item("Rng_Cal").RefersToRange.Columns.Count Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Logo").Select()
            Ext()
        End If

        Dim mr_Mail As Range = mySheet.Names.Item("Rng_Mail").RefersToRange
        If mr_Mail.Cells.Count <> 4 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Mail").Select()
            Ext()
        End If
        If mr_Mail.Column <> mySheet.Names.Item("Rng_Cal").RefersToRange.Column Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Mail").Select()
            Ext()
        End If
        If mr_Mail.Columns.Count <> mySheet.Names.Item("Rng_Cal").RefersToRange.Columns.Count Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Mail").Select()
            Ext()
        End If
        If mr_Mail.Row >= mySheet.Names.Item("Rng_Cal").RefersToRange.Row Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Mail").Select()
            Ext()
        End If

        Dim mr_Web As Range = mySheet.Names.Item("Rng_Web").RefersToRange
        If mr_Web.Cells.Count <> 4 Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Web").Select()
            Ext()
        End If
        If mr_Web.Column <> mySheet.Names.Item("Rng_Cal").RefersToRange.Column Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Web").Select()
            Ext()
        End If
        If mr_Web.Columns.Count <> mySheet.Names.Item("Rng_Cal").RefersToRange.Columns.Count Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Web").Select()
            Ext()
        End If
        If mr_Web.Row >= mySheet.Names.Item("Rng_Cal").RefersToRange.Row Then
            Err_info = "数据格式错误" & vbCrLf & "Data format error"
            mySheet.Range("Rng_Web").Select()
            Ext()
        End If

        ' From here on, mySheet is the protected backup copy, so the formatting below is applied
        ' to the copy only.
        BackMySheet()

        Dim My_Logo As Range = mySheet.Range("Rng_Logo")
        With My_Logo
            .Cells(1).EntireRow.RowHeight = 41
            .HorizontalAlignment = XlHAlign.xlHAlignCenter
            .WrapText = False
            .ShrinkToFit = True
            .Font.Name = "Microsoft YaHei UI"
            .Font.Bold = True
            .Font.Italic = False
            .Font.Underline = XlUnderlineStyle.xlUnderlineStyleNone
            .Font.Color = RGB(130, 0, 6)
            .Value = "DALVARA Loading Position Calculator"
        End With
        ' Sets widths of Rng_Cal's first four columns, taken from its first cell: 9, 6, 10 and 23.
        Dim My_Cal As Range = mySheet.Range("Rng_cal")
        With My_Cal.Cells(1)
            .Offset(0, 0).EntireColumn.ColumnWidth = 9
            .Offset(0, 1).EntireColumn.ColumnWidth = 6
            .Offset(0, 2).EntireColumn.ColumnWidth = 10
            .Offset(0, 3).EntireColumn.ColumnWidth = 23
        End With
        Dim My_Mail As Range = mySheet.Range("Rng_Mail")
        With My_Mail
            .Cells(1).EntireRow.RowHeight = 18
            .HorizontalAlignment = XlHAlign.xlHAlignRight
            .WrapText = False
            .ShrinkToFit = True
            .Font.Name = "Microsoft YaHei UI"
            .Font.Bold = False
            .Font.Italic = False
            .Font.Underline = XlUnderlineStyle.xlUnderlineStyleNone
            .Font.Color = RGB(130, 0, 0)
            .Value = "support@calc.example"
        End With
        Dim My_Web As Range = mySheet.Range("Rng_Web")
        With My_Web
            .Cells(1).EntireRow.RowHeight = 18
            .HorizontalAlignment = XlHAlign.xlHAlignRight
            .WrapText = False
            .ShrinkToFit = True
            .Font.Name = "Microsoft YaHei UI"
            .Font.Bold = False
            .Font.Italic = False
            .Font.Underline = XlUnderlineStyle.xlUnderlineStyleNone
            .Font.Color = RGB(130, 0, 0)
            .Value = "www.calc.example"
        End With

        ' An empty target leaves LowLoad at its current value, which is 0 unless set earlier; a
        ' zero target makes Cal_Comp and Cal_Detail balance upper against lower load instead of
        ' matching a target.
        If mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value = Nothing Then
            Exit Sub
        End If
            mySheet.Range("Cell_LowLoad").Select()
            Try
                ' Non-numeric text makes CDbl throw, and that is reported as a format error.
                LowLoad = CDbl(mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value)
            Catch
                Err_info = "数据格式错误" & vbCrLf & "Data format error"
                Ext
            End Try
            ' A target below 99 is rejected as invalid data.
            If LowLoad < 99 Then
                Err_info = "非法数据" & vbCrLf & "Invalid data"
                Ext
            End If
    End Sub

    ''' <summary>
    ''' Writes the per-layer and total formulas for the current Rng_Data size, then checks the total
    ''' depth and that LowLoad is below 95% of capacity. Cal_Detail calls it again after inserting a
    ''' row, so every formula is rebuilt over the new row count.
    ''' </summary>
    Public Sub Set_Fmls()
        mySheet.Names.Item("Cell_Scr").RefersToRange.Value = "校验公式 / Verifying formulas"
        Dim strFmla As String = ""
        Dim strFmla_S As String = ""
        Dim strBear As String = ""
        Dim Fric_Adrs As String = ""
        Dim strCellFmla As String = ""
        Dim upLen_Adrs As String = ""
        Try
            Dim Dia As String = "Cell_Dia"
            Dim lowLen_Adrs As String = ""
            Dim Dia_Adrs As String = mySheet.Names.Item("Cell_Dia").RefersToRange.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            Dim unitFric_Adrs As String = ""
            Dim upCfc_Adrs As String = ""
            Dim thick_Adrs As String = ""
            Dim mr1 As Range, mr2 As Range
            ' Each layer's friction is unit friction × thickness × Dia × 3.14, where Dia is the
            ' workbook name Cell_Dia used directly in the formula.
            For KeyRow = RngData_Row1 To (RngData_Row1 + RngData_RowNum - 3)
                ' DoMark reads KeyRow, so each layer row is painted in turn as its formulas are
                ' written.
                DoMark(1, 1)
                strBear = mySheet.Names.Item("Cell_UnitBear").RefersToRange.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
                unitFric_Adrs = CType(mySheet.Cells(KeyRow, Col_UnitFric1), Range).Address(ReferenceStyle:=XlReferenceStyle.xlA1)
                thick_Adrs = CType(mySheet.Cells(KeyRow, Col_Thick1), Range).Address(ReferenceStyle:=XlReferenceStyle.xlA1)
                upCfc_Adrs = CType(mySheet.Cells(KeyRow, Col_UpCfc1), Range).Address(ReferenceStyle:=XlReferenceStyle.xlA1)
                Fric_Adrs = CType(mySheet.Cells(KeyRow, Col_Fric1), Range).Address(ReferenceStyle:=XlReferenceStyle.xlA1)
                strCellFmla = "= " & unitFric_Adrs & "*" & thick_Adrs & "*" & Dia & "*3.14"
                CType(mySheet.Cells(KeyRow, Col_Fric1), Range).Formula = strCellFmla
                strCellFmla = "= " & Fric_Adrs & "*" & upCfc_Adrs
                CType(mySheet.Cells(KeyRow, Col_UpFric1), Range).Formula = strCellFmla
            Next
            ' The bearing row, one above the totals row, holds unit bearing × Dia² × 3.14 / 4.
            ' With Row1 = 5 and RowNum = 6 the layers are rows 5 to 8, bearing is row 9 and totals
            ' is row 10.
            strCellFmla = "= " & strBear & "*" & Dia_Adrs & "^2*3.14/4"
            CType(mySheet.Cells(RngData_RowNum + RngData_Row1 - 2, Col_Fric1), Range).Formula = strCellFmla

            ' Total capacity sums the friction column from the first layer through the bearing
            ' row, so end bearing is included.
            mr1 = CType(mySheet.Cells(RngData_Row1, Col_Fric1), Range)
            mr2 = CType(mySheet.Cells(RngData_Row1 + RngData_RowNum - 2, Col_Fric1), Range)
            strFmla = mr1.Address(ReferenceStyle:=XlReferenceStyle.xlA1) & ":" & mr2.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            strFmla_S = String.Format("=SUM({0})", strFmla)
            mySheet.Names.Item("Cell_TotalCap").RefersToRange.Formula = strFmla_S
            ' Total depth sums the thickness of the layer rows only, ending one row above the
            ' bearing row.
            mr1 = CType(mySheet.Cells(RngData_Row1, Col_Thick1), Range)
            mr2 = CType(mySheet.Cells(RngData_Row1 + RngData_RowNum - 3, Col_Thick1), Range)
            strFmla = mr1.Address(ReferenceStyle:=XlReferenceStyle.xlA1) & ":" & mr2.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            strFmla_S = String.Format("=SUM({0})", strFmla)
            mySheet.Names.Item("Cell_TotalDepth").RefersToRange.Formula = strFmla_S

            ' CInt rounds the depth, so a depth below 2.5 fails this check.
            If CInt(mySheet.Names.Item("Cell_TotalDepth").RefersToRange.Value) < 3 Then
                Err_info = "数据错误" & vbCrLf & "Data error"
                mySheet.Range("Cell_TotalDepth").Select()
                Ext()
            End If
            Dim density_Adrs As String = mySheet.Names.Item("Cell_Density").RefersToRange.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            upLen_Adrs = mySheet.Names.Item("Cell_UpLength").RefersToRange.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            lowLen_Adrs = mySheet.Names.Item("Cell_LowLength").RefersToRange.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            ' Weights are density × length × Dia² × 3.14 × 10 / 4, using the same Dia cell as the
            ' bearing formula.
            strFmla_S = "= " & density_Adrs & "*" & upLen_Adrs & "*" & Dia_Adrs & "^2*3.14*10/4"
            mySheet.Names.Item("Cell_UpWeight").RefersToRange.Formula = strFmla_S
            strFmla_S = "= " & density_Adrs & "*" & lowLen_Adrs & "*" & Dia_Adrs & "^2*3.14*10/4"
            mySheet.Names.Item("Cell_LowWeight").RefersToRange.Formula = strFmla_S

            ' Walks the marker back up to the first layer. KeyRow ends one row above RngData_Row1,
            ' so callers must reset it before use.
            For KeyRow = (RngData_Row1 + RngData_RowNum - 3) To RngData_Row1 Step -1
                DoMark(1, 1)
            Next
            mySheet.Range("Cell_LowLoad").Select()
            TotalLoad = CDbl(mySheet.Names.Item("Cell_TotalCap").RefersToRange.Value)
            ' A target at or above 95% of total capacity cannot be reached by any split and is
            ' rejected.
            If LowLoad >= TotalLoad * 0.95 Then
                Err_info = "非法数据" & vbCrLf & "Invalid data"
                Ext
            End If
        Catch ex As Exception
            Err_info = "Cal计算出错" & vbCrLf & ex.Message
            Ext()
        End Try
    End Sub

    ''' <summary>
    ''' Moves the split down one layer at a time. For split row KeyRow, upper load = upper friction
    ''' of rows Row1..KeyRow + upper weight, and lower load = friction of rows KeyRow+1 through the
    ''' bearing row − lower weight. It ends the run through Ext when the split is close enough, and
    ''' returns with KeyRow on the crossing layer for Cal_Detail to refine.
    ''' </summary>
    Public Sub Cal_Comp()
        mySheet.Names.Item("Cell_Scr").RefersToRange.Value = "计算中 / Calculating"
        Dim mr1 As Range
        Dim mr2 As Range
        Dim strFmla As String
        Dim strFmla_S As String
        Dim upWeight_Adrs As String
        Dim lowWeight_Adrs As String

        KeyRow = RngData_Row1
        Do
            ' Passing the last layer row without a match or a crossing means no split works.
            If KeyRow > (RngData_RowNum + RngData_Row1 - 3) Then
                Err_info = "目前没有合适加载位置" & vbCrLf & "No valid loading position at present."
                Ext()
            End If
            mr1 = CType(mySheet.Cells(RngData_Row1, Col_Thick1), Range)
            mr2 = CType(mySheet.Cells(KeyRow, Col_Thick1), Range)
            strFmla = mr1.Address(ReferenceStyle:=XlReferenceStyle.xlA1) & ":" & mr2.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            strFmla_S = String.Format("=SUM({0})", strFmla)
            ' Upper length is the thickness summed down to the split, and lower length is total
            ' depth minus that, so weight formulas follow the split.
            mySheet.Names.Item("Cell_UpLength").RefersToRange.Formula = strFmla_S
            strFmla = mySheet.Range("Cell_TotalDepth").Address(ReferenceStyle:=XlReferenceStyle.xlA1) & "-" & mySheet.Range("Cell_UpLength").Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            strFmla_S = "= " & strFmla
            mySheet.Names.Item("Cell_LowLength").RefersToRange.Formula = strFmla_S
            upWeight_Adrs = mySheet.Names.Item("Cell_Upweight").RefersToRange.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            lowWeight_Adrs = mySheet.Names.Item("Cell_Lowweight").RefersToRange.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            mr1 = CType(mySheet.Cells(RngData_Row1, Col_UpFric1), Range)
            mr2 = CType(mySheet.Cells(KeyRow, Col_UpFric1), Range)
            strFmla = mr1.Address(ReferenceStyle:=XlReferenceStyle.xlA1) & ":" & mr2.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            strFmla_S = "=SUM(" & strFmla & ")+" & upWeight_Adrs
            mySheet.Names.Item("Cell_UpLoad").RefersToRange.Formula = strFmla_S
            ' The lower-friction sum starts one row below the split and includes the bearing row.
            mr1 = CType(mySheet.Cells(KeyRow + 1, Col_Fric1), Range)
            mr2 = CType(mySheet.Cells(RngData_Row1 + RngData_RowNum - 2, Col_Fric1), Range)
            strFmla = mr1.Address(ReferenceStyle:=XlReferenceStyle.xlA1) & ":" & mr2.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
            strFmla_S = "=SUM(" & strFmla & ")-" & lowWeight_Adrs
            mySheet.Names.Item("Cell_LowLoad").RefersToRange.Formula = strFmla_S
            DoMark(1, 1)
            ' LP is the recomputed lower load at this split; the LowLoad field stays the user's
            ' target.
            LP = CDbl(mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value)

            ' With no target, a gap of 30 or less between upper and lower load finishes. With a
            ' target, a relative error of 5% or less finishes; for example target 1000 and LP 960
            ' give 0.04.
            If LowLoad = 0 Then
                If (Math.Abs(CDbl(mySheet.Names.Item("Cell_UpLoad").RefersToRange.Value) - CDbl(mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value))) <= 30 Then
                    Ext()

                End If
            Else
                If (Math.Abs((LowLoad - LP) / LowLoad)) <= 0.05 Then
                    Ext()
                End If
            End If

            ' Once the loads cross (upper ≥ lower, or LP below the target), the crossing lies
            ' inside this layer, so control returns with KeyRow on it.
            If LowLoad = 0 Then
                If CDbl(mySheet.Names.Item("Cell_UpLoad").RefersToRange.Value) >= LP Then
                    Exit Sub
                End If
            Else
                If LP < LowLoad Then
                    Exit Sub
                End If
            End If
            KeyRow += 1
        Loop
    End Sub
    ''' <summary>
    ''' Splits the crossing layer at KeyRow into two rows, then grows the upper row's thickness in
    ''' 0.1 steps from 0 until the loads cross, while the lower row keeps the rest.
    ''' </summary>
    Public Sub Cal_Detail()
        Dim EndCol As Integer = RngData_Col1 + RngData_ColNum - 1
        ' With markRow = 0, DoMark only clears the previous marker.
        DoMark(1, 0)
        ' Inserting cells below KeyRow leaves KeyLine in place, and the fresh range at KeyRow+1 is
        ' the inserted row, which receives a copy of the layer's values.
        KeyLine = mySheet.Range(mySheet.Cells(KeyRow, RngData_Col1), mySheet.Cells(KeyRow, EndCol))

        NewLine = mySheet.Range(mySheet.Cells(KeyRow + 1, RngData_Col1), mySheet.Cells(KeyRow + 1, EndCol))
        NewLine.Insert(XlInsertShiftDirection.xlShiftDown)
        NewLine = mySheet.Range(mySheet.Cells(KeyRow + 1, RngData_Col1), mySheet.Cells(KeyRow + 1, EndCol))
        RngData_RowNum += 1
        NewLine.Value = KeyLine.Value
        ' Rebuilds all formulas over the larger row count; it also moves KeyRow, so KeyRow is
        ' restored from KeyLine next.
        Set_Fmls()
        KeyRow = KeyLine.Row
        Dim strFric As String
        Dim strFmla As String
        Dim mythk As Double = mySheet.Cells(KeyRow, Col_Thick1).value
        Dim mythkAdrs As String = mySheet.Cells(KeyRow, Col_Thick1).Address()
        ' The lower row's thickness becomes the original thickness minus the upper cell; for
        ' example 2.5 and an upper value of 0.3 give 2.2, so the total depth stays constant.
        strFmla = "=" & mythk & "-" & mythkAdrs
        mySheet.Cells(KeyRow + 1, Col_Thick1).Formula = strFmla
        mySheet.Cells(KeyRow, Col_Thick1).value = 0
        ' The lower load is re-pointed to start below the split row, so the upper row's friction
        ' counts as upper load only.
        strFric = mySheet.Cells(KeyRow + 1, Col_Fric1).Address & ":" & mySheet.Cells(RngData_Row1 + RngData_RowNum - 2, Col_Fric1).Address
        Dim lowWeight_Adrs As String = mySheet.Names.Item("Cell_Lowweight").RefersToRange.Address(ReferenceStyle:=XlReferenceStyle.xlA1)
        strFmla = "=SUM(" + strFric + ")-" + lowWeight_Adrs
        mySheet.Names.Item("Cell_LowLoad").RefersToRange.Formula = strFmla
        Dim ending As Double = 0
        DoMark(1, 1)
        If LowLoad = 0 Then
            ' Without a target, the loop stops once upper load exceeds lower load.
            Do Until (mySheet.Names.Item("Cell_UpLoad").RefersToRange.Value > mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value)
                ending += 0.1
                mySheet.Cells(KeyRow, Col_Thick1).Value = ending
            Loop
        Else
            LP = CDbl(mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value)
            ' With a target, the loop stops once LP falls below it, then steps back 0.1 so the
            ' final LP stays at or above the target.
            Do Until LP < LowLoad
                ending += 0.1
                mySheet.Cells(KeyRow, Col_Thick1).Value = ending
                LP = CDbl(mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value)
            Loop
            ending -= 0.1
            mySheet.Cells(KeyRow, Col_Thick1).Value = ending

            LP = CDbl(mySheet.Names.Item("Cell_LowLoad").RefersToRange.Value)
        End If
    End Sub

    ''' <summary>
    ''' Reads the workbook's Name only to probe it. An exception, such as a lost COM connection,
    ''' reports the workbook as gone.
    ''' </summary>
    Private Function WorkbookIsAlive(wb As Excel.Workbook) As Boolean
        If wb Is Nothing Then Return False
        Try
            Dim nm As String = wb.Name
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub BackMySheet()
        mySheet.Range("Cell_Org").Select()
        mySheet.Names.Item("Cell_Scr").RefersToRange.Value = "备份 / Backup"
        Threading.Thread.Sleep(600)
        Try
            ' Copy with only the After argument puts the copy right after the original and makes
            ' it the active sheet, which is why ActiveSheet is the copy.
            mySheet.Copy(, mySheet)
            Dim Mysheet2 As Worksheet = CType(mySheet.Application.ActiveSheet, Worksheet)
            ' The name is "CAL" plus the time to the second, twelve digits. If copying or renaming
            ' throws, the catch shows a warning and mySheet stays the original sheet.
            Dim calSheetName As String = "CAL" & Now().ToString("yyMMddHHmmss")
            Mysheet2.Name = calSheetName
            mySheet.Names.Item("Cell_Scr").RefersToRange.Value = ""
            ' The original sheet is left unprotected with an empty status cell.
            ' The copy becomes the working sheet and is locked.
            LockMySheet(False)
            mySheet = Mysheet2
            LockMySheet(True)
        Catch ex As Exception
            MessageBox.Show("备份失败：" & ex.Message, "提示", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Close handler that sets Cancel, so a close through it is refused, then sends the Excel
    ''' window to the bottom of the Z order so the notification is not hidden behind it.
    ''' </summary>
    Private Sub App_WorkbookBeforeClose(ByVal wb As Excel.Workbook, ByRef Cancel As Boolean)
        Try
            Cancel = True
            MessageBox.Show("当前Excel文档禁止关闭！" & vbCrLf & "Do not close this Excel document!", "提示",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information,
            MessageBoxDefaultButton.Button1,
            MessageBoxOptions.ServiceNotification)
            ExcelSetLayer(0)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ends the run through Ext when the workbook can no longer be reached over COM.
    ''' </summary>
    Private Sub CheckBookAlive()
        If Not WorkbookIsAlive(myBook) Then
            MessageBox.Show("Excel进程已意外终止" & vbCrLf & "Workbook disappeared unexpectedly")
            Ext()
        End If
    End Sub

    ''' <summary>
    ''' Sets the Excel window's Z order: 1 puts it on top (HWND_TOP, 0), and any other value sends
    ''' it to the bottom (HWND_BOTTOM, 1). Failures are ignored.
    ''' </summary>
    Private Sub ExcelSetLayer(ByVal i As Byte)
        Try
            If xlApp Is Nothing Then Exit Sub
            Dim hWnd As IntPtr = New IntPtr(xlApp.Hwnd)
            Dim hwndInsertAfter As IntPtr
            If i = 1 Then
                hwndInsertAfter = New IntPtr(0)
            Else
                hwndInsertAfter = New IntPtr(1)
            End If
            Dim uflags As UInteger = SWP_NOMOVE Or SWP_NOSIZE
            SetWindowPos(hWnd, hwndInsertAfter, 0, 0, 0, 0, uflags)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' After the user confirms, releases the caller's Excel reference, clears it through ByRef, and
    ''' kills every process named EXCEL, waiting up to 900 ms for each to exit.
    ''' </summary>
    Private Sub CleanAllExcelOnMissingTarget(ByRef userXl As Excel.Application)
        Dim saveConfirm As DialogResult = MessageBox.Show("检测到现有与计算无关的 Excel 文档已经打开，你可以手动保存/关闭它们。" & vbCrLf & vbCrLf & "[OK] = 继续运行，程序会将它们清理，所有表格数据将会丢失！" & vbCrLf & vbCrLf &
        "Existing Excel documents unrelated to the calculation have been detected open. You can manually save/close them." & vbCrLf & vbCrLf & "[OK] = Continue. The program will clear them and all worksheet data will be lost !", "警告! Warning!",
            MessageBoxButtons.OKCancel,
            MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button1,
            MessageBoxOptions.ServiceNotification)
        ' Cancel ends the program here, so the EXCEL processes are killed only after OK.
        If saveConfirm = System.Windows.Forms.DialogResult.Cancel Then
            ' An empty Err_info makes Ext exit without a message box.
            Err_info = ""
            Ext()
        End If
        Try
            Marshal.ReleaseComObject(userXl)
        Catch
        End Try
        userXl = Nothing

        Dim procs() As Process = Process.GetProcessesByName("EXCEL")
        For Each p In procs
            Try
                p.Kill()
                p.WaitForExit(900)
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Restores the last marked cell and its row's thin bottom border. Then, only when markRow is
    ''' 1, selects the KeyRow line across all data columns, paints the marker in Cell_Org's column,
    ''' pauses speed ms, and records both for the next call.
    ''' </summary>
    Public Sub DoMark(ByVal y1 As Byte, ByVal markRow As Byte)
        If (Not CellMark_last Is Nothing) Then
            With CellMark_last
                .Value = ""
                .Interior.Color = CellBgColor1
            End With
        End If
        If (Not LastLine Is Nothing) Then
            With LastLine.Borders(XlBordersIndex.xlEdgeBottom)
                .Weight = XlBorderWeight.xlThin
                .Color = ColorTranslator.ToOle(System.Drawing.Color.FromArgb(0, 0, 0))
            End With
        End If

        ' Any markRow other than 1 only clears the previous mark.
        If markRow <> 1 Then
            Exit Sub
        End If
        NowLine = mySheet.Range(mySheet.Cells(KeyRow, RngData_Col1), mySheet.Cells(KeyRow, RngData_Col1 + RngData_ColNum - 1))
        NowLine.Select()

        CellMark = CType(mySheet.Cells(KeyRow, mySheet.Names.Item("Cell_Org").RefersToRange.Column), Range)

        With CellMark
            .Font.Name = "微软雅黑"
            .Font.Bold = True
            .ShrinkToFit = False
            .Font.Size = 9
            .Interior.Color = ColorTranslator.ToOle(System.Drawing.Color.FromArgb(139, 0, 0))
            .Font.Color = ColorTranslator.ToOle(ColorTranslator.FromHtml("#eeeeee"))
            .Value = "DALVARA"
        End With
        System.Threading.Thread.Sleep(speed)
        CellMark_last = CellMark
        LastLine = NowLine
    End Sub

    Public Sub LockMySheet(ByVal LockYN As Boolean)
        If LockYN Then
            ' UserInterfaceOnly (the last True) blocks user edits but still lets this program
            ' write through COM, which the later formula writes rely on.
            mySheet.Protect(LockPsd, True, True, True, True)
            mySheet.EnableSelection = XlEnableSelection.xlNoSelection
        Else
            mySheet.Unprotect(LockPsd)
        End If
    End Sub

    ''' <summary>
    ''' Makes Excel interactive again and unprotects the sheet, then reports by Err_info: empty is
    ''' silent, the exact initial finish text marks success, anything else is an error. It ends the
    ''' process with exit code 0 in every case, so no call to it returns.
    ''' </summary>
    Public Sub Ext()
        If Not xlApp Is Nothing Then
            xlApp.Interactive = True
        End If
        If Not mySheet Is Nothing Then
            LockMySheet(False)
        End If
        If Err_info = "" Then
        Else
            Dim str1 As String
            If Err_info = "计算完成  Finished" Then
                ' On success the last marked row gets a double bottom border, which stays because
                ' no later DoMark call restores it.
                With NowLine.Borders(XlBordersIndex.xlEdgeBottom)
                    .LineStyle = XlLineStyle.xlDouble
                End With
                mySheet.Names.Item("Cell_Scr").RefersToRange.WrapText = False
                mySheet.Names.Item("Cell_Scr").RefersToRange.Value = "完成 / Completed" & "   at: " & String.Format("{0}-{1:D2}-{2:D2}", Date.Today.Year, Date.Today.Month, Date.Today.Day)
                mySheet.Range("Cell_Org").Select
                str1 = "OK"
                ' Unlocks every cell, relocks only the LockNameList ranges, then protects the
                ' sheet and allows selecting unlocked cells only.
                mySheet.Cells.Locked = False
                mySheet.UsedRange.Locked = False
                For Each key As String In LockNameList
                    mySheet.Range(key).Locked = True
                Next key
                LockMySheet(True)
                With mySheet
                    .EnableSelection = XlEnableSelection.xlUnlockedCells
                End With
            Else
                str1 = "Error"
                If Not mySheet Is Nothing Then
                    mySheet.Names.Item("Cell_Scr").RefersToRange.Value = "出错 / Error"
                End If
            End If
            MessageBox.Show(
                Err_info,
                str1,
                MessageBoxButtons.OK,
                MessageBoxIcon.Information,
                MessageBoxDefaultButton.Button1,
                MessageBoxOptions.ServiceNotification)
        End If

        CleanUpCom(False)

        ' Ends the process immediately; each check above depends on this so that no code after an
        ' Ext call runs.
        Environment.Exit(0)
    End Sub
End Module
