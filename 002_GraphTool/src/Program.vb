Module Program

    ''' <summary>
    ''' Opens PaintForm with a timer that calls MyTimer_Tick PaintForm.TickAnzahl times a second.
    ''' </summary>
    <STAThread()>
    Sub Main()
        Dim form As New PaintForm()
        Dim timer As New Timer With {.Interval = 1000 \ PaintForm.TickAnzahl}
        AddHandler timer.Tick, Sub() form.MyTimer_Tick(0)
        timer.Start()
        Application.Run(form)
    End Sub

End Module
