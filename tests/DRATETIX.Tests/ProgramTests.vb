Imports ClosedXML.Excel
Imports Xunit
Imports DRATETIX.Tests.Run

Public Class ProgramTests
    Private Const Done As String = "完成 / Completed"
    Private Const Failed As String = "出错 / Error"

    ' Shipped data: the loads cross in layer 4, which splits into 1.2 above and 1.8 below.
    Private Shared Sub AssertSplit(ws As IXLWorksheet)
        ' The third argument is the number of decimal places compared, so lengths and thicknesses
        ' must agree to six places and loads to two.
        Assert.Equal(1.2, Named(ws, "Col_Thick").Cell(4, 1).GetDouble(), 6)
        Assert.Equal(1.8, Named(ws, "Col_Thick").Cell(5, 1).GetDouble(), 6)
        Assert.Equal(10.2, Cell(ws, "Cell_UpLength").GetDouble(), 6)
        Assert.Equal(869.4, Cell(ws, "Cell_UpLoad").GetDouble(), 2)
        Assert.Equal(851.57, Cell(ws, "Cell_LowLoad").GetDouble(), 2)
        Assert.StartsWith(Done, Cell(ws, "Cell_Scr").GetText())
    End Sub

    <Fact>
    Public Sub Current_BalanceMode_SplitsTheCrossingLayerOnALockedCopy()
        Dim r As New Run("001_DRATETIX")
        ' Exactly one box was answered, and it was the OK box, so no warning or error box came up
        ' during the run.
        Assert.Equal({"OK"}, r.Captions)
        ' The form must have been seen at least once, and it must lie wholly on the display.
        Assert.True(Not r.FormArea.IsEmpty AndAlso r.Display.Contains(r.FormArea), "form at " & r.FormArea.ToString())
        Dim org As IXLWorksheet = r.Book.Worksheet("DALVARA-Sheet")
        ' Single fails unless the run left exactly one sheet whose name begins with CAL.
        Dim cal As IXLWorksheet = r.Book.Worksheets.Single(Function(s) s.Name.StartsWith("CAL"))
        AssertSplit(cal)
        Assert.True(cal.IsProtected)
        Assert.False(org.IsProtected)
        ' The original sheet stays unprotected and its status cell stays empty, so the results
        ' appear only on the copy.
        Assert.True(Cell(org, "Cell_Scr").IsEmpty())
        ' The double line lies under data row 4, between the two parts of the split layer that
        ' AssertSplit reads from rows 4 and 5.
        Assert.Equal(XLBorderStyleValues.Double, Named(cal, "Rng_Data").Cell(4, 1).Style.Border.BottomBorder)
        For Each locked In {"Cell_Scr", "Rng_Logo", "Rng_Mail", "Rng_Web"}
            Assert.True(Named(cal, locked).LastCell().Style.Protection.Locked, locked)
        Next
        Assert.False(Cell(cal, "Cell_Dia").Style.Protection.Locked)
    End Sub

    ' 900 is met inside layer 4 (0.8 of it above); 1000 at the bottom of layer 3, with no row
    ' inserted.
    <Theory>
    <InlineData(900, 9.8, 906.83, 7)>
    <InlineData(1000, 9.0, 1017.36, 6)>
    Public Sub Current_TargetMode_StopsWhereTheLowerLoadMeetsTheTarget(target As Double, upLength As Double, lowLoad As Double, dataRows As Integer)
        Dim r As New Run("001_DRATETIX", Sub(ws) Cell(ws, "Cell_LowLoad").Value = target)
        Assert.Equal({"OK"}, r.Captions)
        Dim cal As IXLWorksheet = r.Book.Worksheets.Single(Function(s) s.Name.StartsWith("CAL"))
        Assert.Equal(upLength, Cell(cal, "Cell_UpLength").GetDouble(), 6)
        Assert.Equal(lowLoad, Cell(cal, "Cell_LowLoad").GetDouble(), 2)
        ' The shipped Rng_Data has 6 rows, and splitting a layer adds one: 7 rows for target 900,
        ' 6 rows for target 1000.
        Assert.Equal(dataRows, Named(cal, "Rng_Data").RowCount())
    End Sub

    <Fact>
    Public Sub Earlier_BalanceMode_FindsTheSameSplitBesideABackup()
        Dim r As New Run("002_DRATETIX")
        ' 提示: the backup warns that it could not release the copy (no COM here).
        Assert.Equal({"提示", "OK"}, r.Captions)
        AssertSplit(r.Book.Worksheet("DALVARA-Sheet"))
        Assert.Contains(r.Book.Worksheets, Function(s) s.Name.StartsWith("backup"))
    End Sub

    <Theory>
    <InlineData("001_DRATETIX", "LowLoadNotANumber")>
    <InlineData("001_DRATETIX", "LowLoadBelow99")>
    <InlineData("001_DRATETIX", "LowLoadNearCapacity")>
    <InlineData("001_DRATETIX", "Shallow")>
    <InlineData("001_DRATETIX", "NineColumns")>
    <InlineData("001_DRATETIX", "MissingName")>
    <InlineData("001_DRATETIX", "NoWorkbook")>
    <InlineData("001_DRATETIX", "NoCrossing")>
    <InlineData("002_DRATETIX", "Shallow")>
    <InlineData("002_DRATETIX", "NoCrossing")>
    Public Sub Refusals_EndWithAnError(part As String, which As String)
        ' For NoWorkbook, no file is written beside the program, so Spoil never runs and the
        ' program finds no workbook.
        Dim r As New Run(part, Sub(book) Spoil(book, which), which <> "NoWorkbook")
        ' Other boxes may come first; only the last caption has to be Error.
        Assert.Equal("Error", r.Captions.Last())
        If which = "NoWorkbook" Then
            Assert.Null(r.Book)
            Return
        End If
        ' Exactly one sheet must show the failure text in its status cell.
        Dim ws As IXLWorksheet = r.Book.Worksheets.Single(Function(s) Cell(s, "Cell_Scr").GetString() = Failed)
        Assert.False(ws.IsProtected)
        ' Only the search past the last layer ("no position") fills the upper length, down to the
        ' bottom; every other refusal comes before the search.
        If which = "NoCrossing" Then
            ' 12 is the depth down to the bottom of the last layer, where the search stops.
            Assert.Equal(12.0, Cell(ws, "Cell_UpLength").GetDouble(), 6)
        Else
            Assert.True(Cell(ws, "Cell_UpLength").IsEmpty())
        End If
    End Sub

    Private Shared Sub Spoil(ws As IXLWorksheet, which As String)
        Select Case which
            Case "LowLoadNotANumber" : Cell(ws, "Cell_LowLoad").Value = "abc"
            Case "LowLoadBelow99" : Cell(ws, "Cell_LowLoad").Value = 50
            Case "LowLoadNearCapacity" : Cell(ws, "Cell_LowLoad").Value = 1900
            ' The first four layers become 0.5 thick each, 2 in all.
            Case "Shallow" : Named(ws, "Col_Thick").Range(1, 1, 4, 1).Value = 0.5
            ' B to J is nine columns, over the six rows 5 to 10.
            Case "NineColumns" : ws.DefinedName("Rng_Data").SetRefersTo("'DALVARA-Sheet'!$B$5:$J$10")
            Case "MissingName" : ws.DefinedNames.Delete("Rng_Web")
            ' A bearing value this large keeps the loads from crossing in any layer.
            Case "NoCrossing" : Cell(ws, "Cell_UnitBear").Value = 100000
        End Select
    End Sub
End Class
