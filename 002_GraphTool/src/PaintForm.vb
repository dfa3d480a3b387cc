Public Class PaintForm

    'Konstante Werte für Größe des Panels
    Private Const QuadratGroesse As Integer = 20 'Größe der Quadrate
    Private Const Abstand As Integer = 5 'Abstand zwischen den Quadraten
    Private Const PanelBreite As Integer = 600 'Breite des Panels
    Private Const PanelHoehe As Integer = 600 'Höhe des Panels

    Private Settings As My.MySettings = My.MySettings.Default
    Private Const FlaecheBreite As Integer = 400 ' Breite der Fläche
    Private Const FlaecheHoehe As Integer = 400 ' Höhe der Fläche
    Private Const RamProQuadratInMB As Integer = 100 ' Speicherplatz pro Quadrat in MB
    Private Const AnimationsdauerInSekunden As Integer = 60 ' Gesamtdauer der Animation
    Public Const TickAnzahl As Integer = 60 ' Anzahl der Timer-Ticks pro Sekunde
    Private GesamtQuadrate As Integer = 0 'Gesamtanzahl der Quadrate
    Private GezeichneteQuadrate As Integer = 0
    Private GesamtTickAnzahl As Integer = 18000 ' Anzahl der Timer-Ticks für die gesamte Animation

    'Die Methode "GetGpuRamInMB()" wird aufgerufen, um den Arbeitsspeicher der Grafikkarte in Megabyte abzurufen.
    'Die Konstante "RamProQuadratInMB" gibt an, wie viel RAM benötigt wird, um ein Quadrat darzustellen.
    'Die Variable "GesamtQuadrate" wird auf die Anzahl der Quadrate gesetzt, 
    'indem die Gesamtmenge an RAM durch den RAM pro Quadrat geteilt wird.

    Private Sub PaintForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim gpuRamInMb As Integer = GetGpuRamInMB() 'Gesamtanzahl des Arbeitsspeichers in der Grafikkarte
        ' Integer division drops the remainder: 8192 MB gives 81 squares, and anything under 100
        ' MB gives 0 squares.
        GesamtQuadrate = gpuRamInMb \ RamProQuadratInMB 'Anzahl der Pixelquadrate
        PaintPanel.Refresh() 'neu zeichnen
    End Sub

    ''' <summary>
    ''' Integer division by 1024 drops the remainder, so 4194304 gives 4096.
    ''' </summary>
    Public Function GetGpuRamInMB() As Integer
        'Gesamtanzahl des Arbeitsspeichers in der Grafikkarte
        Return Settings.RamValue \ 1024
    End Function

    'Im PaintPanel_Paint-Ereignis wird eine neue Instanz von SolidBrush erstellt, 
    'um die farblichen Quadrate zu zeichnen, und in der Variable "Brush" gespeichert. 
    'Die Farbe des Pinsels wird mit Blau festgelegt.
    'In der inneren Schleife werden die Quadrate nebeneinander auf den Bildschirm gezeichnet, jedoch nur, 
    'solange weniger Quadrate gezeichnet wurden als "GezeichneteQuadrate".
    'Andernfalls werden die Schleifen mit "Exit For" abgebrochen.

    Private Sub PaintPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles PaintPanel.Paint
        Using Brush = New SolidBrush(Color.Blue)
            Dim quadrateGezeichnet As Integer = 0

            ' A step of 25 is the square size 20 plus the gap 5. The values 0 to 375 give 16
            ' positions per axis, so at most 256 squares are ever shown. The inner loop runs over
            ' y, so squares fill column by column.
            For x As Integer = 0 To 379 Step 25 'Breite des Toleranz-Pixelquadrat abgebrochen, 
                'letztes Pixelquadrat kam nicht mehr auf der äußeren Leinwand an
                For y As Integer = 0 To 379 Step 25
                    If quadrateGezeichnet < GezeichneteQuadrate Then
                        e.Graphics.FillRectangle(Brush, x, y, QuadratGroesse, QuadratGroesse)
                        quadrateGezeichnet += 1
                    Else
                        Exit For
                    End If
                Next
                ' Exit For in the inner loop only leaves the y loop, so the x loop must stop here
                ' too.
                If quadrateGezeichnet >= GezeichneteQuadrate Then
                    Exit For
                End If
            Next
        End Using
    End Sub

    ' Es wird berechnet, wie viele Quadrate bei jedem Timer-Tick gezeichnet werden sollen (quadrateProTick),
    ' basierend auf der Gesamtanzahl der Quadrate (GesamtQuadrate) und der Gesamtanzahl der Timer-Ticks (GesamtTickAnzahl).
    ' Der übergebene Wert von quadrateProTick wird dabei überschrieben.
    ' Ist das Ergebnis 0, wird es auf 1 gesetzt, damit bei jedem Timer-Tick mindestens ein Quadrat gezeichnet wird.

    Public Sub MyTimer_Tick(quadrateProTick As Integer)
        ' Berechnung der Anzahl der Quadrate, die pro Tick gezeichnet werden
        quadrateProTick = GesamtQuadrate \ GesamtTickAnzahl

        ' GesamtQuadrate \ 18000 stays 0 below 18000 squares, so in that range exactly one square
        ' is added per tick.
        If quadrateProTick = 0 Then quadrateProTick = 1
        'Überprüfen, ob die Gesamtzahl der gezeichneten Quadrate kleiner als die Gesamtzahl der Quadrate ist
        If GezeichneteQuadrate < GesamtQuadrate Then
            ' Anzahl der gezeichneten Quadrate um die Anzahl pro Tick erhöhen
            GezeichneteQuadrate += quadrateProTick
            'Überprüfung, ob die Anzahl der gezeichneten Quadrate die Gesamtzahl überschreitet.
            'Wenn dies der Fall ist, wird die Anzahl der gezeichneten Quadrate auf die 
            'Gesamtzahl zurückgesetzt, um sicherzustellen, dass nicht mehr Quadrate gezeichnet werden, als erforderlich.
            If GezeichneteQuadrate > GesamtQuadrate Then
                ' Clamping keeps the final tick from going past GesamtQuadrate when
                ' quadrateProTick does not divide it evenly.
                GezeichneteQuadrate = GesamtQuadrate
            End If
            'Invalidate sendet ein WM_PAINT Event und 
            'initiiert so den PaintEventhandler
            PaintPanel.Invalidate()
        End If

    End Sub

End Class
