''' <summary>
''' On load, sets the start position to screen center, removes the control box and the minimize and
''' maximize buttons, and gives the form a fixed dialog border.
''' </summary>
Public Class UpdateProgressForm
    Private Sub UpdateProgressForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        StartPosition = FormStartPosition.CenterScreen
        ControlBox = False
        MinimizeBox = False
        MaximizeBox = False
        'überschreiben des Rahmenstils für das Lade- /Updateformular
        FormBorderStyle = FormBorderStyle.FixedDialog
    End Sub


End Class
