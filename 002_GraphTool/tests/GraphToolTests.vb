Imports System.Configuration
Imports Xunit

' The forms are shown under Mono on the display that xvfb-run gives, and what they paint is read back
' through DrawToBitmap.
Public Class GraphToolTests

    ''' <summary>Counts the blue squares that PaintForm's panel shows on its 16 x 16 grid, column by column.</summary>
    Private Shared Function SquaresShown(form As PaintForm) As List(Of Point)
        Dim panel As Control = form.Controls("PaintPanel")
        Dim shown As New List(Of Point)
        Using bmp As New Bitmap(panel.Width, panel.Height)
            panel.DrawToBitmap(bmp, New Rectangle(0, 0, panel.Width, panel.Height))
            ' Sampling at offset 15 inside each 25-pixel cell gives 16 positions per axis (0 to
            ' 375), and the outer loop on x orders the list column by column, so index 15 is the
            ' bottom of the first column and index 16 is the top of the second.
            For x As Integer = 0 To 375 Step 25
                For y As Integer = 0 To 375 Step 25
                    If bmp.GetPixel(x + 15, y + 15).ToArgb() = Color.Blue.ToArgb() Then shown.Add(New Point(x, y))
                Next
            Next
        End Using
        Return shown
    End Function

    ''' <summary>
    ''' The settings object is reached through reflection on its Default property, so the tests can
    ''' read and change RamValue.
    ''' </summary>
    Private Shared Function Settings() As ApplicationSettingsBase
        Return CType(GetType(PaintForm).Assembly.GetType("GraphTool.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
    End Function

    <Fact>
    Public Sub PaintForm_TicksAddOneSquareEachUntilRamValueIsDrawn()
        ' RamValue 4194304 KB = 4096 MB = 40 squares of 100 MB.
        Assert.Equal(4194304, Settings()("RamValue"))
        Using form As New PaintForm()
            form.Show()
            Assert.Empty(SquaresShown(form))

            ' 17 ticks fill the first column's 16 cells and then the top cell of the second
            ' column.
            For tick As Integer = 1 To 17
                form.MyTimer_Tick(0)
            Next
            Dim shown = SquaresShown(form)
            Assert.Equal(17, shown.Count)
            Assert.Equal(New Point(0, 375), shown(15))
            Assert.Equal(New Point(25, 0), shown(16))

            ' These bring the total to 117 ticks, yet the count stays at 40, so drawing stops once
            ' RamValue is reached.
            For tick As Integer = 1 To 100
                form.MyTimer_Tick(0)
            Next
            Assert.Equal(40, SquaresShown(form).Count)
        End Using
    End Sub

    <Fact>
    Public Sub PaintForm_NeverShowsMoreThan256Squares()
        Dim ramValue = Settings()("RamValue")
        ' 300 * 100 * 1024 KB is 300 squares of 100 MB, more than the 256 cells of the 16 x 16
        ' grid.
        Settings()("RamValue") = 300 * 100 * 1024
        Try
            Using form As New PaintForm()
                form.Show()
                For tick As Integer = 1 To 300
                    form.MyTimer_Tick(0)
                Next
                Assert.Equal(256, SquaresShown(form).Count)
            End Using
        Finally
            ' Restoring the value keeps the other test's 4194304 assertion valid.
            Settings()("RamValue") = ramValue
        End Try
    End Sub

    <Fact>
    Public Sub UpdateProgressForm_OpensAsFixedDialogCentredOnScreen()
        Using dialog As New UpdateProgressForm()
            dialog.Show()
            Assert.Equal(FormStartPosition.CenterScreen, dialog.StartPosition)
            Assert.False(dialog.ControlBox)
            Assert.Equal(FormBorderStyle.FixedDialog, dialog.FormBorderStyle)
        End Using
    End Sub

    ''' <summary>On .NET Framework a ProgressBar calls OnPaint only when it has ControlStyles.UserPaint.</summary>
    Private Class PaintedBar
        Inherits VerticalProgressBar

        Public ReadOnly Property PaintsItself As Boolean
            Get
                Return GetStyle(ControlStyles.UserPaint)
            End Get
        End Property
    End Class

    <Fact>
    Public Sub VerticalProgressBar_FillsFromTheBottom()
        Using bar As New PaintedBar With {.Size = New Size(100, 100), .Maximum = 100, .Value = 30, .ForeColor = Color.Red}
            ' Without UserPaint the bar's own painting would not run, and the pixel checks below
            ' would test nothing.
            Assert.True(bar.PaintsItself)
            Using bmp As New Bitmap(100, 100)
                bar.DrawToBitmap(bmp, New Rectangle(0, 0, 100, 100))
                ' Value 30 of 100 on a 100-pixel bar fills rows 70 to 99, so y = 75 is filled and
                ' y = 65 is not.
                Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(95, 75).ToArgb())
                Assert.NotEqual(Color.Red.ToArgb(), bmp.GetPixel(95, 65).ToArgb())

                bar.Value = 100
                bar.DrawToBitmap(bmp, New Rectangle(0, 0, 100, 100))
                ' At Value = Maximum the fill reaches the top rows.
                Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(95, 2).ToArgb())
            End Using
        End Using
    End Sub

End Class
