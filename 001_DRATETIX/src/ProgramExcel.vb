Partial Module Program
    ''' <summary>
    ''' Opens DocName in Excel, checks its sheet and names, and reads the layout that the later steps
    ''' use. Every failed check ends the run through Ext.
    ''' </summary>
    Public Sub Check_Err()
        If FilePath Is Nothing Then
            FilePath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DocName)
        End If
        ' A running Excel that already holds the workbook is used as it is. One that holds only
        ' other workbooks is cleared first.
        Dim userXl As Excel.Application = Nothing
        Try
            userXl = GetObject(, "Excel.Application")
        Catch
        End Try
        If userXl IsNot Nothing Then
            For Each wb As Excel.Workbook In userXl.Workbooks
                If wb.Name = DocName Then myBook = wb
            Next
            If myBook Is Nothing Then
                CleanAllExcelOnMissingTarget(userXl)
            Else
                xlApp = userXl
            End If
        End If
        If xlApp Is Nothing Then
            xlApp = CreateObject("Excel.Application")
        End If
        If myBook Is Nothing Then
            If Not IO.File.Exists(FilePath) Then
                Err_info = "找不到文件：" & FilePath & vbCrLf & "File not found: " & FilePath
                Ext()
            End If
            myBook = xlApp.Workbooks.Open(FilePath)
        End If
        xlApp.Visible = True
        CheckBookAlive()
        If Not eventAttached Then
            AddHandler xlApp.WorkbookBeforeClose, AddressOf App_WorkbookBeforeClose
            eventAttached = True
        End If
        ExcelSetLayer(1)

        Try
            mySheet = myBook.Worksheets(SheetName)
        Catch
            Err_info = "找不到工作表：" & SheetName & vbCrLf & "Worksheet not found: " & SheetName
            Ext()
        End Try
        ' An earlier run leaves the sheet protected with LockPsd.
        LockMySheet(False)
        For Each keyName As String In MyNameList
            Try
                Dim namedRange As Excel.Range = mySheet.Names.Item(keyName).RefersToRange
            Catch
                Err_info = "缺少名称：" & keyName & vbCrLf & "Missing name: " & keyName
                Ext()
            End Try
        Next

        With mySheet.Names.Item("Rng_Data").RefersToRange
            RngData_Row1 = .Row
            RngData_Col1 = .Column
            RngData_RowNum = .Rows.Count
            RngData_ColNum = .Columns.Count
        End With
        Col_Show1 = mySheet.Names.Item("Col_Show").RefersToRange.Column
        Col_Thick1 = mySheet.Names.Item("Col_Thick").RefersToRange.Column
        Col_UnitFric1 = mySheet.Names.Item("Col_UnitFric").RefersToRange.Column
        Col_UpCfc1 = mySheet.Names.Item("Col_UpCfc").RefersToRange.Column
        Col_Fric1 = mySheet.Names.Item("Col_Fric").RefersToRange.Column
        Col_UpFric1 = mySheet.Names.Item("Col_UpFric").RefersToRange.Column
        ' DoMark gives a visited marker cell this fill back.
        CellBgColor1 = mySheet.Names.Item("Col_Show").RefersToRange.Cells(1, 1).Interior.Color
        If IsNumeric(mySheet.Names.Item("Cell_Speed").RefersToRange.Value) Then
            speed = CInt(mySheet.Names.Item("Cell_Speed").RefersToRange.Value)
        End If
        ' Ext turns input back on.
        xlApp.Interactive = False
    End Sub

    ''' <summary>
    ''' Detaches the close guard and releases the program's references to Excel.
    ''' </summary>
    Public Sub CleanUpCom(ByVal closeXl As Boolean)
        If eventAttached AndAlso xlApp IsNot Nothing Then
            RemoveHandler xlApp.WorkbookBeforeClose, AddressOf App_WorkbookBeforeClose
            eventAttached = False
        End If
        For Each comObj As Object In New Object() {mySheet, myBook, xlApp}
            Try
                If comObj IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(comObj)
            Catch
            End Try
        Next
        mySheet = Nothing
        myBook = Nothing
        xlApp = Nothing
    End Sub
End Module
