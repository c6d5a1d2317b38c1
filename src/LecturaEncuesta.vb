''' <summary>
''' Reads an answer sheet from a scanned bitmap. It finds the printed timing marks, reads the RUT
''' digits from bubble rows beside the first marks, then reads one option per question and returns
''' both in an Estructuras.LecturaDeHoja. EscanearHojaEnc runs the stages in a fixed order
''' (MarcasInicio200, MarcasRut200, MarcasAlter200, LeeRutDos, CorrecioneS200Personalizada) because
''' each stage reads Shared fields the one before it set: first the top reference columns and scale,
''' then the RUT mark positions, then the per-question mark positions and tilt. The finders report
''' failure through the Shared DetectaError flag and the ErrorInicio text rather than by throwing,
''' and the driver checks the flag after each stage. Bubbles are scored by dark-pixel count and by
''' mean red level. Each bubble that decides a reading is painted red on the bitmap, and the bitmap
''' may also be rotated 180°, so the caller's image is changed.
''' </summary>
Public Class LecturaEncuesta
    Private Shared StringError200 As String
    ''' <summary>
    ''' Red-channel cutoff for the line scanners (LineaVContinua, LineaV, LineaH): a pixel with R
    ''' below 220 counts as dark. The bubble scorers use their own cutoff of 200 instead.
    ''' </summary>
    Private Const Blanco = 220
    ''' <summary>
    ''' Has two roles: the dark-pixel count a row must exceed in EncontrarSuperior200 to count as a
    ''' mark edge, and the offset added to each found top edge, so stored mark Y values sit 8 px
    ''' below that edge.
    ''' </summary>
    Private Const AnchoLinea = 8
    ''' <summary>
    ''' Minimum run of consecutive dark pixels that EncontrarDerecha200Primera needs in a column to
    ''' treat it as part of the top-left mark.
    ''' </summary>
    Private Const AltoLinea = 6
    ''' <summary>
    ''' Set by MarcasInicio200 and read by the later stages. Derecha1 and Derecha2 are the x
    ''' positions of the two top marks, Superior1 is the top edge found below Derecha1, and OrigenY
    ''' is a copy of it used as the vertical origin.
    ''' </summary>
    Private Shared OrigenY, Derecha1, Derecha2, Superior1 As Integer
    ''' <summary>
    ''' KAjuste scales design offsets to the scan's actual size. Kx is pixels per centimetre after
    ''' that scaling, FactorHoja is a further multiplier, and InclinacionY is the sheet's tilt in
    ''' radians. Every bubble position is computed from these.
    ''' </summary>
    Private Shared KAjuste, Kx, FactorHoja, InclinacionY As Single
    ''' <summary>
    ''' Stage failure flag. Any finder can set it, and EscanearHojaEnc checks it after each stage
    ''' and then reports ErrorInicio. Every field is Shared, so each call overwrites the state left
    ''' by the previous one.
    ''' </summary>
    Private Shared DetectaError As Boolean
    Private Shared ErrorInicio As String
    ''' <summary>
    ''' Base offset, scaled by KAjuste, from the second RUT mark down to the first alternatives
    ''' mark. EncontrarDerecha200Primera also uses it in its loop limits (70 and 450).
    ''' </summary>
    Private Const InicioRut = 70
    ''' <summary>
    ''' In MarcaRut, index 0 holds the starting point and indices 1 to 3 hold the RUT group marks,
    ''' with -1 meaning not found. MarcaAlternativas uses indices 1 to 40, one per row of questions.
    ''' </summary>
    Private Shared MarcaRutX(3), MarcaRutY(3), MarcaAlternativasX(40), MarcaAlternativasY(40) As Integer
    ''' <summary>
    ''' Scores per row and bubble, indexed (row, column) with columns counted from 1. ColorMarca
    ''' holds the dark-pixel count and TonoMarca the mean red level. Rows 1-3 are filled by
    ''' LeeRutDos and then overwritten by question rows. Rows up to 480 and columns up to 10 exist.
    ''' </summary>
    Private Shared ColorMarca(480, 10), TonoMarca(480, 10) As Integer

    Public Shared Function EscanearHojaEnc(ByVal picture As Bitmap, ByVal XIni As Integer, ByVal YIni As Integer, ByVal HIni As Integer, ByVal TipoHoja As Integer, ByVal CantPreg As Integer, ByVal CantForm As Integer, ByVal opciones As DataTable, ByVal pers As Boolean) As Estructuras.LecturaDeHoja
        ' Results start as no error, empty RUT and answers, and form 1. FormaEnHoj is not changed
        ' below.
        EscanearHojaEnc.IndicaError = False
        EscanearHojaEnc.RutEnHoj = ""
        EscanearHojaEnc.FormaEnHoj = 1
        EscanearHojaEnc.RespLeida = ""
        DetectaError = False
        StringError200 = ""
        ' Stage 1 finds the top marks and the scale. When its first search fails it may rotate
        ' picture 180° in place, so every later stage reads the rotated image.
        MarcasInicio200(picture, XIni, YIni, HIni, pers)
        If DetectaError Then
            ' On any stage failure the error text, not a RUT, goes into RutEnHoj, and no answers
            ' are read.
            EscanearHojaEnc.RutEnHoj = ErrorInicio
            EscanearHojaEnc.IndicaError = True
        Else
            ' Stage 2 needs Derecha1, OrigenY and KAjuste from stage 1.
            MarcasRut200(picture)
            If DetectaError Then
                EscanearHojaEnc.RutEnHoj = ErrorInicio
                EscanearHojaEnc.IndicaError = True
            Else
                ' Stage 3 walks the question marks down from the second RUT mark. With pers False
                ' it looks for 40 marks whatever CantPreg is.
                MarcasAlter200(CantPreg, picture, TipoHoja, pers)
                If DetectaError Then
                    EscanearHojaEnc.RutEnHoj = ErrorInicio
                    EscanearHojaEnc.IndicaError = True
                Else
                    Dim r As String
                    ' Returns one character per RUT group: a digit, or X when the group is blank
                    ' or ambiguous.
                    r = LeeRutDos(picture)
                    ' All groups unreadable ("XX" when the third group is absent, "XXX" when it is
                    ' present) maps to RUT 0 without flagging an error, and the answers are still
                    ' read.
                    If r = "XXX" Or r = "XX" Then
                        EscanearHojaEnc.RutEnHoj = 0
                    Else
                        ' IsNumeric accepts the string only when no group came out as X.
                        If IsNumeric(r) Then
                            EscanearHojaEnc.RutEnHoj = r
                        Else
                            ' A mix such as "1X" keeps the partial RUT, still reads the answers,
                            ' and flags the sheet.
                            EscanearHojaEnc.RutEnHoj = r
                            EscanearHojaEnc.RespLeida = CorrecioneS200Personalizada(picture, CantPreg, opciones)
                            EscanearHojaEnc.IndicaError = True
                            Exit Function
                        End If
                    End If
                    ' Normal path. Reading the answers overwrites rows 1-3 of ColorMarca and
                    ' TonoMarca left by LeeRutDos.
                    EscanearHojaEnc.RespLeida = CorrecioneS200Personalizada(picture, CantPreg, opciones)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the longest run of consecutive dark pixels in the n-pixel column going down from (X,
    ''' Y). Unlike LineaV it ignores scattered specks. Example: dark, dark, light, dark, dark, dark
    ''' gives 3.
    ''' </summary>
    Private Shared Function LineaVContinua(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer, ByVal n As Integer) As Integer
        LineaVContinua = 0
        Dim pixelColor As Color
        Dim ContadorLineaMasLarga, ContadorPrueba As Integer

        ContadorLineaMasLarga = 0
        ContadorPrueba = 0
        For i = 0 To n - 1
            pixelColor = picture.GetPixel(X, Y + i)
            If pixelColor.R < Blanco Then
                ContadorPrueba += 1
            Else
                If ContadorLineaMasLarga < ContadorPrueba Then
                    ContadorLineaMasLarga = ContadorPrueba
                End If
                ContadorPrueba = 0
            End If
        Next
        ' Closes a run that reaches the bottom of the strip, which the loop never compares because
        ' no light pixel follows it.
        If ContadorLineaMasLarga < ContadorPrueba Then ContadorLineaMasLarga = ContadorPrueba
        LineaVContinua = ContadorLineaMasLarga
    End Function
    ''' <summary>
    ''' Scans right for the top-left mark. Each outer pass first moves right to a column with a run
    ''' longer than AltoLinea. It then crosses the dark band while the column or its right neighbour
    ''' keeps a run of at least AltoLinea, counting the width in ContDesplazamiento. A band narrower
    ''' than 15 columns is passed over and the scan goes on; the first band at least 15 columns wide
    ''' ends the search.
    ''' </summary>
    Private Shared Function EncontrarDerecha200Primera(ByVal picture As Bitmap, ByVal InicioX As Integer, ByVal InicioY As Integer, ByVal alto As Integer) As Integer
        Dim ladoDerX, ladoDerY, linea As Integer
        Dim ContadorXLoop As Integer
        Const VariacionBorde = 20 'Pixel
        ladoDerX = InicioX
        ladoDerY = InicioY
        ladoDerX = 0
        If ladoDerY < 0 Then
            DetectaError = True
            ErrorInicio = "Falla en posicion marca alterY "
            Return -1
        End If
        'Recorre línea horizontal desde PosX hasta encontrar la marca
        Dim ContDesplazamiento, ContDesplazamientoMarca As Integer
        ContDesplazamiento = 0
        While ContDesplazamiento < 15 'ajustar por cantidad de cuadrantes a desplazar para llegar a la "marca" aunque queden varios bordes
            ContadorXLoop = 0
            While linea <= AltoLinea
                linea = LineaVContinua(picture, ladoDerX, ladoDerY, alto)
                ContadorXLoop = ContadorXLoop + 1
                ladoDerX = ladoDerX + 1
                ' Gives -1 with DetectaError set when the mark is not reached within 450 steps or
                ' the scan passes x = 250.
                If ContadorXLoop > InicioRut + 380 Or ladoDerX > 250 Then
                    ' Provocar error por loop
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 2 X "
                    Return -1
                End If
            End While
            ' Zeroed after each band so that the next pass's first test enters the search loop.
            linea = 0
            'Leer la marca de borde derecha y omite el borde siguiente, mide el largo de la marca y continua el ciclo
            ContDesplazamiento = 0
            ContadorXLoop = 0
            Dim lineaActual, lineaSiguiente As Integer
            lineaActual = LineaVContinua(picture, ladoDerX, ladoDerY, alto)
            ' Testing the next column too stops a single light column inside the mark from ending
            ' the band.
            lineaSiguiente = LineaVContinua(picture, ladoDerX + 1, ladoDerY, alto)
            While lineaActual >= AltoLinea Or lineaSiguiente >= AltoLinea
                lineaActual = LineaVContinua(picture, ladoDerX, ladoDerY, alto)
                lineaSiguiente = LineaVContinua(picture, ladoDerX + 1, ladoDerY, alto)
                ContadorXLoop = ContadorXLoop + 1
                ContDesplazamiento = ContDesplazamiento + 1
                ladoDerX = ladoDerX + 1
                If ContadorXLoop > InicioRut Or ladoDerX > 250 Then
                    ' Provocar error por loop
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 3 X "
                    Return -1
                End If
            End While
        End While
        ' Each band iteration reads at ladoDerX and then advances it, so subtracting 1 returns the
        ' first column at which neither it nor its right neighbour had a run of AltoLinea, just
        ' right of the mark.
        Return ladoDerX - 1
    End Function
    ''' <summary>
    ''' Mirror of the search above, run leftwards from a start point to the right of the top-right
    ''' mark. It moves left past columns whose longest run is at most 10, then crosses the band
    ''' while the column or its left neighbour keeps a run of at least 10, for at most TamañoBorde
    ''' (20) columns. A band under 15 columns wide is passed over.
    ''' </summary>
    Private Shared Function EncontrarDerecha200Inicial(ByVal picture As Bitmap, ByVal InicioX As Integer, ByVal InicioY As Integer, ByVal alto As Integer) As Integer
        Const VariacionBorde = 10 'Pixel
        Dim ladoDerX As Integer
        Dim ladoDerY As Integer
        Dim pixelColor As Color
        Dim ContadorXLoop As Integer
        Const TamañoBorde = 20 'Pixel
        ladoDerX = InicioX
        ladoDerY = InicioY
        If ladoDerY < 0 Then
            DetectaError = True
            ErrorInicio = "Falla en posicion marca alterY "
            Return -1
        End If
        'Recorre línea horizontal desde PosX hasta encontrar la marca
        Dim ContDesplazamiento, ContDesplazamientoMarca As Integer
        Dim LineaActual As Integer
        ContDesplazamiento = 0
        While ContDesplazamiento < 15  'ajustar por tamaño de cantidad de cuadrantes superior para que llegue a un borde que según la instrucción es en la parte superior de la hoja aunque queden mas bordes en eso lado
            ContadorXLoop = 0
            LineaActual = LineaVContinua(picture, ladoDerX, ladoDerY, alto)
            While LineaActual <= VariacionBorde
                ContadorXLoop = ContadorXLoop + 1
                ladoDerX = ladoDerX - 1
                If ContadorXLoop > 450 Or ladoDerX < 1 Then
                    ' Provocar error por loop
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 2 X "
                    Return -1
                End If
                LineaActual = LineaVContinua(picture, ladoDerX, ladoDerY, alto)
            End While
            'Leer la marca de borde derecha y omite el borde siguiente, mide el largo de la marca y continua el ciclo
            ContDesplazamiento = 0
            ContadorXLoop = 0
            While (LineaVContinua(picture, ladoDerX, ladoDerY, alto) >= VariacionBorde Or LineaVContinua(picture, ladoDerX - 1, ladoDerY, alto) >= VariacionBorde) And ContDesplazamiento < TamañoBorde
                ContadorXLoop = ContadorXLoop + 1
                ContDesplazamiento = ContDesplazamiento + 1
                ladoDerX = ladoDerX - 1
                If ContadorXLoop > TamañoBorde + 30 Or ladoDerX < 2 Then
                    ' Provocar error por loop
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 3 X "
                    Return -1
                End If
            End While
        End While
        ' The band loop stepped left ContDesplazamiento times, so adding it back gives the column
        ' where the band was first met, the mark's right edge. Example: a band met at x = 900 and
        ' crossed for 20 columns leaves ladoDerX = 880, and 900 is returned.
        Return ladoDerX + ContDesplazamiento
    End Function
    ''' <summary>
    ''' Stage 1. Finds the top-left mark (Derecha1), the top edge below it (Superior1) and the
    ''' top-right mark (Derecha2), then derives the scale from their spacing. Any exception, such as
    ''' GetPixel given a point outside the bitmap, lands at ManejoError.
    ''' </summary>
    Private Shared Sub MarcasInicio200(ByVal picture As Bitmap, ByVal XInicio As Integer, ByVal YInicio As Integer, ByVal HInicio As Integer, ByVal pers As Boolean)
        On Error GoTo ManejoError
        DetectaError = False
        Derecha1 = EncontrarDerecha200Primera(picture, XInicio, YInicio, 320) 'pixel de borde
        If Derecha1 = -1 Then
            ' bmp refers to the same Bitmap object as picture, so RotateFlip turns the caller's
            ' image, and the retry and every later stage read the rotated sheet.
            Dim bmp As Bitmap = picture
            bmp.RotateFlip(RotateFlipType.Rotate180FlipNone)
            ' The failed first search set DetectaError, so it is cleared before the one retry. If
            ' the retry also fails, Derecha1 stays -1 and the check below catches it.
            DetectaError = False
            Derecha1 = EncontrarDerecha200Primera(picture, XInicio, YInicio, 320) 'pixel de borde
        End If
        Dim primeraderecha As Integer
        If Derecha1 > 30 Then
            primeraderecha = Derecha1 - 30
        Else
            primeraderecha = 1
        End If
        'Revisa si el extremo superior tenga la marca
        'Si derecha está con marca, tomar Superior como el extremo superior de derecha
        Superior1 = EncontrarSuperior200(picture, Derecha1 + 5, YInicio, 30)
        ' The top-right search starts 760 px right of Derecha1 and 20 px above that edge, uses a
        ' 65-px column height, and scans left.
        Derecha2 = EncontrarDerecha200Inicial(picture, Derecha1 + 760, Superior1 - 20, 65)

        ' Equal positions mean both searches landed on the same mark, which would make the scale
        ' below zero.
        If Derecha1 = Derecha2 Or Derecha1 = -1 Or Derecha2 = -1 Then
            DetectaError = True
            ErrorInicio = "Error en marcas superiores"
            Exit Sub
        End If

        ' Encontrar parámetros para las marca de RUT

        KAjuste = (Derecha2 - Derecha1) * 2.54 / 1700
        Kx = 78.74015748 'pixel por centímetro
        ' Pixels per centimetre for this scan. Bubble offsets below are given in centimetres and
        ' multiplied by it; with KAjuste 1.0, 1 cm is about 78.7 px.
        Kx = Kx * KAjuste
        OrigenY = Superior1
        Exit Sub

