''' <summary>
''' Draws a progress bar that fills upward from the bottom in ForeColor, and the constructor turns
''' on user painting so that OnPaint runs. Below Maximum, the bar height is the client height times
''' Value over Maximum, rounded, so height 200, Value 30 and Maximum 100 give 60, drawn from y 140.
''' At Maximum the whole client area is filled.
''' </summary>
Public Class VerticalProgressBar
    Inherits ProgressBar

    Public Sub New()
        ' A ProgressBar calls OnPaint only when it paints itself.
        SetStyle(ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim fRect As Rectangle
        Dim g As Graphics = e.Graphics
        Dim rec As Rectangle = Me.ClientRectangle

        If Me.Value = Me.Maximum Then
            fRect = rec
            Dim fillBrush As SolidBrush = New SolidBrush(Me.ForeColor)
            g.FillRectangle(fillBrush, fRect)
            fillBrush.Dispose()
        Else
            Dim height As Integer = CInt(rec.Height * Me.Value / Me.Maximum)
            fRect = New Rectangle(0, rec.Height - height, rec.Width, height)
            Dim fillBrush As SolidBrush = New SolidBrush(Me.ForeColor)
            g.FillRectangle(fillBrush, fRect)
            fillBrush.Dispose()
        End If

        MyBase.OnPaint(e)

    End Sub
End Class
