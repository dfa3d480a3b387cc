' Shows the two pieces of GraphTool that the program itself does not open: the update progress
' dialog, with its labels and bar set as an updater would set them, and a VerticalProgressBar.
Module Example

    <STAThread()>
    Sub Main()
        Dim dialog As New GraphTool.UpdateProgressForm()
        dialog.Controls("LblStatus").Text = "Downloading update..."
        dialog.Controls("LblSpeed").Text = "1.5 MB/s"
        dialog.Controls("LblProgressPercentage").Text = "60 %"
        CType(dialog.Controls("ProgressBarDownload"), ProgressBar).Value = 60
        dialog.Show()

        Dim barForm As New Form With {.Text = "VerticalProgressBar", .StartPosition = FormStartPosition.Manual}
        barForm.Controls.Add(New GraphTool.VerticalProgressBar With {
            .Location = New Point(20, 20), .Size = New Size(30, 200), .Value = 60, .ForeColor = Color.Green})
        Application.Run(barForm)
    End Sub

End Module