' Errors get a fixed message. Fields set before the failure keep their values.
ManejoError:
        DetectaError = True
        ErrorInicio = "Hoja no leida correctamente 033"
    End Sub

    ''' <summary>
    ''' Stage 2. Walks down from OrigenY to the RUT group marks. For each mark it finds the top edge
    ''' near the previous mark's x, then finds the right edge by scanning left from just right of
    ''' it. Groups 1 and 2 are required; group 3 is set to -1 when missing or out of line.
    ''' </summary>
    Private Shared Sub MarcasRut200(ByVal picture As Bitmap)
        On Error GoTo ManejoError
        ' Index 0 records the start point; LeeRutDos reads only indices 1-3.
        MarcaRutY(0) = OrigenY + 70 * KAjuste
        MarcaRutX(0) = Derecha1
        ' Adding AnchoLinea turns the -1 failure from EncontrarSuperior200 into AnchoLinea - 1,
        ' which is what the check after this tests.
        MarcaRutY(1) = EncontrarSuperior200(picture, Derecha1 - AnchoLinea / 2, OrigenY + Math.Round(70 * KAjuste), 20) + AnchoLinea
        If MarcaRutY(1) = AnchoLinea - 1 Then
            DetectaError = True
            ErrorInicio = ErrorInicio + "  Grupo y = 1"
            Exit Sub
        End If
        ' The right-edge scan starts 4 px right of the previous mark, in a 15-px-tall strip that
        ' begins 3 px above the found top edge (the stored y minus the 8 px added above).
        MarcaRutX(1) = EncontrarDerecha200(picture, Derecha1 + AnchoLinea / 2, MarcaRutY(1) - 3 - AnchoLinea, 15)
        If MarcaRutX(1) = -1 Then
            DetectaError = True
            ErrorInicio = ErrorInicio + "  Grupo x = 1"
            Exit Sub
        End If
        ' Each next group is searched from at least 20 × KAjuste px below the previous mark's
        ' stored y, so the previous mark is not found again.
        MarcaRutY(2) = EncontrarSuperior200(picture, MarcaRutX(1) - AnchoLinea / 2, MarcaRutY(1) + Math.Round(20 * KAjuste), 10) + AnchoLinea
        If MarcaRutY(2) = AnchoLinea - 1 Then
            DetectaError = True
            ErrorInicio = ErrorInicio + "  Grupo y = 2"
            Exit Sub
        End If
        MarcaRutX(2) = EncontrarDerecha200(picture, MarcaRutX(1) + AnchoLinea / 2, MarcaRutY(2) - 3 - AnchoLinea, 10)
        If MarcaRutX(2) = -1 Then
            DetectaError = True
            ErrorInicio = ErrorInicio + "  Grupo x = 2"
            Exit Sub
        End If
        ' Group 3 failures mark the coordinate -1 instead of leaving the sub. LeeRutDos skips the
        ' group when either coordinate is -1.
        MarcaRutY(3) = EncontrarSuperior200(picture, MarcaRutX(2) - AnchoLinea / 2, MarcaRutY(2) + Math.Round(20 * KAjuste), 10) + AnchoLinea
        If MarcaRutY(3) = AnchoLinea - 1 Then
            MarcaRutY(3) = -1
        End If
        MarcaRutX(3) = EncontrarDerecha200(picture, MarcaRutX(2) + AnchoLinea / 2, MarcaRutY(3) - 3 - AnchoLinea, 10)
        If MarcaRutX(3) = -1 Then
            MarcaRutY(3) = -1
        End If

        ' A third mark more than 60 px below the second, or more than 5 px off its column, is
        ' dropped.
        If Math.Abs(MarcaRutY(3) - MarcaRutY(2)) > 60 Then
            MarcaRutY(3) = -1
        End If
        If Math.Abs(MarcaRutX(3) - MarcaRutX(2)) > 5 Then
            MarcaRutX(3) = -1
        End If

        Dim Anchoy1, Anchoy2, Anchoy3 As Integer
        'Verificación marca tachada
        If (Math.Abs(MarcaRutX(1) - MarcaRutX(2)) > 10) Then
            DetectaError = True
            Anchoy1 = Math.Abs(MarcaRutX(1) - MarcaRutX(2))
            ErrorInicio = "Falla en verificación marca Grupo X 1 " & Anchoy1
            Exit Sub
        End If
        Exit Sub

ManejoError:
        DetectaError = True
        ' Unlike stages 1 and 3, this handler leaves ErrorInicio unchanged and shows a message box
        ' with the exception text.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "error")
    End Sub
    ''' <summary>
    ''' Stage 3. Finds one mark per question row: the first lies InicioRut × KAjuste px below the
    ''' second RUT mark, and each next one is searched from the previous mark's position. It then
    ''' measures the tilt between the first and last marks. nmarc is used only when pers is True.
    ''' </summary>
    Private Shared Sub MarcasAlter200(ByVal nmarc As Integer, ByVal picture As Bitmap, ByVal TipoHoja As Integer, ByVal pers As Boolean)
        On Error GoTo ManejoError
        Dim CantMarcas As Integer
        Dim MarcaActual As Integer
        If pers Then
            CantMarcas = nmarc
        Else
            CantMarcas = 40
        End If

        MarcaAlternativasY(1) = EncontrarSuperior200(picture, MarcaRutX(2) - AnchoLinea / 2, MarcaRutY(2) + Math.Round(InicioRut * KAjuste), 20) + AnchoLinea
        MarcaAlternativasX(1) = EncontrarDerecha200(picture, MarcaRutX(2) + AnchoLinea / 2, MarcaAlternativasY(1) - 3 - AnchoLinea, 15)

        For MarcaActual = 2 To CantMarcas
            ' A missing previous mark ends the walk, because every search is seeded from it.
            If (MarcaAlternativasX(MarcaActual - 1) <> -1) And MarcaAlternativasY(MarcaActual - 1) <> -1 Then
                MarcaAlternativasY(MarcaActual) = EncontrarSuperior200(picture, MarcaAlternativasX(MarcaActual - 1) - AnchoLinea / 2, (MarcaAlternativasY(MarcaActual - 1) + Math.Round(20 * KAjuste)), 10) + AnchoLinea
            Else
                DetectaError = True
                ErrorInicio = ErrorInicio & "  Alter y = " & MarcaActual
                Exit Sub
            End If
            ' Requiring the new y to exceed 11 excludes the AnchoLinea - 1 value that stands for a
            ' failed top-edge search.
            If (MarcaAlternativasX(MarcaActual - 1) <> -1) And MarcaAlternativasY(MarcaActual) > 11 Then
                ' The right-edge scan starts 5 px right of the previous mark (AnchoLinea - 3), in
                ' a 10-px strip that starts 10 px above the stored y.
                MarcaAlternativasX(MarcaActual) = EncontrarDerecha200(picture, MarcaAlternativasX(MarcaActual - 1) + AnchoLinea - 3, MarcaAlternativasY(MarcaActual) - 10, 10)
            Else
                DetectaError = True
                ErrorInicio = ErrorInicio & "  Alter y = " & MarcaActual
                Exit Sub
            End If
        Next
        ' Tilt angle from the first and last alternatives marks. A sideways drift of 7 px over 700
        ' px down gives Atan(0.01) ≈ 0.01 rad. Every bubble position below is rotated by this
        ' angle about its row mark. A single mark gives 0.
        InclinacionY = Math.Atan2(MarcaAlternativasX(CantMarcas) - MarcaAlternativasX(1), MarcaAlternativasY(CantMarcas) - MarcaAlternativasY(1))
        ' Fixed at 1, so positions scale only through Kx.
        FactorHoja = 1
        Exit Sub

