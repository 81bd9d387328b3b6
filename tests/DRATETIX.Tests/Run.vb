Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel
Imports Xunit

' Every run shares the one Xvfb display, and its message boxes are found by caption.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a built program as a user does: its folder copied to a temporary folder with the test's
''' workbook beside it, started with mono on the display of the test command. Each message box is
''' answered with Return, found by its caption (xdotool); the program must end by itself.
''' </summary>
Public Class Run
    Public ReadOnly Captions As New List(Of String)
    ''' <summary>The workbook that the run left, or Nothing.</summary>
    Public ReadOnly Book As XLWorkbook
    ''' <summary>Where the program's form (Form1) last stood, and the display that it ran on.</summary>
    Public FormArea As Rectangle
    Public ReadOnly Display As Rectangle

    Private Shared ReadOnly Here As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
    ' tests/DRATETIX.Tests/bin/<Configuration>/net48
    Private Shared ReadOnly Root As String = Here.Parent.Parent.Parent.Parent.Parent.FullName
    Private Shared ReadOnly Config As String = Here.Parent.Name

    Public Sub New(part As String, Optional change As Action(Of IXLWorksheet) = Nothing, Optional withBook As Boolean = True)
        Dim dir As String = Path.Combine(Path.GetTempPath(), "dratetix-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each f In Directory.GetFiles(Path.Combine(Root, part, "src", "bin", Config, "net48"))
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        Dim bookPath As String = Path.Combine(dir, "DALVARA-LPC-Sheet.xlsx")
        File.Delete(bookPath)
        If withBook Then
            Using wb As New XLWorkbook(Path.Combine(Root, "001_DRATETIX", "src", "DALVARA-LPC-Sheet.xlsx"))
                Dim ws As IXLWorksheet = wb.Worksheet("DALVARA-Sheet")
                Cell(ws, "Cell_Speed").Value = 1
                If change IsNot Nothing Then change(ws)
                wb.SaveAs(bookPath)
            End Using
        End If

        Dim p As Process = Process.Start(New ProcessStartInfo("mono", "DRATETIX.exe") With {.WorkingDirectory = dir, .UseShellExecute = False})
        Dim answered As New HashSet(Of String)
        Dim size() As String = Xdotool("getdisplaygeometry").Split()
        Display = New Rectangle(0, 0, CInt(size(0)), CInt(size(1)))
        Dim deadline As Date = Now.AddSeconds(90)
        Do Until p.WaitForExit(300)
            If Now > deadline Then
                p.Kill()
                Assert.True(False, part & " did not end; boxes answered: " & String.Join(", ", Captions))
            End If
            ' xdotool's own name search misses captions that are not Latin-1, so names are compared here.
            For Each w In Xdotool("search --maxdepth 1 --name .").Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim caption As String = Xdotool("getwindowname " & w).Trim()
                If caption = "Form1" Then
                    Dim g As Match = Regex.Match(Xdotool("getwindowgeometry " & w), "(-?\d+),(-?\d+).*?(\d+)x(\d+)", RegexOptions.Singleline)
                    ' The window may have closed since its name was read.
                    If g.Success Then FormArea = New Rectangle(CInt(g.Groups(1).Value), CInt(g.Groups(2).Value), CInt(g.Groups(3).Value), CInt(g.Groups(4).Value))
                End If
                If {"OK", "Error", "提示", "COM错误"}.Contains(caption) AndAlso answered.Add(w) Then
                    Captions.Add(caption)
                    Xdotool("key --window " & w & " Return")
                End If
            Next
        Loop
        If File.Exists(bookPath) Then Book = New XLWorkbook(bookPath)
    End Sub

    Private Shared Function Xdotool(args As String) As String
        Dim x As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim out As String = x.StandardOutput.ReadToEnd()
        x.WaitForExit()
        Return out
    End Function

    Public Shared Function Named(ws As IXLWorksheet, name As String) As IXLRange
        Return ws.DefinedName(name).Ranges.First()
    End Function

    Public Shared Function Cell(ws As IXLWorksheet, name As String) As IXLCell
        Return Named(ws, name).FirstCell()
    End Function
End Class
