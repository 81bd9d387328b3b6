' Sizes a form of full screen width around a tab strip, with three link labels on the right of the
' header row. Load works out every dimension from the primary screen width. After the form is
' shown, it runs the Program steps in order on a background thread and then exits the application.
' Hovering over a tab header selects that tab, and the headers are painted by the form's own
' handler.
Imports System.Threading
Public Class Form1
    Private lastHoverTabIndex As Integer = -1
    Private isLayouting As Boolean = False ' 防止重入布局
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The flag stays set for the whole layout pass, so a call that arrives during it returns
        ' at once.
        If isLayouting Then Exit Sub
        isLayouting = True
        ' 暂停布局（防止闪烁和重复触发）
        Me.SuspendLayout()

        ' 获取屏幕区域
        Dim screenBounds As Rectangle = Screen.PrimaryScreen.Bounds

        '功能区
        Dim tabControlWidth As Integer = screenBounds.Width
        ' Every size comes from the screen width. On a 1920-pixel screen the content is 1080 high
        ' and each header is 213 wide and 53 high, so formheight is 1133 and the control sits 32
        ' down.
        Dim tabheight As Integer = CInt(tabControlWidth * 9 / 16)
        Dim tabwidth As Integer = CInt(tabControlWidth / 9)
        Dim tabheaderHeight As Integer = CInt(tabwidth * 0.25)
        Dim formheight As Integer = tabheaderHeight + tabheight
        Dim tabControlTop As Integer = CInt(tabheaderHeight * 0.6)
        TabControl1.Location = New Point(0, tabControlTop)
        TabControl1.Size = New Size(tabControlWidth, formheight)
        TabControl1.SizeMode = TabSizeMode.Fixed
        TabControl1.ItemSize = New Size(tabwidth, tabheaderHeight)


        'Linklabel布局

        ' 窗体尺寸 = TabControl 尺寸
        Me.ClientSize = New Size(tabControlWidth, formheight + tabControlTop)

        ' Centres the client area vertically; this position holds because the constructor sets
        ' StartPosition to Manual.
        Me.Location = New Point(0, (screenBounds.Height - formheight - tabControlTop) \ 2)

        Dim margin As Integer = tabheaderHeight
        LinkLabel1.Font = TabControl1.Font
        LinkLabel2.Font = TabControl1.Font
        LinkLabel3.Font = TabControl1.Font
        LinkLabel1.BackColor = TabControl1.BackColor
        LinkLabel2.BackColor = TabControl1.BackColor
        LinkLabel3.BackColor = TabControl1.BackColor

        Dim centerY As Integer = TabControl1.Top + (tabheaderHeight - LinkLabel1.Height) \ 2
        LinkLabel1.Location = New Point(ClientSize.Width - LinkLabel1.Width - 8, centerY)
        ' The labels run leftward from 8 pixels inside the right edge, with a gap of half the
        ' header height between them (26 pixels in the 1920 example).
        LinkLabel2.Location = New Point(LinkLabel1.Left - margin \ 2 - LinkLabel2.Width, centerY)
        LinkLabel3.Location = New Point(LinkLabel2.Left - margin \ 2 - LinkLabel3.Width, centerY)

        ' The labels overlap the header strip of the tab control, so they must be drawn above it.
        LinkLabel1.BringToFront()
        LinkLabel2.BringToFront()
        LinkLabel3.BringToFront()

        ' 最后恢复布局
        TabControl1.DrawMode = TabDrawMode.OwnerDrawFixed
        ' DrawMode is switched only here, so DrawItem begins painting the headers after layout is
        ' done.
        Me.ResumeLayout(True)
        isLayouting = False

    End Sub

    Public Sub New()
        ' VB.Net 文件中的构造函数
        InitializeComponent() ' ← 这里会初始化控件
        ShowInTaskbar = False
        KeyPreview = True
        StartPosition = FormStartPosition.Manual
        Me.DoubleBuffered = True
    End Sub
    Private autoRunMode As Boolean = True
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If autoRunMode Then
            Dim backgroundThread As New Thread(AddressOf RunBusinessLogic)
            ' The thread runs in an STA apartment as a background thread, so it cannot keep the
            ' process alive on its own.
            backgroundThread.SetApartmentState(ApartmentState.STA)
            backgroundThread.IsBackground = True
            backgroundThread.Start()
        End If
    End Sub

    Private Sub RunBusinessLogic()
        Try
            ' The steps run strictly in this order with no checks between them, so each step
            ' relies on the earlier ones having finished without throwing.
            Program.Check_Err()
            Program.Verify_Rngs()
            Program.Set_Fmls()
            Program.Cal_Comp()
            Program.Cal_Detail()
            Program.Ext()
        Catch ex As Exception
            ' An exception from any step shows its full text and ends the process with exit code
            ' 1; a normal finish reaches Application.Exit in Finally.
            MessageBox.Show("异常信息：" & ex.ToString(), "COM错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Environment.Exit(1)
        Finally
            Application.Exit()
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same sequence on the UI thread after hiding the form, then closes it.
    ''' </summary>
    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.OK
        Me.Hide()
        Program.Check_Err()
        Program.Verify_Rngs()
        Program.Set_Fmls()
        Program.Cal_Comp()
        Program.Cal_Detail()
        Program.Ext()

        Me.Close()
    End Sub
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs)
        Application.Exit()
    End Sub
    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Process.Start("www.lpc-tools.example")
        LinkLabel1.LinkVisited = True
    End Sub
    Private Sub LinkLabel2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Process.Start("mailto:support@lpc-tools.example")
        LinkLabel2.LinkVisited = True
    End Sub
    Private Sub LinkLabel3_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel3.LinkClicked
        Process.Start("www.lpc-tools.example/dl/LPC Help.pdf")
        LinkLabel3.LinkVisited = True
    End Sub
    Private Sub TabControl1_MouseMove(sender As Object, e As MouseEventArgs) Handles TabControl1.MouseMove
        ' 遍历所有 Tab 项的边界，判断鼠标是否悬停在某一项上
        For i As Integer = 0 To TabControl1.TabPages.Count - 1
            Dim tabRect As Rectangle = TabControl1.GetTabRect(i)
            If tabRect.Contains(e.Location) Then
                ' Changes SelectedIndex only when the hovered index differs from the remembered
                ' one.
                If lastHoverTabIndex <> i Then
                    ' 切换到当前悬停 Tab
                    TabControl1.SelectedIndex = i
                    lastHoverTabIndex = i
                End If
                Exit For
            End If
            lastHoverTabIndex = -1
        Next
    End Sub
    ''tabcontrol1 设置grayscred
    Private Sub TabControl1_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles TabControl1.DrawItem
        e.DrawBackground()
        e.DrawFocusRectangle()
        ' 获取TabControl对象
        Dim tabCtrl As TabControl = CType(sender, TabControl)
        Dim tabRect As Rectangle = tabCtrl.GetTabRect(e.Index)

        ' 扩大绘制区域（左右加大）
        tabRect.X -= 2
        ' Widens the fill by 2 pixels on each side so the gray covers the edges of the header.
        tabRect.Width += 4

        ' Selected and unselected headers differ only in text colour: maroon against black.
        Dim isSelected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        ' 文字居中设置
        Dim stringFormat As New StringFormat()
        stringFormat.Alignment = StringAlignment.Center
        stringFormat.LineAlignment = StringAlignment.Center

        If isSelected Then
            e.Graphics.FillRectangle(Brushes.LightGray, tabRect)
            Using selectedFont As New Font(tabCtrl.Font, FontStyle.Regular)
                e.Graphics.DrawString(tabCtrl.TabPages(e.Index).Text, selectedFont, Brushes.Maroon, tabRect, stringFormat)
            End Using
        Else
            e.Graphics.FillRectangle(Brushes.LightGray, tabRect)
            Using normalFont As New Font(tabCtrl.Font, FontStyle.Regular)
                e.Graphics.DrawString(tabCtrl.TabPages(e.Index).Text, normalFont, Brushes.Black, tabRect, stringFormat)
            End Using
        End If
        ' 释放 StringFormat
        stringFormat.Dispose()

    End Sub

End Class
