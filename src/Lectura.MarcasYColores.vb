' Reads filled marks from a scanned sheet bitmap and finds printed dark bands on it, working only
' through GetPixel reads of the red channel and SetPixel writes. CorreccionAlternativasEncuesta200
' samples ten boxes per question at positions built from the shared MarcaAlternativasX/Y tables,
' Kx, InclinacionY and FactorHoja. It stores dark counts and mean tones in the shared ColorMarca
' and TonoMarca arrays, picks a letter per question, paints the chosen box red and builds the
' answer in the shared ContestaMult. The EncontrarDerecha200 variants and EncontrarSuperior200
' walk column or row profiles from LineaV, LineaVContinua and LineaH until they meet a thick
' enough band; on failure they set the shared DetectaError and ErrorInicio and return -1. The
' remaining functions score fixed pixel windows, and the painting ones change what a later sample
' of the same area reads.
Imports System.Drawing
Imports iTextSharp.text.pdf
Imports System.Windows.Forms
Imports MySql.Data.MySqlClient
Imports System.Drawing.Imaging
Imports iTextSharp
Imports System.Data.SqlClient

Partial Public Class Lectura


    ''' <summary>
    ''' Returns one character per question from 1 to CantPreg: a letter "a" to "j" for a single
    ''' mark, "o" when no box is dark enough, and "m" when the leading boxes are too close to tell
    ''' apart. Each box is judged first by its dark-pixel count (0 to 121). When the top two counts
    ''' differ by less than 10, it is judged by its mean red level instead (0 to 255, lower is
    ''' darker). The picture is modified: the chosen box, or all ten boxes on an "m", is painted
    ''' red.
    ''' </summary>
    Private Shared Function CorreccionAlternativasEncuesta200(ByVal picture As Bitmap, ByVal CantPreg As Integer) As String
        Dim Contesta As String = ""
        ' ContestaMult is a shared field, so it is emptied here before the loop appends one
        ' character per question.
        ContestaMult = ""

        Dim Columnas As Integer = 0

        Dim pregunta As Integer
        Dim alter As Integer
        Dim PosXmarca, PosYmarca As Integer

        Dim letra As String
        Dim Y6, Y7 As Integer

        Dim mini As Double
        pregunta = 1

        ' Questions sit in columns of 35: 1 to 35 use column 0, 36 to 70 column 1, and 71 and up
        ' column 2. The row index into MarcaAlternativasX/Y is pregunta - 35 * Columnas, so
        ' question 40 reads row 5 of column 1. Columnas is only ever raised here, which works
        ' because pregunta only increases.
        For pregunta = 1 To CantPreg
            If pregunta > 35 And pregunta < 71 Then Columnas = 1
            If pregunta > 70 Then Columnas = 2
            alter = 0
            Do
                ' Box alter (0 for "a" to 9 for "j") sits 1.25 + 0.5 * alter units right of the
                ' row mark, plus 4.5 units per column, scaled by Kx, FactorHoja and the cosine of
                ' the tilt InclinacionY. For alter 2 in column 1 that is 6.75 units. The Double
                ' result is converted implicitly to Integer.
                PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((1.25 + (0.5 * alter) + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                ' mini is the vertical drift from the tilt over that distance, using the sine of
                ' InclinacionY, and it is subtracted from the row mark's Y. Its column term is 2.5
                ' units per column, where the horizontal formula uses 4.5.
                mini = ((1.25 + (0.5 * alter) + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja)
                PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                ' Slots 1 to 10 of ColorMarca and TonoMarca hold alternatives "a" to "j". All ten
                ' are sampled before any painting, so the red paint below cannot affect this
                ' question's readings.
                ColorMarca(pregunta, alter + 1) = CalculaColorChico(picture, PosXmarca, PosYmarca)
                TonoMarca(pregunta, alter + 1) = CalculaTonoChico(picture, PosXmarca, PosYmarca)
                alter = alter + 1
            Loop Until alter > 9

            ' Y6 and Y7 come from ValorMasAltoDeDiez and SegundoMasAltoDeDiez over the ten dark
            ' counts. In the test below, fewer than 40 dark pixels out of 121 counts as no mark.
            Y6 = ValorMasAltoDeDiez(ColorMarca(pregunta, 1), ColorMarca(pregunta, 2), ColorMarca(pregunta, 3), ColorMarca(pregunta, 4), ColorMarca(pregunta, 5), ColorMarca(pregunta, 6), ColorMarca(pregunta, 7), ColorMarca(pregunta, 8), ColorMarca(pregunta, 9), ColorMarca(pregunta, 10))
            Y7 = SegundoMasAltoDeDiez(ColorMarca(pregunta, 1), ColorMarca(pregunta, 2), ColorMarca(pregunta, 3), ColorMarca(pregunta, 4), ColorMarca(pregunta, 5), ColorMarca(pregunta, 6), ColorMarca(pregunta, 7), ColorMarca(pregunta, 8), ColorMarca(pregunta, 9), ColorMarca(pregunta, 10))
            If Y6 < 40 Then
                letra = "o"
                GoTo salto200
            End If

            ' When the two counts are within 10 of each other, the dark count alone cannot decide,
            ' so the mean tones are compared instead. For example, counts 90 and 85 differ by 5
            ' and send the question to the tone test.
            If Y6 - Y7 < 10 Then

                ' Y6 and Y7 are reused here for the tone values from ValorMasBajoDeDiez and
                ' SegundoMasBajodeDiez, so the gap is taken as Y7 - Y6. Tones 60 and 150 give 90,
                ' enough to pick one letter, while 60 and 100 give 40 and produce "m".
                Y6 = ValorMasBajoDeDiez(TonoMarca(pregunta, 1), TonoMarca(pregunta, 2), TonoMarca(pregunta, 3), TonoMarca(pregunta, 4), TonoMarca(pregunta, 5), TonoMarca(pregunta, 6), TonoMarca(pregunta, 7), TonoMarca(pregunta, 8), TonoMarca(pregunta, 9), TonoMarca(pregunta, 10))
                Y7 = SegundoMasBajodeDiez(TonoMarca(pregunta, 1), TonoMarca(pregunta, 2), TonoMarca(pregunta, 3), TonoMarca(pregunta, 4), TonoMarca(pregunta, 5), TonoMarca(pregunta, 6), TonoMarca(pregunta, 7), TonoMarca(pregunta, 8), TonoMarca(pregunta, 9), TonoMarca(pregunta, 10))
                If Y7 - Y6 < 50 Then
                    letra = "m"
                    ' On "m" every one of the ten boxes is painted, with each position recomputed
                    ' by the same formula as the sampling loop.
                    alter = 0
                    Do

                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((1.25 + (0.5 * alter) + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = ((1.25 + (0.5 * alter) + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja)
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)

                        alter = alter + 1
                    Loop Until alter > 9
                Else
                    ' The letter comes from LetraMasBajaDeDiez over the tones. Each branch below
                    ' repaints only that box, at offset 1.25 for "a" rising by 0.5 per letter to
                    ' 5.75 for "j", matching the sampling formula with alter fixed. A letter
                    ' outside "a" to "j" paints nothing but is still appended.
                    letra = LetraMasBajaDeDiez(TonoMarca(pregunta, 1), TonoMarca(pregunta, 2), TonoMarca(pregunta, 3), TonoMarca(pregunta, 4), TonoMarca(pregunta, 5), TonoMarca(pregunta, 6), TonoMarca(pregunta, 7), TonoMarca(pregunta, 8), TonoMarca(pregunta, 9), TonoMarca(pregunta, 10))

                    If letra = "a" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((1.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (1.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    ElseIf letra = "b" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((1.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (1.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    ElseIf letra = "c" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((2.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (2.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    ElseIf letra = "d" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((2.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (2.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    ElseIf letra = "e" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((3.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (3.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    ElseIf letra = "f" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((3.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (3.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    ElseIf letra = "g" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((4.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (4.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    ElseIf letra = "h" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((4.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (4.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    ElseIf letra = "i" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((5.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (5.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    ElseIf letra = "j" Then
                        PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((5.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        mini = (5.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                        PintarColorChico(picture, PosXmarca, PosYmarca)
                    End If
                End If
            Else
                ' When the counts give a clear leader, the letter comes from LetraMasAltaDeDiez
                ' over the dark counts. The same per-letter offsets as in the tone branch locate
                ' the box to paint.
                letra = LetraMasAltaDeDiez(ColorMarca(pregunta, 1), ColorMarca(pregunta, 2), ColorMarca(pregunta, 3), ColorMarca(pregunta, 4), ColorMarca(pregunta, 5), ColorMarca(pregunta, 6), ColorMarca(pregunta, 7), ColorMarca(pregunta, 8), ColorMarca(pregunta, 9), ColorMarca(pregunta, 10))

                If letra = "a" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((1.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (1.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                ElseIf letra = "b" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((1.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (1.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                ElseIf letra = "c" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((2.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (2.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                ElseIf letra = "d" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((2.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (2.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                ElseIf letra = "e" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((3.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (3.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                ElseIf letra = "f" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((3.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (3.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                ElseIf letra = "g" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((4.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (4.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                ElseIf letra = "h" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((4.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (4.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                ElseIf letra = "i" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((5.25 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (5.25 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                ElseIf letra = "j" Then
                    PosXmarca = MarcaAlternativasX(pregunta - (35 * Columnas)) + ((5.75 + (4.5 * Columnas)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                    mini = (5.75 + (2.5 * Columnas)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    PosYmarca = Math.Round(MarcaAlternativasY(pregunta - (35 * Columnas)) - mini)
                    PintarColorChico(picture, PosXmarca, PosYmarca)
                End If

            End If

' Every path reaches this label with letra set, so one character is appended per question and the
' result has CantPreg characters, such as "aom" for three questions.
salto200:
            ContestaMult = ContestaMult & letra
        Next

        ' The returned string is the same text left in the shared ContestaMult.
        Contesta = ContestaMult

        Return Contesta
    End Function

    ''' <summary>
    ''' Walks left from InicioX looking for a vertical dark band at least 15 columns wide, judged by
    ''' LineaV counts over alto rows below InicioY. It returns the X where that band was first met,
    ''' its right edge. On a negative start row, too many steps or nearing the left border, it sets
    ''' DetectaError and ErrorInicio and returns -1.
    ''' </summary>
    Private Shared Function EncontrarDerecha200(ByVal picture As Bitmap, ByVal InicioX As Integer, ByVal InicioY As Integer, ByVal alto As Integer) As Integer
        Dim Y As Integer
        Dim NLoop, Neg As Integer
        Dim TempoX As Integer
        Dim DetectaRut As Integer = 20

        TempoX = InicioX
        Y = InicioY
        ' A negative start row, such as the -1 these searches return on failure, is rejected
        ' before any pixel is read.
        If Y < 0 Then
            DetectaError = True
            ErrorInicio = "Falla en posicion marca alterY "
            Return -1
        End If

        Neg = 0

        ' Each pass first skips light columns, then measures the dark run. A run shorter than 15
        ' makes the outer loop search again further left, with a fresh 450-step budget.
        Do Until Neg >= 15
            NLoop = 0

            Do Until LineaV(picture, TempoX, Y, alto) > 6
                NLoop = NLoop + 1
                TempoX = TempoX - 1
                If NLoop > 450 Or TempoX < 1 Then
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 2 X "
                    Return -1
                End If
            Loop
            Neg = 0
            NLoop = 0

            ' A column belongs to the run if it or the next column to the left has at least 6 dark
            ' pixels, so a single light column inside the band does not end it. The run is capped
            ' at DetectaRut (20) steps, which is enough to reach the 15 needed.
            Do While (LineaV(picture, TempoX, Y, alto) >= 6 Or LineaV(picture, TempoX - 1, Y, alto) >= 6) And Neg < DetectaRut

                NLoop = NLoop + 1
                Neg = Neg + 1

                TempoX = TempoX - 1
                If NLoop > 40 Or TempoX < 2 Then
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 3 X "
                    Return -1
                End If
            Loop
        Loop
        ' TempoX + Neg undoes the run walk. With dark columns 480 down to 460 and a start at 500,
        ' the first loop stops at 480, the run loop stops after 20 steps at 460, and 460 + 20
        ' returns 480.
        Return TempoX + Neg

    End Function
    ''' <summary>
    ''' Performs the same leftward search as EncontrarDerecha200, but scores each column by
    ''' LineaVContinua, the longest unbroken dark stretch, so scattered dark pixels do not add up. A
    ''' band starts when that stretch exceeds 10 and continues while it is at least 10, with the run
    ''' capped at 20 and a 50-step guard.
    ''' </summary>
    Private Shared Function EncontrarDerecha200Inicial(ByVal picture As Bitmap, ByVal InicioX As Integer, ByVal InicioY As Integer, ByVal alto As Integer) As Integer
        Dim Y As Integer
        Dim NLoop, Neg, Tempo As Integer
        Dim TempoX As Integer
        Dim DetectaRut As Integer = 10
        Dim ExisteRut As Integer = 20


        TempoX = InicioX
        Y = InicioY
        If Y < 0 Then
            DetectaError = True
            ErrorInicio = "Falla en posicion marca alterY "
            Return -1
        End If

        Neg = 0

        Do Until Neg >= 15
            NLoop = 0
            ' Tempo is read before the loop and re-read after each step, so the test always
            ' matches the current TempoX.
            Tempo = LineaVContinua(picture, TempoX, Y, alto)
            Do Until Tempo > DetectaRut
                NLoop = NLoop + 1
                TempoX = TempoX - 1
                If NLoop > 450 Or TempoX < 1 Then
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 2 X "
                    Return -1
                End If
                Tempo = LineaVContinua(picture, TempoX, Y, alto)

            Loop
            Neg = 0
            NLoop = 0

            Do While (LineaVContinua(picture, TempoX, Y, alto) >= DetectaRut Or LineaVContinua(picture, TempoX - 1, Y, alto) >= DetectaRut) And Neg < ExisteRut
                NLoop = NLoop + 1
                Neg = Neg + 1
                TempoX = TempoX - 1
                If NLoop > 50 Or TempoX < 2 Then
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 3 X "
                    Return -1
                End If
            Loop
        Loop
        Return TempoX + Neg

    End Function
    ''' <summary>
    ''' Ignores InicioX and scans right from column 0, no further than column 250, for the first
    ''' band whose run loop takes at least 15 steps. Columns are scored with LineaVContinua over
    ''' alto rows from InicioY. It returns the first column right of that band; errors set
    ''' DetectaError and ErrorInicio and return -1.
    ''' </summary>
    Private Shared Function EncontrarDerecha200Primera(ByVal picture As Bitmap, ByVal InicioX As Integer, ByVal InicioY As Integer, ByVal alto As Integer) As Integer
        Dim Y As Integer
        Dim NLoop, Neg, Tempo As Integer
        Dim TempoX As Integer
        Dim DetectaRut As Integer = 20

        TempoX = InicioX
        Y = InicioY
        TempoX = 0
        If Y < 0 Then
            DetectaError = True
            ErrorInicio = "Falla en posicion marca alterY "
            Return -1
        End If

        Neg = 0
        Tempo = 0

        Do Until Neg >= 15
            NLoop = 0

            ' Tempo is sampled before TempoX advances, so when this loop ends TempoX is already
            ' one column past the first dark column found. Tempo is zeroed after the loop so a
            ' second pass searches afresh.
            Do Until Tempo > 6
                Tempo = LineaVContinua(picture, TempoX, Y, alto)
                NLoop = NLoop + 1
                TempoX = TempoX + 1
                If NLoop > 450 Or TempoX > 250 Then
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 2 X "
                    Return -1
                End If
            Loop
            Tempo = 0
            Neg = 0
            NLoop = 0
            Dim Linea1, Linea2 As Integer
            Linea1 = LineaVContinua(picture, TempoX, Y, alto)
            Linea2 = LineaVContinua(picture, TempoX + 1, Y, alto)
            ' Linea1 and Linea2 are re-read at TempoX before it advances, so each test uses the
            ' previous position's values. With dark columns 10 to 29, the first loop leaves TempoX
            ' at 11, the run loop runs 20 times and exits at 31, and 31 - 1 returns 30.
            Do While (Linea1 >= 6 Or Linea2 >= 6)


                Linea1 = LineaVContinua(picture, TempoX, Y, alto)
                Linea2 = LineaVContinua(picture, TempoX + 1, Y, alto)
                NLoop = NLoop + 1
                Neg = Neg + 1

                TempoX = TempoX + 1
                If NLoop > 70 Or TempoX > 250 Then
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 3 X "
                    Return -1
                End If
            Loop
        Loop
        Return TempoX - 1

    End Function
    ''' <summary>
    ''' Walks down from InicioY looking for a horizontal dark band at least 4 rows high and returns
    ''' the band's top row. A row counts as dark when LineaH finds more than 8 dark pixels among
    ''' ancho pixels running left from X. The function name holds the result: -1 until a candidate
    ''' is found, then the candidate row, and -1 again if a step limit is hit.
    ''' </summary>
    Private Shared Function EncontrarSuperior200(ByVal picture As Bitmap, ByVal InicioX As Integer, ByVal InicioY As Integer, ByVal ancho As Integer) As Integer
        Dim X, TempoY As Integer
        Dim Contador As Integer
        Dim DetectaRut As Integer = 4
        Dim ExisteRut As Integer = 8

        Dim TempoLineaH As Integer
        X = InicioX
        TempoY = InicioY
        TempoLineaH = 0
        Contador = 0
        EncontrarSuperior200 = -1
        Do Until Contador >= 4

            TempoLineaH = 0
            ' An exception thrown during the downward search is swallowed, and the row reached at
            ' that point is then taken as the candidate.
            Try
                Do Until LineaH(picture, X, TempoY, ancho) > ExisteRut
                    TempoLineaH = TempoLineaH + 1
                    TempoY = TempoY + 1


                    If TempoLineaH > 350 Then
                        DetectaError = True
                        ErrorInicio = "Loop en inicio 1 Y "
                        EncontrarSuperior200 = -1
                        GoTo saliendo200
                    End If
                Loop
            Catch ex As Exception
            End Try
            EncontrarSuperior200 = TempoY
            TempoLineaH = 0
            Contador = 0

            ' A row continues the band when it or the row above has at least 8 dark pixels, so the
            ' count runs one row past the band. Rows 100 to 102 dark reach Contador 4 and return
            ' 100, while a 2-row band stops at 3 and the search goes on below it.
            Do While (LineaH(picture, X, TempoY, ancho) >= ExisteRut Or LineaH(picture, X, TempoY - 1, ancho) >= ExisteRut) And Contador < DetectaRut
                TempoY = TempoY + 1

                Contador = Contador + 1
                If Contador > 20 Then
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 2 Y "
                    EncontrarSuperior200 = -1
                    GoTo saliendo200
                End If

            Loop
        Loop
saliendo200:
    End Function
    ''' <summary>
    ''' Counts pixels on row Y whose red value is below the shared Blanco threshold, over n pixels
    ''' from X leftwards (X down to X - n + 1). Only the red channel is read, and coordinates
    ''' outside the bitmap make GetPixel throw.
    ''' </summary>
    Private Shared Function LineaH(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer, ByVal n As Integer) As Integer
        Dim Acumula As Integer = 0
        Dim Neg As Color
        For i As Integer = 0 To n - 1
            Neg = picture.GetPixel(X - i, Y)
            If Neg.R < Blanco Then Acumula = Acumula + 1
        Next
        LineaH = Acumula
    End Function
    ''' <summary>
    ''' Returns the longest unbroken stretch of dark pixels over the same leftward span as LineaH,
    ''' rather than their total. For dark, dark, light, dark, dark, dark it returns 3, where LineaH
    ''' returns 5.
    ''' </summary>
    Private Shared Function LineaHContinua(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer, ByVal n As Integer) As Integer
        Dim Acumula As Integer = 0
        Dim Neg As Color
        Dim Max, Temp As Integer
        Max = 0
        Temp = 0

        For i As Integer = 0 To n - 1
            Neg = picture.GetPixel(X - i, Y)
            If Neg.R < Blanco Then
                Temp = Temp + 1
            Else
                If Max < Temp Then
                    Max = Temp
                End If
                Temp = 0
            End If
        Next
        ' Closes a stretch that reaches the end of the span, which the Else branch never sees.
        If Max < Temp Then Max = Temp
        Acumula = Max
        LineaHContinua = Acumula
    End Function
    ''' <summary>
    ''' Vertical counterpart of LineaH: counts pixels with red below Blanco in column X over n rows
    ''' from Y downwards.
    ''' </summary>
    Private Shared Function LineaV(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer, ByVal n As Integer) As Integer
        Dim Acumula As Integer = 0
        Dim Neg As Color
        For i As Integer = 0 To n - 1
            Neg = picture.GetPixel(X, Y + i)
            If Neg.R < Blanco Then Acumula = Acumula + 1
        Next
        LineaV = Acumula
    End Function
    ''' <summary>
    ''' Vertical counterpart of LineaHContinua: returns the longest unbroken dark stretch in column
    ''' X over n rows from Y downwards.
    ''' </summary>
    Private Shared Function LineaVContinua(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer, ByVal n As Integer) As Integer
        Dim Acumula As Integer = 0
        Dim Neg As Color
        Dim Max, Temp As Integer
        Max = 0
        Temp = 0

        For i As Integer = 0 To n - 1
            Neg = picture.GetPixel(X, Y + i)
            If Neg.R < Blanco Then
                Temp = Temp + 1
            Else
                If Max < Temp Then
                    Max = Temp
                End If
                Temp = 0
            End If
        Next
        If Max < Temp Then Max = Temp
        Acumula = Max
        LineaVContinua = Acumula
    End Function
    Private Shared Function ControlMarca(ByVal X As Integer, ByVal Y As Integer, ByVal picture As Bitmap) As Boolean
        'ESTA FUNCION TIENE COMO OBJETIVO REVISAR CADA MARCA DE LAS ALTERNATIVAS DE LAS ENCUESTAS YA DETECTADAS PARA DEFINIR SI ESTAN MARCADAS
        Dim Neg As Color
        ' The block covers 20 columns from X and 8 rows from Y + 1, 160 pixels in all. A mark is
        ' reported when more than 80 of them, over half, have red below Blanco.
        Dim Acumula As Integer = 0
        Dim j, k As Integer


        For j = 0 To 19
            For k = 1 To 8
                Neg = picture.GetPixel(X + j, Y + k)
                If Neg.R < Blanco Then
                    Acumula = Acumula + 1
                Else
                End If
            Next
        Next
        If Acumula > 80 Then Return True

        Return False
    End Function
    ''' <summary>
    ''' Counts dark pixels in the 11 by 11 box centred on (X, Y), from X - 5 to X + 5. It uses a
    ''' fixed red threshold of 200 rather than Blanco, so the result lies between 0 and 121.
    ''' </summary>
    Private Shared Function CalculaColorChico(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Neg As Color
        Dim Acumula As Integer = 0
        Dim j As Integer
        Dim k As Integer
        For j = 0 To 10
            For k = 0 To 10
                Neg = picture.GetPixel(X - 5 + j, Y - 5 + k)
                If Neg.R < 200 Then Acumula = Acumula + 1
            Next
        Next
        CalculaColorChico = Acumula
    End Function
    ''' <summary>
    ''' Gives the same count as CalculaColorChico, but each pixel is read before it is painted red,
    ''' so the count reflects the original image. Red has a red value of 255, so any later sampling
    ''' of this area reads it as blank.
    ''' </summary>
    Private Shared Function PintarColorChico(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Neg As Color
        Dim Acumula As Integer = 0
        Dim j, k As Integer
        For j = 0 To 10
            For k = 0 To 10
                Neg = picture.GetPixel(X - 5 + j, Y - 5 + k)
                picture.SetPixel(X - 5 + j, Y - 5 + k, Color.Red)
                If Neg.R < 200 Then Acumula = Acumula + 1
            Next
        Next
        PintarColorChico = Acumula
    End Function
    ''' <summary>
    ''' Works like PintarColorChico with a caller-chosen fill colour. Whether later reads see the
    ''' area as dark depends on that colour's red value.
    ''' </summary>
    Private Shared Function PintarColorChicoColor(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer, ByVal colorRelleno As Color) As Integer
        Dim Neg As Color
        Dim Acumula As Integer = 0
        Dim j, k As Integer
        For j = 0 To 10
            For k = 0 To 10
                Neg = picture.GetPixel(X - 5 + j, Y - 5 + k)
                picture.SetPixel(X - 5 + j, Y - 5 + k, colorRelleno)
                If Neg.R < 200 Then Acumula = Acumula + 1
            Next
        Next
        PintarColorChicoColor = Acumula
    End Function
    ''' <summary>
    ''' Mean red value over the 9 by 9 box centred on (X, Y), from 0 (black) to 255 (white), so
    ''' lower means darker. A sum of 8100 over the 81 pixels gives 100, and the Single mean is
    ''' rounded when converted to the Integer result.
    ''' </summary>
    Private Shared Function CalculaTonoChico(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Neg As Color
        Dim Acumula As Long = 0
        Dim Promedio As Single = 0
        Dim j, k As Integer
        For j = 0 To 8
            For k = 0 To 8
                Neg = picture.GetPixel(X - 4 + j, Y - 4 + k)
                Acumula = Acumula + Neg.R
            Next
        Next
        Promedio = Acumula / 81
        CalculaTonoChico = Promedio
    End Function

    ''' <summary>
    ''' Counts pixels with red below 200 in a 20 by 20 window, so the result lies between 0 and 400.
    ''' Because i and j run from 1 to 20, the window spans X - 9 to X + 10 and Y - 9 to Y + 10, one
    ''' pixel off centre.
    ''' </summary>
    Private Shared Function CalculaColorNiño(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Acumula As Integer = 0
        Dim Neg As Color
        Dim i As Integer
        Dim j As Integer
        For i = 1 To 20
            For j = 1 To 20
                Neg = picture.GetPixel(X - 10 + i, Y - 10 + j)
                If Neg.R < 200 Then Acumula = Acumula + 1
            Next
        Next
        CalculaColorNiño = Acumula
    End Function
    ''' <summary>
    ''' Uses the same window and count as CalculaColorNiño, painting each pixel red after reading
    ''' it.
    ''' </summary>
    Private Shared Function PintarColorNiño(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Acumula As Integer = 0
        Dim Neg As Color
        Dim i As Integer
        Dim j As Integer
        For i = 1 To 20
            For j = 1 To 20
                Neg = picture.GetPixel(X - 10 + i, Y - 10 + j)
                picture.SetPixel(X - 10 + i, Y - 10 + j, Color.Red)
                If Neg.R < 200 Then Acumula = Acumula + 1
            Next
        Next
        PintarColorNiño = Acumula
    End Function
    ''' <summary>
    ''' Samples every other column from X + 9 to X + 37, entirely right of X, across rows Y - 14 to
    ''' Y + 15, counting red values below 210. That is 15 columns by 30 rows, so the result lies
    ''' between 0 and 450.
    ''' </summary>
    Private Shared Function CalculaColorCuadrado200(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Acumula As Integer = 0
        Dim Neg As Color
        Dim i As Integer
        Dim j As Integer
        For i = 1 To 30 Step 2
            For j = 1 To 30
                Neg = picture.GetPixel(X + 8 + i, Y - 15 + j)

                If Neg.R < 210 Then Acumula = Acumula + 1
            Next
        Next
        CalculaColorCuadrado200 = Acumula
    End Function
    ''' <summary>
    ''' Uses the same sampling as CalculaColorCuadrado200 and paints only the sampled columns,
    ''' leaving red stripes one column apart.
    ''' </summary>
    Private Shared Function PintarCuadrado200(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Acumula As Integer = 0
        Dim Neg As Color
        Dim i As Integer
        Dim j As Integer
        For i = 1 To 30 Step 2
            For j = 1 To 30
                Neg = picture.GetPixel(X + 8 + i, Y - 15 + j)
                picture.SetPixel(X + 8 + i, Y - 15 + j, Color.Red)
                If Neg.R < 210 Then Acumula = Acumula + 1
            Next
        Next
        PintarCuadrado200 = Acumula
    End Function
    ''' <summary>
    ''' Returns 0 when all four values are below 40, otherwise the position 1 to 4 of the largest.
    ''' The checks run in order and each can overwrite i, so a tie goes to the later position: a = b
    ''' = 50 with c = d = 10 returns 2.
    ''' </summary>
    Private Shared Function EncuentraFormaDos(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal d As Integer) As Integer
        Dim i As Integer = 0
        If a < 40 And b < 40 And c < 40 And d < 40 Then
            i = 0
        Else
            If a >= b And a >= c And a >= d Then
                i = 1
            End If
            If b >= a And b >= c And b >= d Then
                i = 2
            End If
            If c >= a And c >= b And c >= d Then
                i = 3
            End If
            If d >= a And d >= b And d >= c Then
                i = 4
            End If
        End If
        Return i
    End Function
    ''' <summary>
    ''' Maps i from 0 to 8 to a spacing from a fixed table whose steps are 0.5 or 0.75, so 4 gives
    ''' 2.25. Any value outside 0 to 8 gives 0.
    ''' </summary>
    Private Shared Function EspacioRutDos(ByVal i As Integer) As Single
        Dim Separacion As Single = 0
        If i = 0 Then Separacion = 0
        If i = 1 Then Separacion = 0.5
        If i = 2 Then Separacion = 1.25
        If i = 3 Then Separacion = 1.75
        If i = 4 Then Separacion = 2.25
        If i = 5 Then Separacion = 3
        If i = 6 Then Separacion = 3.5
        If i = 7 Then Separacion = 4
        If i = 8 Then Separacion = 4.75
        Return Separacion
    End Function
    ''' <summary>
    ''' Returns the digit "0" to "9" of the single largest of the ten values, by position a to j.
    ''' The local Blanco of 40 hides the shared field of that name, and if every value is below 40
    ''' the result is "x". Each test needs a strict maximum, so a tie for the top value also falls
    ''' through to "x", as with a = b = 90 and the rest at 10.
    ''' </summary>
    Private Shared Function RutMasNegro(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer, ByVal d As Integer, ByVal e As Integer, ByVal f As Integer, ByVal g As Integer, ByVal h As Integer, ByVal i As Integer, ByVal j As Integer) As String
        Dim n As String = "x"
        Dim Blanco As Integer = 40
        If a < Blanco And b < Blanco And c < Blanco And d < Blanco And e < Blanco And f < Blanco And g < Blanco And h < Blanco And i < Blanco And j < Blanco Then
            Return "x"
        End If

        If a > b And a > c And a > d And a > e And a > f And a > g And a > h And a > i And a > j Then
            Return "0"
        End If
        If b > a And b > c And b > d And b > e And b > f And b > g And b > h And b > i And b > j Then
            Return "1"
        End If
        If c > a And c > b And c > d And c > e And c > f And c > g And c > h And c > i And c > j Then
            Return "2"
        End If
        If d > a And d > b And d > c And d > e And d > f And d > g And d > h And d > i And d > j Then
            Return "3"
        End If
        If e > a And e > b And e > c And e > d And e > f And e > g And e > h And e > i And e > j Then
            Return "4"
        End If
        If f > a And f > b And f > c And f > d And f > e And f > g And f > h And f > i And f > j Then
            Return "5"
        End If
        If g > a And g > b And g > c And g > d And g > e And g > f And g > h And g > i And g > j Then
            Return "6"
        End If
        If h > a And h > b And h > c And h > d And h > e And h > f And h > g And h > i And h > j Then
            Return "7"
        End If
        If i > a And i > b And i > c And i > d And i > e And i > f And i > g And i > h And i > j Then
            Return "8"
        End If
        If j > a And j > b And j > c And j > d And j > e And j > f And j > g And j > h And j > i Then
            Return "9"
        End If
        Return n
    End Function
End Class
