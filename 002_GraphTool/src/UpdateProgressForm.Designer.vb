<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class UpdateProgressForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UpdateProgressForm))
        Me.LblStatus = New System.Windows.Forms.Label()
        Me.LblSpeed = New System.Windows.Forms.Label()
        Me.ProgressBarDownload = New System.Windows.Forms.ProgressBar()
        Me.LblProgressPercentage = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'LblStatus
        '
        Me.LblStatus.AutoSize = True
        Me.LblStatus.Location = New System.Drawing.Point(10, 19)
        Me.LblStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LblStatus.Name = "LblStatus"
        Me.LblStatus.Size = New System.Drawing.Size(48, 16)
        Me.LblStatus.TabIndex = 0
        Me.LblStatus.Text = "Label1"
        '
        'LblSpeed
        '
        Me.LblSpeed.AutoSize = True
        Me.LblSpeed.Location = New System.Drawing.Point(10, 48)
        Me.LblSpeed.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LblSpeed.Name = "LblSpeed"
        Me.LblSpeed.Size = New System.Drawing.Size(48, 16)
        Me.LblSpeed.TabIndex = 1
        Me.LblSpeed.Text = "Label2"
        '
        'ProgressBarDownload
        '
        Me.ProgressBarDownload.Location = New System.Drawing.Point(13, 119)
        Me.ProgressBarDownload.Margin = New System.Windows.Forms.Padding(4)
        Me.ProgressBarDownload.Name = "ProgressBarDownload"
        Me.ProgressBarDownload.Size = New System.Drawing.Size(354, 17)
        Me.ProgressBarDownload.TabIndex = 2
        '
        'LblProgressPercentage
        '
        Me.LblProgressPercentage.AutoSize = True
        Me.LblProgressPercentage.Location = New System.Drawing.Point(10, 84)
        Me.LblProgressPercentage.Name = "LblProgressPercentage"
        Me.LblProgressPercentage.Size = New System.Drawing.Size(48, 16)
        Me.LblProgressPercentage.TabIndex = 3
        Me.LblProgressPercentage.Text = "Label3"
        '
        'UpdateProgressForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(389, 149)
        Me.Controls.Add(Me.LblProgressPercentage)
        Me.Controls.Add(Me.ProgressBarDownload)
        Me.Controls.Add(Me.LblSpeed)
        Me.Controls.Add(Me.LblStatus)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UpdateProgressForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Update GraphTool®"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LblStatus As Label
    Friend WithEvents LblSpeed As Label
    Friend WithEvents ProgressBarDownload As ProgressBar
    Friend WithEvents LblProgressPercentage As Label
End Class