ManejoError:
        DetectaError = True
        ErrorInicio = "Hoja no leida correctamente 033 alter"
        MsgBox(Err.Description, MsgBoxStyle.Information, "reporte")
    End Sub
    ''' <summary>
    ''' Reads the RUT digits. For each group mark it samples ten bubbles to the right, with bubble c
    ''' centred (1.25 + 0.5c) cm along the tilted row. At KAjuste 1, bubble 0 sits about 98 px and
    ''' bubble 9 about 453 px right of the mark. The chosen bubble c reads as digit c, or the group
    ''' reads X when nothing is marked or two bubbles tie.
    ''' </summary>
    Private Shared Function LeeRutDos(ByVal picture As Bitmap) As String
        LeeRutDos = ""
        Dim Columna, X, Y As Integer
        Dim Posi, Fila As String
        Dim FilaNumber, SegVal, ValorPreguntado, ValorPresente, TonoPreguntado, TonoPresente As Integer
        Dim KY As Double
        For Grupo As Integer = 1 To 2
            'Verifica marca de grupo y no marcados
            For Columna = 0 To 9
                ' Abs(Cos) narrows the sideways offset and Sin lifts Y to follow the tilt.
                ' Example: at 0.01 rad, bubble 9 at about 453 px moves up by about 4.5 px.
                X = MarcaRutX(Grupo) + (1.25 + 0.5 * Columna) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                KY = (1.25 + 0.5 * Columna) * Kx * Math.Sin(InclinacionY) * FactorHoja
                Y = MarcaRutY(Grupo) - KY
                ColorMarca(Grupo, Columna + 1) = CalculaColorChico(picture, X, Y)
                TonoMarca(Grupo, Columna + 1) = CalculaTonoChico(picture, X, Y)
            Next
            ValorPreguntado = ValorMasAltoNuevo(ColorMarca, Grupo, 10)
            SegVal = SegundoMasAltoNuevo(ColorMarca, Grupo, 10)
            ' Fewer than 40 of the 121 box pixels dark in every bubble means the group is blank.
            If ValorPreguntado < 40 Then
                Fila = "X"
            Else
                ' Counts within 10 of each other cannot separate two bubbles, so the mean red
                ' level decides, and the darkest must be at least 50 levels below the next.
                ' Example: counts 70 and 65 with tones 60 and 150 pick the first; tones 60 and 90
                ' give X.
                If ValorPreguntado - SegVal < 10 Then
                    TonoPreguntado = ValorMasBajoNuevo(TonoMarca, Grupo, 10)
                    TonoPresente = SegundoMasBajoNuevo(TonoMarca, Grupo, 10)
                    If TonoPresente - TonoPreguntado < 50 Then
                        Fila = "X"
                        ' Every bubble of an ambiguous group is painted, which marks the whole row
                        ' on the image.
                        For Columna = 0 To 9
                            X = MarcaRutX(Grupo) + (1.25 + 0.5 * Columna) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                            KY = (1.25 + 0.5 * Columna) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            Y = (MarcaRutY(Grupo) - KY)
                            PintarColorChico(picture, X, Y)
                        Next
                    Else
                        FilaNumber = LetraMasBajaNuevo(TonoMarca, Grupo, 10)
                        If FilaNumber < 0 Or FilaNumber > 10 Then
                            Fila = "X"
                        Else
                            ' FilaNumber counts from 1, so bubble 1 reads as digit 0.
                            Fila = (FilaNumber - 1).ToString
                        End If
                        X = MarcaRutX(Grupo) + (1.25 + 0.5 * (FilaNumber - 1)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                        KY = (1.25 + 0.5 * (FilaNumber - 1)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        Y = (MarcaRutY(Grupo) - KY)
                        ' Only the chosen bubble is painted. Its box turns red, which has R = 255,
                        ' so later scans of those pixels see them as light.
                        PintarColorChico(picture, X, Y)
                    End If
                Else
                    ' Clear winner by count. Example: counts 5, 8, 95, 6, … give a gap of 87 and
                    ' bubble 3, read as "2".
                    FilaNumber = LetraMasAltaNuevo(ColorMarca, Grupo, 10)
                    If FilaNumber < 0 Or FilaNumber > 10 Then
                        Fila = "X"
                    Else
                        Fila = (FilaNumber - 1).ToString
                    End If
                    X = MarcaRutX(Grupo) + (1.25 + 0.5 * (FilaNumber - 1)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                    KY = (1.25 + 0.5 * (FilaNumber - 1)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    Y = (MarcaRutY(Grupo) - KY)
                    PintarColorChico(picture, X, Y)
                End If
            End If
            ' Group 1's character comes first, then group 2's.
            LeeRutDos = LeeRutDos + Fila

        Next
        ' The third group is read only when MarcasRut200 kept both of its coordinates. The steps
        ' repeat those above with index 3.
        If MarcaRutX(3) > -1 And MarcaRutY(3) > -1 Then
            'Verifica marca de grupo y no marcados
            For Columna = 0 To 9
                X = MarcaRutX(3) + (1.25 + 0.5 * Columna) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                KY = (1.25 + 0.5 * Columna) * Kx * Math.Sin(InclinacionY) * FactorHoja
                Y = MarcaRutY(3) - KY
                ColorMarca(3, Columna + 1) = CalculaColorChico(picture, X, Y)
                TonoMarca(3, Columna + 1) = CalculaTonoChico(picture, X, Y)
            Next
            ValorPreguntado = ValorMasAltoNuevo(ColorMarca, 3, 10)
            SegVal = SegundoMasAltoNuevo(ColorMarca, 3, 10)
            If ValorPreguntado < 40 Then
                Fila = "X"
            Else
                If ValorPreguntado - SegVal < 10 Then
                    TonoPreguntado = ValorMasBajoNuevo(TonoMarca, 3, 10)
                    TonoPresente = SegundoMasBajoNuevo(TonoMarca, 3, 10)
                    If TonoPresente - TonoPreguntado < 50 Then
                        Fila = "X"
                        For Columna = 0 To 9
                            X = MarcaRutX(3) + (1.25 + 0.5 * Columna) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                            KY = (1.25 + 0.5 * Columna) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            Y = (MarcaRutY(3) - KY)
                            PintarColorChico(picture, X, Y)
                        Next
                    Else
                        FilaNumber = LetraMasBajaNuevo(TonoMarca, 3, 10)
                        If FilaNumber < 0 Or FilaNumber > 10 Then
                            Fila = "X"
                        Else
                            Fila = (FilaNumber - 1).ToString
                        End If
                        X = MarcaRutX(3) + (1.25 + 0.5 * (FilaNumber - 1)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                        KY = (1.25 + 0.5 * (FilaNumber - 1)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        Y = (MarcaRutY(3) - KY)
                        PintarColorChico(picture, X, Y)
                    End If
                Else
                    FilaNumber = LetraMasAltaNuevo(ColorMarca, 3, 10)
                    If FilaNumber < 0 Or FilaNumber > 10 Then
                        Fila = "X"
                    Else
                        Fila = (FilaNumber - 1).ToString
                    End If
                    X = MarcaRutX(3) + (1.25 + 0.5 * (FilaNumber - 1)) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                    KY = (1.25 + 0.5 * (FilaNumber - 1)) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    Y = (MarcaRutY(3) - KY)
                    PintarColorChico(picture, X, Y)
                End If
            End If
            LeeRutDos = LeeRutDos + Fila
        End If
    End Function

    ''' <summary>
    ''' Reads one character per question: a letter for the chosen option, "o" for a blank row and
    ''' "m" for an ambiguous one. Questions are laid out in blocks of 40 beside the same 40 row
    ''' marks, and each block is shifted right by an amount set by the widest option count. Each
    ''' question's own option count comes from the Opciones column of row Pregunta - 1.
    ''' </summary>
    Private Shared Function CorrecioneS200Personalizada(ByVal picture As Bitmap, ByVal CantPreg As Integer, ByVal opciones As DataTable) As String

        Dim Pregunta, Alter, X, Y, GrupoActual As Integer
        Dim PosiAlternativa, Fila As String
        Dim AlterPreguntada, AlterPresente, TonoPreguntado, TonoPresente As Integer
        Dim KY As Double
        Dim [break] As Integer
        'Elaboración del strig con posibilidades
        Dim Letras As String
        Dim filaNumber As Integer
        Letras = "abcdefghijklmnopqrstuvwxyz"

        ' Widest option count over all questions, used to space the blocks so they do not overlap.
        Dim maxOp As Integer = opciones.Compute("MAX(Opciones)", "")
        CorrecioneS200Personalizada = ""
        ' a partir del rut, se deben capturar las respuestas de cada una de las preguntas Talnevio con sus respectivos valores
        ' siendo el punto de control la marca de rut de la mitad,  la segunda marca de las alternativas
        ' a partir de esa siguen las alternativas y punto de control, revisa si ellas tienen los espacios requeridos y copia los valores

        For Pregunta = 1 To CantPreg
            ' Separa en grupos de 40
            GrupoActual = Math.Floor((Pregunta - 1) / 40)
            ' Questions 1-40 form block 0, 41-80 block 1, and so on, so question 41 uses row mark
            ' 1 again. Each bubble is scored the same way as in the RUT reader.
            For Alter = 0 To opciones.AsEnumerable(Pregunta - 1)("Opciones") - 1
                ' Calcular el punto X,Y en el centro del lugar apropiado
                X = MarcaAlternativasX(Pregunta - (40 * GrupoActual)) + (1.25 + 0.5 * Alter + (0.5 * (maxOp - 1) + 1) * GrupoActual) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                KY = (1.25 + 0.5 * Alter + (0.5 * (maxOp - 1) + 1) * GrupoActual) * Kx * Math.Sin(InclinacionY) * FactorHoja
                Y = MarcaAlternativasY(Pregunta - (40 * GrupoActual)) - KY
                ' Scores are stored under row Pregunta, not the row mark index, so each question
                ' keeps its own row.
                ColorMarca(Pregunta, Alter + 1) = CalculaColorChico(picture, X, Y)
                TonoMarca(Pregunta, Alter + 1) = CalculaTonoChico(picture, X, Y)
            Next

            AlterPreguntada = ValorMasAltoNuevo(ColorMarca, Pregunta, opciones.AsEnumerable(Pregunta - 1)("Opciones"))
            AlterPresente = SegundoMasAltoNuevo(ColorMarca, Pregunta, opciones.AsEnumerable(Pregunta - 1)("Opciones"))
            ' Same thresholds as LeeRutDos: fewer than 40 dark pixels in the best bubble means no
            ' answer.
            If AlterPreguntada < 40 Then
                Fila = "o"
            Else
                If AlterPreguntada - AlterPresente < 10 Then
                    TonoPreguntado = ValorMasBajoNuevo(TonoMarca, Pregunta, opciones.AsEnumerable(Pregunta - 1)("Opciones"))
                    TonoPresente = SegundoMasBajoNuevo(TonoMarca, Pregunta, opciones.AsEnumerable(Pregunta - 1)("Opciones"))
                    ' When the darkest tone is not at least 50 below the next, two or more options
                    ' look marked, and every option of the question is painted.
                    If TonoPresente - TonoPreguntado < 50 Then
                        Fila = "m"
                        For Alter = 0 To opciones.AsEnumerable(Pregunta - 1)("Opciones") - 1
                            X = MarcaAlternativasX(Pregunta - (40 * GrupoActual)) + (1.25 + 0.5 * Alter + (0.5 * (maxOp - 1) + 1) * GrupoActual) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                            KY = (1.25 + 0.5 * Alter + (0.5 * (maxOp - 1) + 1) * GrupoActual) * Kx * Math.Sin(InclinacionY) * FactorHoja
                            Y = (MarcaAlternativasY(Pregunta - (40 * GrupoActual)) - KY)
                            PintarColorChico(picture, X, Y)
                        Next
                    Else
                        filaNumber = LetraMasBajaNuevo(TonoMarca, Pregunta, opciones.AsEnumerable(Pregunta - 1)("Opciones"))
                        X = MarcaAlternativasX(Pregunta - (40 * GrupoActual)) + (1.25 + 0.5 * (filaNumber - 1) + (0.5 * (maxOp - 1) + 1) * GrupoActual) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                        KY = (1.25 + 0.5 * (filaNumber - 1) + (0.5 * (maxOp - 1) + 1) * GrupoActual) * Kx * Math.Sin(InclinacionY) * FactorHoja
                        Y = (MarcaAlternativasY(Pregunta - (40 * GrupoActual)) - KY)
                        PintarColorChico(picture, X, Y)
                        ' filaNumber 1 maps to "a", 2 to "b", and so on.
                        Fila = Letras(filaNumber - 1).ToString
                    End If
                Else
                    filaNumber = LetraMasAltaNuevo(ColorMarca, Pregunta, opciones.AsEnumerable(Pregunta - 1)("Opciones"))
                    X = MarcaAlternativasX(Pregunta - (40 * GrupoActual)) + (1.25 + 0.5 * (filaNumber - 1) + (0.5 * (maxOp - 1) + 1) * GrupoActual) * Kx * Math.Abs(Math.Cos(InclinacionY)) * FactorHoja
                    KY = (1.25 + 0.5 * (filaNumber - 1) + (0.5 * (maxOp - 1) + 1) * GrupoActual) * Kx * Math.Sin(InclinacionY) * FactorHoja
                    Y = (MarcaAlternativasY(Pregunta - (40 * GrupoActual)) - KY)
                    PintarColorChico(picture, X, Y)
                    Fila = Letras(filaNumber - 1).ToString
                End If
            End If
            CorrecioneS200Personalizada = CorrecioneS200Personalizada + Fila
        Next
    End Function
    ''' <summary>
    ''' Finds the right edge of a timing mark by scanning left from InicioX. It uses LineaV, the
    ''' total of dark pixels in the column, rather than the longest run. Columns with at most 6 dark
    ''' pixels are skipped, then the band is crossed while the column or its left neighbour has at
    ''' least 6, for up to TamañoBorde (4) columns. A band narrower than 4 is passed over.
    ''' </summary>
    Private Shared Function EncontrarDerecha200(ByVal picture As Bitmap, ByVal InicioX As Integer, ByVal InicioY As Integer, ByVal alto As Integer) As Integer
        Const VariacionBorde = 6 'Pixel
        Dim ladoDerX As Integer
        Dim ladoDerY As Integer
        Dim pixelColor As Color
        Dim ContadorXLoop As Integer
        Const TamañoBorde = 4 'Pixel
        ladoDerX = InicioX
        ladoDerY = InicioY
        If ladoDerY < 0 Then
            DetectaError = True
            ErrorInicio = "Falla en posicion marca alterY "
            Return -1
        End If
        'Recorre línea horizontal desde PosX hasta encontrar la marca
        Dim ContDesplazamiento, ContDesplazamientoMarca, LineaActual As Integer
        ContDesplazamiento = 0
        While ContDesplazamiento < TamañoBorde
            ContadorXLoop = 0
            While LineaV(picture, ladoDerX, ladoDerY, alto) <= VariacionBorde
                LineaActual = LineaV(picture, ladoDerX, ladoDerY, alto)
                ContadorXLoop = ContadorXLoop + 1
                ladoDerX = ladoDerX - 1
                If ContadorXLoop > 150 Or ladoDerX < 1 Then
                    ' Provocar error por loop
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 2 X "
                    Return -1
                End If
            End While
            'Leer la marca de borde derecha y omite el borde siguiente, mide el largo de la marca y continua el ciclo
            ContDesplazamiento = 0
            ContadorXLoop = 0
            While (LineaV(picture, ladoDerX, ladoDerY, alto) >= VariacionBorde Or LineaV(picture, ladoDerX - 1, ladoDerY, alto) >= VariacionBorde) And ContDesplazamiento < TamañoBorde
                ContadorXLoop = ContadorXLoop + 1
                ContDesplazamiento = ContDesplazamiento + 1
                ladoDerX = ladoDerX - 1
                If ContadorXLoop > TamañoBorde * 10 Or ladoDerX < 2 Then
                    ' Provocar error por loop
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 3 X "
                    Return -1
                End If
            End While
        End While
        ' Adds back the columns crossed, giving the column where the band was met. Example: light
        ' from 310 down to 301 and dark from 300 leftwards; four steps leave 296, and 300 is
        ' returned.
        Return ladoDerX + ContDesplazamiento
    End Function
    ''' <summary>
    ''' Finds the top edge of a mark by moving down from InicioY, testing a horizontal strip of
    ''' ancho pixels that ends at InicioX and extends left. A row with more than AnchoLinea dark
    ''' pixels is a candidate edge. The scan then crosses it while that row or the one above has at
    ''' least AnchoLinea, for up to 4 rows, and a band thinner than 4 rows is passed over. Returns
    ''' -1 after 350 rows without an edge.
    ''' </summary>
    Private Shared Function EncontrarSuperior200(ByVal picture As Bitmap, ByVal InicioX As Integer, ByVal InicioY As Integer, ByVal ancho As Integer) As Integer
        Const VariacionBorde = 4 'Pixel
        Dim SupY As Integer
        Dim SupX As Integer
        Dim pixelColor As Color
        Dim ContadorYLoop As Integer
        Dim ContDesplazamiento As Integer
        Dim TamañoBorde As Integer
        TamañoBorde = 4 'Pixel
        SupX = InicioX
        SupY = InicioY
        ContDesplazamiento = 0
        EncontrarSuperior200 = -1
        While ContDesplazamiento < TamañoBorde
            ContadorYLoop = 0
            ' An exception inside the first loop, such as GetPixel past the image edge, is
            ' swallowed here, and the search goes on from the row reached.
            Try
                While LineaH(picture, SupX, SupY, ancho) <= AnchoLinea
                    ContadorYLoop = ContadorYLoop + 1
                    SupY = SupY + 1
                    If ContadorYLoop > 350 Then
                        DetectaError = True
                        ErrorInicio = "Loop en inicio 1 Y "
                        EncontrarSuperior200 = -1
                        GoTo Salir
                    End If
                End While
            Catch ex As Exception
            End Try

            ' Recorded before the band is crossed, so the result is the band's first dark row.
            EncontrarSuperior200 = SupY
            'Lee la marca superior y omite el borde siguiente, mide el largo de la marca y continua el ciclo
            ContadorYLoop = 0
            ContDesplazamiento = 0
            While (LineaH(picture, SupX, SupY, ancho) >= AnchoLinea Or LineaH(picture, SupX, SupY - 1, ancho) >= AnchoLinea) And ContDesplazamiento < TamañoBorde
                SupY = SupY + 1
                ContDesplazamiento = ContDesplazamiento + 1
                If ContDesplazamiento > 20 Then
                    DetectaError = True
                    ErrorInicio = "Loop en inicio 2 Y "
                    EncontrarSuperior200 = -1
                    GoTo Salir
                End If
            End While
        End While
Salir:
    End Function
    ''' <summary>
    ''' Counts dark pixels, not a run, in the n pixels from (X, Y) leftwards to X - n + 1. Example:
    ''' n = 20 across a mark 15 px wide gives 15, and across a one-pixel vertical line gives 1.
    ''' </summary>
    Private Shared Function LineaH(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer, ByVal n As Integer) As Integer
        Dim pixelColor As Color
        LineaH = 0
        For i As Integer = 0 To n - 1
            pixelColor = picture.GetPixel(X - i, Y)
            If pixelColor.R < Blanco Then
                LineaH = LineaH + 1
            End If
        Next
    End Function

    ''' <summary>
    ''' Counts dark pixels in the n pixels from (X, Y) downwards. Scattered specks add up here,
    ''' unlike in LineaVContinua.
    ''' </summary>
    Private Shared Function LineaV(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer, ByVal n As Integer) As Integer
        Dim pixelColor As Color
        LineaV = 0
        For i As Integer = 0 To n - 1
            pixelColor = picture.GetPixel(X, Y + i)
            If pixelColor.R < Blanco Then
                LineaV = LineaV + 1
            End If
        Next
    End Function

    ''' <summary>
    ''' Dark-pixel count (R below 200) in the 11 × 11 box centred on (X, Y), from 0 to 121. Callers
    ''' treat a count under 40 as an unmarked bubble.
    ''' </summary>
    Private Shared Function CalculaColorChico(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Colores As Color
        CalculaColorChico = 0
        For I = 0 To 10
            For J = 0 To 10
                Colores = picture.GetPixel(X - 5 + I, Y - 5 + J)
                If Colores.R < 200 Then
                    CalculaColorChico = CalculaColorChico + 1
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Gives the same count as CalculaColorChico, but each pixel is read and then set to red, so
    ''' the caller's bitmap shows which boxes decided the reading. Red has R = 255, so these pixels
    ''' count as light in any later scan.
    ''' </summary>
    Private Shared Function PintarColorChico(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Colores As Color
        PintarColorChico = 0
        For I = 0 To 10
            For J = 0 To 10
                Colores = picture.GetPixel(X - 5 + I, Y - 5 + J)
                picture.SetPixel(X - 5 + I, Y - 5 + J, Color.Red)
                If Colores.R < 200 Then
                    PintarColorChico = PintarColorChico + 1
                End If
            Next
        Next
    End Function
    ''' <summary>
    ''' Mean red level over the 9 × 9 box centred on (X, Y), from 0 (black) to 255 (white); a lower
    ''' value means a darker fill. The Single is rounded to Integer on return.
    ''' </summary>
    Private Shared Function CalculaTonoChico(ByVal picture As Bitmap, ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim Colores As Color
        Dim Suma As Long
        Dim Tono As Single
        Suma = 0
        For I = 0 To 8
            For J = 0 To 8
                Colores = picture.GetPixel(X - 4 + I, Y - 4 + J)
                Suma = Suma + Colores.R
            Next
        Next
        Tono = Suma / 81
        CalculaTonoChico = Tono
    End Function

    ''' <summary>
    ''' Largest value in row preg over columns 1 to opciones. Returns 0 when opciones is 0 or every
    ''' value is 0.
    ''' </summary>
    Private Shared Function ValorMasAltoNuevo(ByVal valores(,) As Integer, ByVal preg As Integer, ByVal opciones As Integer) As Single
        Dim i As Integer
        ValorMasAltoNuevo = 0
        For i = 1 To opciones
            If valores(preg, i) > ValorMasAltoNuevo Then ValorMasAltoNuevo = valores(preg, i)
        Next
    End Function
    ''' <summary>
    ''' Smallest value in row preg over columns 1 to opciones, starting from 255, the top of the
    ''' tone range.
    ''' </summary>
    Private Shared Function ValorMasBajoNuevo(ByVal valores(,) As Integer, ByVal preg As Integer, ByVal opciones As Integer) As Single
        Dim i As Integer
        ValorMasBajoNuevo = 255
        For i = 1 To opciones
            If valores(preg, i) < ValorMasBajoNuevo Then ValorMasBajoNuevo = valores(preg, i)
        Next
    End Function
    ''' <summary>
    ''' Only the first column holding the maximum is skipped, so a shared maximum comes back as
    ''' the second value: counts 90, 90, 10 give 90.
    ''' </summary>
    Private Shared Function SegundoMasAltoNuevo(ByVal valores(,) As Integer, ByVal preg As Integer, ByVal opciones As Integer) As Integer
        Dim Letra As Integer
        SegundoMasAltoNuevo = 0
        ' Starts from 0, so with a single option the result is 0 and the gap to the maximum is the
        ' maximum itself.
        Letra = LetraMasAltaNuevo(valores, preg, opciones)
        For i = 1 To opciones
            If valores(preg, i) > SegundoMasAltoNuevo And i <> Letra Then SegundoMasAltoNuevo = valores(preg, i)
        Next
    End Function
    ''' <summary>
    ''' The same rule, mirrored: only the first column holding the minimum is skipped.
    ''' </summary>
    Private Shared Function SegundoMasBajoNuevo(ByVal valores(,) As Integer, ByVal preg As Integer, ByVal opciones As Integer) As Integer
        Dim Letra As Integer
        ' Starts from 255, so with a single option the tone gap is 255 minus that option's tone.
        SegundoMasBajoNuevo = 255
        Letra = LetraMasBajaNuevo(valores, preg, opciones)
        For i = 1 To opciones
            If valores(preg, i) < SegundoMasBajoNuevo And i <> Letra Then SegundoMasBajoNuevo = valores(preg, i)
        Next
    End Function
    ''' <summary>
    ''' Column index, from 1, of the first strict maximum. Ties go to the lower column, and 0 comes
    ''' back when no value is above 0.
    ''' </summary>
    Private Shared Function LetraMasAltaNuevo(ByVal valores(,) As Integer, ByVal preg As Integer, ByVal opciones As Integer) As Integer
        Dim i, MasAlto, Letra As Integer
        LetraMasAltaNuevo = 0
        MasAlto = 0
        For i = 1 To opciones
            If valores(preg, i) > MasAlto Then
                MasAlto = valores(preg, i)
                Letra = i
            End If
        Next
        LetraMasAltaNuevo = Letra
    End Function
    ''' <summary>
    ''' Column index of the first strict minimum below 255. Ties go to the lower column, and 0 comes
    ''' back when every value is 255.
    ''' </summary>
    Private Shared Function LetraMasBajaNuevo(ByVal valores(,) As Integer, ByVal preg As Integer, ByVal opciones As Integer) As Integer
        Dim i, MasBajo, Letra As Integer
        LetraMasBajaNuevo = 0
        MasBajo = 255
        For i = 1 To opciones
            If valores(preg, i) < MasBajo Then
                MasBajo = valores(preg, i)
                Letra = i
            End If
        Next
        LetraMasBajaNuevo = Letra
    End Function
End Class
