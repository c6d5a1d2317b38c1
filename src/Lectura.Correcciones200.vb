' Reads the filled answer bubbles on a scanned sheet image for several sheet layouts and returns
' one character per question: "o" for blank, "m" for more than one mark, otherwise the chosen
' letter. CorrecioneS200 picks a reader by layout number. Each reader walks the questions and maps
' each one to a row mark and a block. It then samples every bubble at an offset that follows the
' sheet's tilt and ranks the readings. The readers depend on shared state set elsewhere: the
' row-mark coordinate arrays, Kx, FactorHoja and InclinacionY. They fill ColorMarca (and, in some
' readers, TonoMarca) and build ContestaMult. Chosen bubbles are painted onto the same bitmap, so
' the caller's image is changed.
Partial Public Class Lectura
#Region "Pruebas SIMCE"


    ''' <summary>
    ''' EPPS reader: questions come in blocks of 30 that reuse the same 30 row marks, and each block
    ''' moves its bubbles 1.5 units further right. Inside a block, a sits 1.25 units and b 1.75
    ''' units from the mark. Every unit is scaled by Kx and FactorHoja, so the row marks must
    ''' already be located before this is called.
    ''' </summary>
    Private Shared Function CorreccionAlternativas200EPPS(ByVal picture As Bitmap, ByVal CantPreg As Integer) As String
        Dim Resp As String = ""
        ' The shared ContestaMult is cleared so each call starts empty. It is built one Resp per
        ' question, so after the call it also holds the returned string.
        ContestaMult = ""
        Dim Col, Fil As Integer
        Dim Nivel As Integer = 0
        Col = 1
        Dim PosY As Integer
        Dim Desp As Double
        While Col <= CantPreg
            ' Nivel starts at 0 and rises by one as Col passes each multiple of 30, up to 7 above
            ' 210. Example: Col 95 gives Nivel 3, row mark 95 - 90 = 5, and bubble a at 1.25 + 4.5
            ' = 5.75 units.
            If Col > 30 And Col < 61 Then Nivel = 1
            If Col > 60 Then Nivel = 2
            If Col > 90 Then Nivel = 3
            If Col > 120 Then Nivel = 4
            If Col > 150 Then Nivel = 5
            If Col > 180 Then Nivel = 6
            If Col > 210 Then Nivel = 7
            For i = 0 To 1
                ' The offset is rotated by the tilt: the horizontal step is scaled by |cos|, and
                ' the vertical position moves by the sine part. This keeps the sample points on
                ' the line through the row mark on a skewed scan.
                Fil = CInt(MarcaAlternativasX(Col - 30 * Nivel) + (1.25 + 0.5 * i + 1.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                ' A positive sine lifts the sample point (smaller Y) as it moves right, because
                ' Desp is subtracted from the mark's Y.
                Desp = (1.25 + 0.5 * i + 1.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                PosY = CInt(Math.Round(MarcaAlternativasY(Col - 30 * Nivel) - Desp))
                ' Every bubble of the row is read before any painting happens, so painted marks
                ' can't feed into this row's readings.
                ColorMarca(Col, i + 1) = CalculaColorChico(picture, Fil, PosY)
                TonoMarca(Col, i + 1) = CalculaTonoChico(picture, Fil, PosY)
            Next
            ' The zeros fill the unused slots of the five-value helpers. The tone helpers below
            ' use 255 as their filler for the same purpose.
            Dim ColorMas1 As Integer = CInt(ValorMasAlto(ColorMarca(Col, 1), ColorMarca(Col, 2), 0, 0, 0))
            Dim ColorMas2 As Integer = SegundoMasAlto(ColorMarca(Col, 1), ColorMarca(Col, 2), 0, 0, 0)
            Dim TonoMas1 As Integer
            Dim TonoMas2 As Integer
            ' A top reading under 40 means no bubble is marked enough, so the question is recorded
            ' as "o" and nothing is painted.
            If ColorMas1 < 40 Then
                Resp = "o"
            Else
                ' A gap under 10 between the two top readings is too close to call on readings
                ' alone, so the tones decide. Example: readings 120 and 115 land here.
                If ColorMas1 - ColorMas2 < 10 Then
                    TonoMas1 = CInt(ValorMasBajo(TonoMarca(Col, 1), TonoMarca(Col, 2), 255, 255, 255))
                    TonoMas2 = SegundoMasBajo(TonoMarca(Col, 1), TonoMarca(Col, 2), 255, 255, 255)
                    ' Tones 90 and 120 differ by only 30, which gives "m". Tones 60 and 180 differ
                    ' by 120, which picks the letter with the lower (darker) tone.
                    If TonoMas2 - TonoMas1 < 50 Then
                        Resp = "m"
                        ' For "m", both options are painted using the same positions the sampling
                        ' loop used.
                        For i = 0 To 1
                            Fil = CInt(MarcaAlternativasX(Col - 30 * Nivel) + (1.25 + 0.5 * i + 1.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (1.25 + 0.5 * i + 1.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 30 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        Next
                    Else
                        ' Only the winning bubble is painted. Its offset is rebuilt from the
                        ' letter (1.25 for a, 1.75 for b) plus the block shift.
                        Resp = LetraMasBaja(TonoMarca(Col, 1), TonoMarca(Col, 2), 255, 255, 255)
                        If Resp = "a" Then
                            Fil = CInt(MarcaAlternativasX(Col - 30 * Nivel) + (1.25 + 1.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (1.25 + 1.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 30 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        ElseIf Resp = "b" Then
                            Fil = CInt(MarcaAlternativasX(Col - 30 * Nivel) + (1.75 + 1.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (1.75 + 1.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 30 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        End If
                    End If
                Else
                    ' When the readings differ by 10 or more, the highest reading wins outright
                    ' without a tone check.
                    Resp = LetraMasAlta(ColorMarca(Col, 1), ColorMarca(Col, 2), 0, 0, 0)
                    If Resp = "a" Then
                        Fil = CInt(MarcaAlternativasX(Col - 30 * Nivel) + (1.25 + 1.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (1.25 + 1.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 30 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    ElseIf Resp = "b" Then
                        Fil = CInt(MarcaAlternativasX(Col - 30 * Nivel) + (1.75 + 1.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (1.75 + 1.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 30 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    End If
                End If
            End If
            ' One Resp is appended per question, so position k in the string belongs to question k
            ' + 1.
            ContestaMult += Resp
            Col += 1
        End While
        Return ContestaMult
    End Function
    ''' <summary>
    ''' Niño reader: two blocks of 15 questions. Questions above 15 reuse row marks 1 to 15 with
    ''' their bubbles moved 10 units right. Four options are sampled at 1.4 + 1.8i units, and the
    ''' horizontal step has no cosine factor. Example: Col 20 reads row 5, with c at 5 + 10 = 15
    ''' units.
    ''' </summary>
    Private Shared Function CorreccionAlternativasNiño200(ByVal picture As Bitmap, ByVal CantPreg As Integer) As String
        Dim Resp As String = ""
        ContestaMult = ""
        Dim Col, Fil As Integer
        Dim Nivel As Integer = 0
        Dim PosY As Integer
        ' Nivel only ever goes from 0 to 1 as Col rises, and it stays there.
        For Col = 1 To CantPreg
            If Col > 15 Then
                Nivel = 1
            End If
            For i = 0 To 3
                Fil = CInt(MarcaAlternativasX(Col - 15 * Nivel) + (1.4 + 1.8 * i + 10 * Nivel) * Kx * FactorHoja)
                PosY = CInt(MarcaAlternativasY(Col - 15 * Nivel) - Math.Round(0.5 * Nivel) * InclinacionY)
                ColorMarca(Col, i + 1) = CalculaColorNiño(picture, Fil, PosY)
            Next
            Dim ColorMas1 As Integer = CInt(ValorMasAlto(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), 0))
            Dim ColorMas2 As Integer = SegundoMasAlto(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), 0)
            ' This reader uses wider thresholds than EPPS. A top reading under 100 is blank, and a
            ' gap under 50 to the runner-up gives "m" directly. There is no tone tie-break,
            ' because tones are not sampled here.
            If ColorMas1 < 100 Then
                Resp = "o"
            Else
                If ColorMas1 - ColorMas2 < 50 Then
                    Resp = "m"
                    ' Every sampled option is painted for "m", at the same points that were read.
                    For i = 0 To 3
                        Fil = CInt(MarcaAlternativasX(Col - 15 * Nivel) + (1.4 + 1.8 * i + 10 * Nivel) * Kx * FactorHoja)
                        PosY = CInt(MarcaAlternativasY(Col - 15 * Nivel) - Math.Round(0.5 * Nivel) * InclinacionY)
                        PintarColorNiño(picture, Fil, PosY)
                    Next
                Else
                    ' Each letter repaints at its own offset: a 1.4, b 3.2, c 5, d 6.8, e 8.6
                    ' units (1.4 + 1.8 per step), plus 10 units in the second block.
                    Resp = LetraMasAlta(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), 0)
                    If Resp = "a" Then
                        Fil = CInt(MarcaAlternativasX(Col - 15 * Nivel) + (1.4 + 10 * Nivel) * Kx * FactorHoja)
                        PosY = CInt(MarcaAlternativasY(Col - 15 * Nivel) - Math.Round(0.5 * Nivel) * InclinacionY)
                        PintarColorNiño(picture, Fil, PosY)
                    ElseIf Resp = "b" Then
                        Fil = CInt(MarcaAlternativasX(Col - 15 * Nivel) + (3.2 + 10 * Nivel) * Kx * FactorHoja)
                        PosY = CInt(MarcaAlternativasY(Col - 15 * Nivel) - Math.Round(0.5 * Nivel) * InclinacionY)
                        PintarColorNiño(picture, Fil, PosY)
                    ElseIf Resp = "c" Then
                        Fil = CInt(MarcaAlternativasX(Col - 15 * Nivel) + (5 + 10 * Nivel) * Kx * FactorHoja)
                        PosY = CInt(MarcaAlternativasY(Col - 15 * Nivel) - Math.Round(0.5 * Nivel) * InclinacionY)
                        PintarColorNiño(picture, Fil, PosY)
                    ElseIf Resp = "d" Then
                        Fil = CInt(MarcaAlternativasX(Col - 15 * Nivel) + (6.800000000000001 + 10 * Nivel) * Kx * FactorHoja)
                        PosY = CInt(MarcaAlternativasY(Col - 15 * Nivel) - Math.Round(0.5 * Nivel) * InclinacionY)
                        PintarColorNiño(picture, Fil, PosY)
                    ElseIf Resp = "e" Then
                        Fil = CInt(MarcaAlternativasX(Col - 15 * Nivel) + (8.6 + 10 * Nivel) * Kx * FactorHoja)
                        PosY = CInt(MarcaAlternativasY(Col - 15 * Nivel) - Math.Round(0.5 * Nivel) * InclinacionY)
                        PintarColorNiño(picture, Fil, PosY)
                    End If
                End If
            End If
            ContestaMult += Resp
        Next
        Return ContestaMult
    End Function
    ''' <summary>
    ''' SIMCE reader: two blocks of 25 questions. Questions above 25 reuse row marks 1 to 25,
    ''' shifted 6 units right. Four options are 1.2 units apart. A top reading under 50 is blank,
    ''' and a gap under 30 gives "m" without a tone check. Example: Col 30 reads row 5, with d at
    ''' 4.6 + 6 = 10.6 units horizontally.
    ''' </summary>
    Private Shared Function CorreccionAlternativasSIMCE200(ByVal picture As Bitmap, ByVal CantPreg As Integer) As String
        Dim Resp As String = ""
        ContestaMult = ""
        Dim Col As Integer = 0
        Dim Fil, Nivel As Integer
        Dim PosY As Integer
        Nivel = 0
        For Col = 1 To CantPreg
            If Col > 25 Then
                Nivel = 1
            End If
            For i = 0 To 3
                ' The horizontal offset starts at 1 and the vertical tilt term at 1.25. Both pairs
                ' are repeated letter by letter in the painting branches below (a 1/1.25, b
                ' 2.2/2.45, c 3.4/3.65, d 4.6/4.85). Any change here must be copied there, or the
                ' paint lands off the bubble.
                Fil = CInt(MarcaAlternativasX(Col - 25 * Nivel) + (1 + 1.2 * i + 6 * Nivel) * Kx * FactorHoja * Math.Abs(Math.Cos(InclinacionY)))
                ' Provi is a shared Single field, so the vertical shift is held at single
                ' precision before it is subtracted and rounded to a pixel.
                Provi = CSng((1.25 + 1.2 * i + 6 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja)
                PosY = CInt(Math.Round(CDbl(MarcaAlternativasY(Col - 25 * Nivel) - Provi)))
                ' All four squares are read before any painting, so the painting can't alter this
                ' question's readings.
                ColorMarca(Col, i + 1) = CalculaColorCuadrado200(picture, Fil, PosY)
            Next
            Dim ColorMas1 As Integer = CInt(ValorMasAlto(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), 0))
            Dim ColorMas2 As Integer = SegundoMasAlto(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), 0)
            If ColorMas1 < 50 Then
                Resp = "o"
            Else
                If ColorMas1 - ColorMas2 < 30 Then
                    Resp = "m"
                    For i = 0 To 3
                        Fil = CInt(MarcaAlternativasX(Col - 25 * Nivel) + (1 + 1.2 * i + 6 * Nivel) * Kx * FactorHoja * Math.Abs(Math.Cos(InclinacionY)))
                        Provi = CSng((1.25 + 1.2 * i + 6 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja)
                        PosY = CInt(Math.Round(CDbl(MarcaAlternativasY(Col - 25 * Nivel) - Provi)))
                        PintarCuadrado200(picture, Fil, PosY)
                    Next
                Else
                    ' With a clear gap, the highest reading's letter wins, and only that square is
                    ' painted.
                    Resp = LetraMasAlta(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), 0)
                    If Resp = "a" Then
                        Fil = CInt(MarcaAlternativasX(Col - 25 * Nivel) + (1 + 6 * Nivel) * Kx * FactorHoja * Math.Abs(Math.Cos(InclinacionY)))
                        Provi = CSng((1.25 + 6 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja)
                        PosY = CInt(Math.Round(CDbl(MarcaAlternativasY(Col - 25 * Nivel) - Provi)))
                        PintarCuadrado200(picture, Fil, PosY)
                    ElseIf Resp = "b" Then
                        Fil = CInt(MarcaAlternativasX(Col - 25 * Nivel) + (2.2 + 6 * Nivel) * Kx * FactorHoja * Math.Abs(Math.Cos(InclinacionY)))
                        Provi = CSng((2.45 + 6 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja)
                        PosY = CInt(Math.Round(CDbl(MarcaAlternativasY(Col - 25 * Nivel) - Provi)))
                        PintarCuadrado200(picture, Fil, PosY)
                    ElseIf Resp = "c" Then
                        Fil = CInt(MarcaAlternativasX(Col - 25 * Nivel) + (3.4 + 6 * Nivel) * Kx * FactorHoja * Math.Abs(Math.Cos(InclinacionY)))
                        Provi = CSng((3.65 + 6 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja)
                        PosY = CInt(Math.Round(CDbl(MarcaAlternativasY(Col - 25 * Nivel) - Provi)))
                        PintarCuadrado200(picture, Fil, PosY)
                    ElseIf Resp = "d" Then
                        Fil = CInt(MarcaAlternativasX(Col - 25 * Nivel) + (4.6 + 6 * Nivel) * Kx * FactorHoja * Math.Abs(Math.Cos(InclinacionY)))
                        Provi = CSng((4.85 + 6 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja)
                        PosY = CInt(Math.Round(CDbl(MarcaAlternativasY(Col - 25 * Nivel) - Provi)))
                        PintarCuadrado200(picture, Fil, PosY)
                    End If
                End If
            End If
            ' One Resp per question, in order, as in the other readers.
            ContestaMult += Resp
        Next
        Return ContestaMult
    End Function
    ''' <summary>
    ''' Libre reader: eight options a to h, 0.5 units apart, over up to three blocks that reuse 35
    ''' row marks. Each block shifts the bubbles 4.5 units horizontally and adds 2.5 units to the
    ''' tilt term. The eight-value helpers replace the five-slot ones, so no filler values are
    ''' needed.
    ''' </summary>
    Private Shared Function CorreccionAlternativasLibre200(ByVal picture As Bitmap, ByVal CantPreg As Integer) As String
        Dim Resp As String = ""
        ContestaMult = ""
        Dim Col, Fil As Integer
        Dim Nivel As Integer = 0
        Col = 1
        Dim PosY As Integer
        Dim Desp As Double
        While Col <= CantPreg
            ' Block 1 covers questions 36 to 70. Block 2 starts at the question after InicioRut
            ' and uses row mark Col - 70. When neither test passes, Nivel keeps its last value.
            ' Example: Col 80 with InicioRut below 80 reads row 10, with a at 1.25 + 9 = 10.25
            ' units horizontally.
            If Col > 35 And Col < 71 Then Nivel = 1
            If Col > InicioRut Then Nivel = 2
            For i = 0 To 7
                ' The horizontal offset adds 4.5 per block and the tilt term adds 2.5. The
                ' painting branches below repeat both formulas letter by letter and must stay in
                ' step with these two lines.
                Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (1.25 + 0.5 * i + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                Desp = (1.25 + 0.5 * i + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                ColorMarca(Col, i + 1) = CalculaColorChico(picture, Fil, PosY)
                TonoMarca(Col, i + 1) = CalculaTonoChico(picture, Fil, PosY)
            Next
            Dim ColorMas1 As Integer = CInt(ValorMasAltoDeOcho(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), ColorMarca(Col, 5), ColorMarca(Col, 6), ColorMarca(Col, 7), ColorMarca(Col, 8)))
            Dim ColorMas2 As Integer = SegundoMasAltoDeOcho(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), ColorMarca(Col, 5), ColorMarca(Col, 6), ColorMarca(Col, 7), ColorMarca(Col, 8))
            Dim TonoMas1 As Integer
            Dim TonoMas2 As Integer
            ' The thresholds match the EPPS reader: blank under 40, a tone check when the top two
            ' readings are within 10, and "m" when the two lowest tones are within 50.
            If ColorMas1 < 40 Then
                Resp = "o"
            Else
                If ColorMas1 - ColorMas2 < 10 Then
                    TonoMas1 = CInt(ValorMasBajoDeOcho(TonoMarca(Col, 1), TonoMarca(Col, 2), TonoMarca(Col, 3), TonoMarca(Col, 4), TonoMarca(Col, 5), TonoMarca(Col, 6), TonoMarca(Col, 7), TonoMarca(Col, 8)))
                    TonoMas2 = SegundoMasBajodeOcho(TonoMarca(Col, 1), TonoMarca(Col, 2), TonoMarca(Col, 3), TonoMarca(Col, 4), TonoMarca(Col, 5), TonoMarca(Col, 6), TonoMarca(Col, 7), TonoMarca(Col, 8))
                    If TonoMas2 - TonoMas1 < 50 Then
                        Resp = "m"
                        ' For "m", all eight options are painted at the points that were sampled.
                        For i = 0 To 7
                            Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (1.25 + 0.5 * i + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (1.25 + 0.5 * i + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        Next
                    Else
                        ' The darkest tone picks the letter. Letter k (a = 0) is repainted at 1.25
                        ' + 0.5k units, so h sits at 4.75.
                        Resp = LetraMasBajaDeOcho(TonoMarca(Col, 1), TonoMarca(Col, 2), TonoMarca(Col, 3), TonoMarca(Col, 4), TonoMarca(Col, 5), TonoMarca(Col, 6), TonoMarca(Col, 7), TonoMarca(Col, 8))
                        If Resp = "a" Then
                            Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (1.25 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (1.25 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        ElseIf Resp = "b" Then
                            Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (1.75 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (1.75 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        ElseIf Resp = "c" Then
                            Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (2.25 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (2.25 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        ElseIf Resp = "d" Then
                            Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (2.75 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (2.75 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        ElseIf Resp = "e" Then
                            Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (3.25 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (3.25 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        ElseIf Resp = "f" Then
                            Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (3.75 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (3.75 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        ElseIf Resp = "g" Then
                            Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (4.25 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (4.25 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        ElseIf Resp = "h" Then
                            Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (4.75 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                            Desp = (4.75 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                            PintarColorChico(picture, Fil, PosY)
                        End If
                    End If
                Else
                    ' A clear gap lets the highest reading pick the letter, using the same
                    ' per-letter offsets as the tone branch.
                    Resp = LetraMasAltaDeOcho(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), ColorMarca(Col, 5), ColorMarca(Col, 6), ColorMarca(Col, 7), ColorMarca(Col, 8))
                    If Resp = "a" Then
                        Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (1.25 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (1.25 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    ElseIf Resp = "b" Then
                        Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (1.75 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (1.75 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    ElseIf Resp = "c" Then
                        Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (2.25 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (2.25 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    ElseIf Resp = "d" Then
                        Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (2.75 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (2.75 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    ElseIf Resp = "e" Then
                        Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (3.25 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (3.25 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    ElseIf Resp = "f" Then
                        Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (3.75 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (3.75 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    ElseIf Resp = "g" Then
                        Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (4.25 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (4.25 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    ElseIf Resp = "h" Then
                        Fil = CInt(MarcaAlternativasX(Col - 35 * Nivel) + (4.75 + 4.5 * Nivel) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja)
                        Desp = (4.75 + 2.5 * Nivel) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        PosY = CInt(Math.Round(MarcaAlternativasY(Col - 35 * Nivel) - Desp))
                        PintarColorChico(picture, Fil, PosY)
                    End If
                End If
            End If
            ' Exactly one Resp is added per question before Col advances.
            ContestaMult += Resp
            Col += 1
        End While
        Return ContestaMult
    End Function
    ''' <summary>
    ''' Picks the bubble reader for the layout whose row marks MarcasAlter200 located: 0 EPPS (30
    ''' rows, a and b), 1 Niño (15 rows), 2 SIMCE (25 rows), 3 Libre (35 rows, a to h) and 4
    ''' Encuesta200 (35 rows, a to j). Returns one character per question.
    ''' </summary>
    Private Shared Function CorrecioneS200(ByVal picture As Bitmap, ByVal CantPreg As Integer, ByVal TipoHoja As Integer) As String
        Select Case TipoHoja
            Case 0
                Return CorreccionAlternativas200EPPS(picture, CantPreg)
            Case 1
                Return CorreccionAlternativasNiño200(picture, CantPreg)
            Case 2
                Return CorreccionAlternativasSIMCE200(picture, CantPreg)
            Case 3
                Return CorreccionAlternativasLibre200(picture, CantPreg)
            Case 4
                Return CorreccionAlternativasEncuesta200(picture, CantPreg)
        End Select
        ' Any TipoHoja outside 0 to 4 returns an empty string, and nothing is read or painted.
        Return ""
    End Function
    ''' <summary>
    ''' EPPS inventory: two options per item, read over the 30 row marks of layout 0.
    ''' </summary>
    Private Shared Function CorrecioneS200EPPS(ByVal picture As Bitmap, ByVal CantPreg As Integer, ByVal TipoHoja As Integer) As String
        ' TipoHoja is not read here. This always runs the EPPS reader for the given question
        ' count.
        Return CorreccionAlternativas200EPPS(picture, CantPreg)
    End Function
    ''' <summary>
    ''' TP sheet: 41 rows, each with two questions of five bubbles (a to e). Question r (1 to 41)
    ''' sits right of left mark r, a to e at 1.25 + 0.5i units as in the other readers. Question
    ''' 41 + r mirrors it left of right mark r: e at 1.25 units, a at 3.25. Offsets are taken from
    ''' each mark's right edge and follow the tilt. Same rule as the EPPS reader: blank below 40;
    ''' when the top two counts are within 10, tones within 50 give "m", else the darkest tone.
    ''' </summary>
    Private Shared Function CorreccionAlternativas200TP(ByVal picture As Bitmap) As String
        Dim Resp As String
        Dim Fila As Integer
        Dim Desp As Double
        ' Positions are kept per option so the painting loop reuses exactly the points that were
        ' sampled.
        Dim PosX(4), PosY(4) As Integer
        ContestaMult = ""
        ' The question count is fixed at 82 (41 rows, two questions each). ColorMarca and
        ' TonoMarca must therefore accept question indices up to 82 and option indices up to 5.
        For Col = 1 To 82
            For i = 0 To 4
                ' Left block example: Col 10 with i = 2 (option c) samples 2.25 units right of
                ' left mark 10.
                If Col <= 41 Then
                    Fila = Col
                    Desp = (1.25 + 0.5 * i) * Kx * FactorHoja
                    PosX(i) = CInt(MarcaAlternativasX(Fila) + Desp * Math.Abs(Math.Cos(InclinacionY)))
                    PosY(i) = CInt(Math.Round(MarcaAlternativasY(Fila) - Desp * Math.Sin(InclinacionY)))
                Else
                    Fila = Col - 41
                    ' The right block counts backwards: i = 0 (a) gets 3.25 units and i = 4 (e)
                    ' gets 1.25. The signs flip (minus on X, plus on Y) because these bubbles lie
                    ' left of the right mark, so the tilt shift runs the other way. Example: Col
                    ' 50 reads row 9 of the second mark arrays.
                    Desp = (3.25 - 0.5 * i) * Kx * FactorHoja
                    PosX(i) = CInt(MarcaAlternativas2X(Fila) - Desp * Math.Abs(Math.Cos(InclinacionY)))
                    PosY(i) = CInt(Math.Round(MarcaAlternativas2Y(Fila) + Desp * Math.Sin(InclinacionY)))
                End If
                ColorMarca(Col, i + 1) = CalculaColorChico(picture, PosX(i), PosY(i))
                TonoMarca(Col, i + 1) = CalculaTonoChico(picture, PosX(i), PosY(i))
            Next
            Dim ColorMas1 As Integer = CInt(ValorMasAlto(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), ColorMarca(Col, 5)))
            Dim ColorMas2 As Integer = SegundoMasAlto(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), ColorMarca(Col, 5))
            If ColorMas1 < 40 Then
                Resp = "o"
            ElseIf ColorMas1 - ColorMas2 >= 10 Then
                Resp = LetraMasAlta(ColorMarca(Col, 1), ColorMarca(Col, 2), ColorMarca(Col, 3), ColorMarca(Col, 4), ColorMarca(Col, 5))
            ElseIf SegundoMasBajo(TonoMarca(Col, 1), TonoMarca(Col, 2), TonoMarca(Col, 3), TonoMarca(Col, 4), TonoMarca(Col, 5)) - CInt(ValorMasBajo(TonoMarca(Col, 1), TonoMarca(Col, 2), TonoMarca(Col, 3), TonoMarca(Col, 4), TonoMarca(Col, 5))) < 50 Then
                Resp = "m"
            Else
                Resp = LetraMasBaja(TonoMarca(Col, 1), TonoMarca(Col, 2), TonoMarca(Col, 3), TonoMarca(Col, 4), TonoMarca(Col, 5))
            End If
            ' As in the other readers, the chosen bubble (every bubble for "m") is painted red.
            For i = 0 To 4
                ' Substring maps index i to its letter. "o" matches no letter, so blank questions
                ' are never painted.
                If Resp = "m" Or Resp = "abcde".Substring(i, 1) Then PintarColorChico(picture, PosX(i), PosY(i))
            Next
            ContestaMult += Resp
        Next
        Return ContestaMult
    End Function
#End Region

End Class
