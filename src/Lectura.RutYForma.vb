' Finds one row mark per question on a scanned sheet bitmap, then samples two groups of marks
' beside the anchor marks already held in MarcaRutX and MarcaRutY. MarcasAlter200 steps down the
' page from the eleventh anchor mark and stores positions in MarcaAlternativasX and
' MarcaAlternativasY. It then checks their spacing against limits for the sheet layout and writes
' a tilt angle to InclinacionY. It reports problems only through the shared DetectaError and
' ErrorInicio. LeerFormaTres and LeeRutDos read colours at horizontal offsets from the anchor
' marks, scaled by Kx and FactorHoja, and pass them to decoding helpers.
Imports System.Drawing.Imaging.ImageFormat
Imports System.IO.Directory
Imports System.IO.File
Imports System.Management
Imports System.Security.AccessControl
Imports Microsoft.VisualBasic.FileIO
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Partial Public Class Lectura

    ''' <summary>
    ''' Works in two passes: a search that finds each mark from the one above it, then a check of
    ''' the gaps between the marks found. A failure in the search adds text to ErrorInicio, while a
    ''' failure in the check replaces it. DetectaError and ErrorInicio are set to False and "Ok"
    ''' only when a loop stops early because CantPreg is smaller than the limit. Otherwise they keep
    ''' whatever value they had when the sub was called.
    ''' </summary>
    Private Shared Sub MarcasAlter200(ByVal picture As Bitmap, ByVal TipoHoja As Integer, ByVal CantPreg As Integer)
        ' Any runtime error, such as an index past an array bound, jumps to ErrorMarca instead of
        ' reaching the caller.
        On Error GoTo ErrorMarca
        Dim NumPreg As Integer
        Dim LimPreg As Integer
        ' LimPreg is the most rows the layout holds. Any TipoHoja other than 0 to 4 leaves it at
        ' 0, so no loop runs and only the first mark is located.
        Select Case TipoHoja
            Case 0
                LimPreg = 30
            Case 1
                LimPreg = 15
            Case 2
                LimPreg = 25
            Case 3
                LimPreg = 35
            Case 4
                LimPreg = 35
        End Select
        Dim i, j, componente As Integer
        ' The first mark is searched for from 4 px left of anchor 11, starting 100*KAjuste below
        ' it. The X search then runs along a row 11 px above the Y that was stored, because that Y
        ' already includes the +8.
        MarcaAlternativasY(1) = EncontrarSuperior200(picture, MarcaRutX(11) - 4, MarcaRutY(11) + 100 * KAjuste, 20) + 8
        MarcaAlternativasX(1) = EncontrarDerecha200(picture, MarcaRutX(11) + 4, MarcaAlternativasY(1) - 3 - 8, 15)
        PintarColorChico(picture, MarcaAlternativasX(1), MarcaAlternativasY(1))
        Select Case TipoHoja
            Case 0
                ' Each row is found from the row above, so a bad mark stops the search and every
                ' row below it stays unread.
                For NumPreg = 2 To LimPreg
                    If NumPreg > CantPreg Then
                        DetectaError = False

                        ErrorInicio = "Ok"
                        Exit For
                    End If


                    ' Rows 6, 11, 16, 21 and 26 begin a new block of five, so the search starts
                    ' 50*KAjuste below the previous mark instead of 20. For example, with KAjuste
                    ' 1.2 the start moves down by 60 px instead of 24.
                    If NumPreg = 6 Or NumPreg = 11 Or NumPreg = 16 Or NumPreg = 21 Or NumPreg = 26 Then
                        If MarcaAlternativasX(NumPreg - 1) <> -1 And MarcaAlternativasY(NumPreg - 1) <> -1 Then
                            MarcaAlternativasY(NumPreg) = EncontrarSuperior200(picture, MarcaAlternativasX(NumPreg - 1) - 4, MarcaAlternativasY(NumPreg - 1) + System.Math.Round(50 * KAjuste), 10) + 8
                        Else
                            DetectaError = True
                            ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                            Exit Sub
                        End If
                    Else
                        If MarcaAlternativasX(NumPreg - 1) <> -1 And MarcaAlternativasY(NumPreg - 1) <> -1 Then
                            MarcaAlternativasY(NumPreg) = EncontrarSuperior200(picture, MarcaAlternativasX(NumPreg - 1) - 4, MarcaAlternativasY(NumPreg - 1) + System.Math.Round(20 * KAjuste), 10) + 8
                        Else
                            DetectaError = True
                            ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                            Exit Sub
                        End If
                    End If

                    ' A Y of 11 or less counts as not found. This also keeps the X search row, Y -
                    ' 10, at 2 or higher.
                    If MarcaAlternativasX(NumPreg - 1) <> -1 And MarcaAlternativasY(NumPreg) > 11 Then
                        MarcaAlternativasX(NumPreg) = EncontrarDerecha200(picture, MarcaAlternativasX(NumPreg - 1) + 5, MarcaAlternativasY(NumPreg) - 10, 10)
                    Else
                        DetectaError = True
                        ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                        Exit Sub
                    End If

                Next
            Case 1
                ' This layout has no blocks, so every step starts 50*KAjuste below the previous
                ' mark. The guard X > 5 and Y > 11 takes the place of the -1 test used for layouts
                ' 0, 3 and 4.
                For NumPreg = 2 To LimPreg
                    If NumPreg > CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If

                    If MarcaAlternativasX(NumPreg - 1) > (7 - 2) And MarcaAlternativasY(NumPreg - 1) > (17 - 6) Then
                        MarcaAlternativasY(NumPreg) = EncontrarSuperior200(picture, MarcaAlternativasX(NumPreg - 1) - 4, MarcaAlternativasY(NumPreg - 1) + System.Math.Round(50 * KAjuste), 10) + 8
                        MarcaAlternativasX(NumPreg) = EncontrarDerecha200(picture, MarcaAlternativasX(NumPreg - 1) + 5, MarcaAlternativasY(NumPreg) - 10, 10)
                    Else
                        DetectaError = True
                        ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                        Exit Sub
                    End If
                Next
            Case 2
                ' Same as layout 1, but each step is 52*KAjuste and the X search starts 4 px right
                ' of the previous mark instead of 5.
                For NumPreg = 2 To LimPreg
                    If NumPreg > CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If

                    If MarcaAlternativasX(NumPreg - 1) > (7 - 2) And MarcaAlternativasY(NumPreg - 1) > (17 - 6) Then
                        MarcaAlternativasY(NumPreg) = EncontrarSuperior200(picture, MarcaAlternativasX(NumPreg - 1) - 4, MarcaAlternativasY(NumPreg - 1) + System.Math.Round(52 * KAjuste), 10) + 8
                        MarcaAlternativasX(NumPreg) = EncontrarDerecha200(picture, MarcaAlternativasX(NumPreg - 1) + 4, MarcaAlternativasY(NumPreg) - 10, 10)
                    Else
                        DetectaError = True
                        ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                        Exit Sub
                    End If
                Next

            Case 3
                For NumPreg = 2 To LimPreg
                    If NumPreg > CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If
                    ' Layout 3 adds row 31 as a block start, to cover its 35 rows.
                    If NumPreg = 6 Or NumPreg = 11 Or NumPreg = 16 Or NumPreg = 21 Or NumPreg = 26 Or NumPreg = 31 Then
                        If MarcaAlternativasX(NumPreg - 1) <> -1 And MarcaAlternativasY(NumPreg - 1) <> -1 Then
                            MarcaAlternativasY(NumPreg) = EncontrarSuperior200(picture, MarcaAlternativasX(NumPreg - 1) - 4, MarcaAlternativasY(NumPreg - 1) + System.Math.Round(50 * KAjuste), 10) + 8
                        Else
                            DetectaError = True
                            ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                            Exit Sub
                        End If
                    Else
                        If MarcaAlternativasX(NumPreg - 1) <> -1 And MarcaAlternativasY(NumPreg - 1) <> -1 Then
                            MarcaAlternativasY(NumPreg) = EncontrarSuperior200(picture, MarcaAlternativasX(NumPreg - 1) - 4, MarcaAlternativasY(NumPreg - 1) + System.Math.Round(20 * KAjuste), 10) + 8
                        Else
                            DetectaError = True
                            ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                            Exit Sub
                        End If
                    End If
                    If MarcaAlternativasX(NumPreg - 1) <> -1 And MarcaAlternativasY(NumPreg) > 11 Then
                        MarcaAlternativasX(NumPreg) = EncontrarDerecha200(picture, MarcaAlternativasX(NumPreg - 1) + 5, MarcaAlternativasY(NumPreg) - 10, 10)
                    Else
                        DetectaError = True
                        ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                        Exit Sub
                    End If
                Next
            Case 4
                ' The search is the same as for layout 3. The two layouts differ only in the gap
                ' limits checked below.
                For NumPreg = 2 To LimPreg
                    If NumPreg > CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If
                    If NumPreg = 6 Or NumPreg = 11 Or NumPreg = 16 Or NumPreg = 21 Or NumPreg = 26 Or NumPreg = 31 Then
                        If MarcaAlternativasX(NumPreg - 1) <> -1 And MarcaAlternativasY(NumPreg - 1) <> -1 Then
                            MarcaAlternativasY(NumPreg) = EncontrarSuperior200(picture, MarcaAlternativasX(NumPreg - 1) - 4, MarcaAlternativasY(NumPreg - 1) + System.Math.Round(50 * KAjuste), 10) + 8
                        Else
                            DetectaError = True
                            ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                            Exit Sub
                        End If
                    Else
                        If MarcaAlternativasX(NumPreg - 1) <> -1 And MarcaAlternativasY(NumPreg - 1) <> -1 Then
                            MarcaAlternativasY(NumPreg) = EncontrarSuperior200(picture, MarcaAlternativasX(NumPreg - 1) - 4, MarcaAlternativasY(NumPreg - 1) + System.Math.Round(20 * KAjuste), 10) + 8
                        Else
                            DetectaError = True
                            ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                            Exit Sub
                        End If
                    End If
                    If MarcaAlternativasX(NumPreg - 1) <> -1 And MarcaAlternativasY(NumPreg) > 11 Then
                        MarcaAlternativasX(NumPreg) = EncontrarDerecha200(picture, MarcaAlternativasX(NumPreg - 1) + 5, MarcaAlternativasY(NumPreg) - 10, 10)
                    Else
                        DetectaError = True
                        ErrorInicio = ErrorInicio & "  Alter y = " & NumPreg
                        Exit Sub
                    End If
                Next

        End Select


        ' Each layout accepts the positions only if the vertical gaps between neighbouring marks
        ' fall in its range, scaled by KAjuste. The X values must also stay close.
        Select Case TipoHoja
            Case 0
                ' The gap between rows in a block must be between 20*KAjuste and 50*KAjuste. Gaps
                ' across a block boundary, such as from row 5 to row 6, are not checked here.
                For j = 0 To 5

                    For i = 1 To 4
                        If i + 5 * j + 1 > CantPreg Then
                            DetectaError = False
                            ErrorInicio = "Ok"
                            ' This leaves only the inner loop, so the later values of j run again
                            ' and each one hits the same exit at once.
                            Exit For
                        End If
                        componente = System.Math.Abs(MarcaAlternativasY(i + 5 * j) - MarcaAlternativasY(i + 1 + 5 * j))
                        If (System.Math.Abs(MarcaAlternativasY(i + 5 * j) - MarcaAlternativasY(i + 1 + 5 * j)) > System.Math.Round(50 * KAjuste)) Or (System.Math.Abs(MarcaAlternativasY(i + 5 * j) - MarcaAlternativasY(i + 1 + 5 * j)) < System.Math.Round(20 * KAjuste)) Then
                            DetectaError = True
                            componente = System.Math.Abs(MarcaAlternativasY(i + 5 * j) - MarcaAlternativasY(i + 1 + 5 * j))
                            ErrorInicio = "Falla en posicion marca alterY " & 5 * j + i + 1 & "  " & componente
                            Exit Sub
                        End If
                    Next i
                Next
                ' Every pair of neighbouring marks, including pairs across blocks, may differ by
                ' at most 8 px in X.
                For i = 1 To 29
                    If i + 1 > CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If
                    If System.Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1)) > 8 Then
                        DetectaError = True
                        componente = System.Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1))
                        ErrorInicio = "Falla en posicion marca alterX delta x(" & i & ")= " & componente
                        Exit Sub
                    End If
                Next
            Case 1
              For i = 1 To LimPreg
                    If i > CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If
                    ' ControlMarca is given a point 25 px left of and 4 px above each mark. A
                    ' false result counts as a fault in the mark's size.
                    If Not ControlMarca(MarcaAlternativasX(i) - 30 + 5, MarcaAlternativasY(i) - 6 + 2, picture) Then
                        DetectaError = True
                        ErrorInicio = "Falla en tamaño marca alter  " & i
                        Exit Sub
                    End If
                Next

                For i = 1 To LimPreg - 1
                    If i >= CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If
                    ' The gap must lie between 82*KAjuste and 94*KAjuste. With KAjuste 1, a gap of
                    ' 88 passes, while 80 or 96 fails.
                    If (System.Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1)) > System.Math.Round(94 * KAjuste)) Or (System.Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1)) < System.Math.Round(82 * KAjuste)) Then
                        DetectaError = True
                        componente = System.Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1))
                        ErrorInicio = "Falla en posicion marca alter Y " & i & "   " & componente
                        Exit Sub
                    End If
                Next

                For i = 1 To LimPreg - 1
                    If i >= CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If
                    If System.Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1)) > 8 Then
                        DetectaError = True
                        componente = System.Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1))
                        ErrorInicio = "Falla en posicion marca alter X " & i & "   " & componente
                        Exit Sub
                    End If
                Next
            Case 2
                ' Layout 2 checks rows 1 to 25 for gaps between 60*KAjuste and 67*KAjuste, then
                ' for X steps of at most 8 px.
                For i = 1 To 24
                    If i >= CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If
                    If (System.Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1)) > System.Math.Round(67 * KAjuste)) Or (System.Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1)) < System.Math.Round(60 * KAjuste)) Then
                        DetectaError = True
                        componente = System.Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1))
                        ErrorInicio = "Falla en posicion marca alter Y " & i & "   " & componente
                        Exit Sub
                    End If
                Next
                For i = 1 To 24
                    If i >= CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If
                    If System.Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1)) > 8 Then
                        DetectaError = True
                        componente = System.Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1))
                        ErrorInicio = "Falla en posicion marca alterX " & i & "   " & componente
                        Exit Sub
                    End If
                Next
            Case 3
                ' Only the gaps inside the first five blocks, rows 1 to 25, are checked, with
                ' limits 37*KAjuste to 43*KAjuste. Rows 26 to 35 are found but their spacing is
                ' not tested.
                For j = 0 To 4
                    For i = 1 To 4
                        If i + 5 * j + 1 > CantPreg Then
                            DetectaError = False
                            ErrorInicio = "Ok"
                            Exit For
                        End If
                        If (System.Math.Abs(MarcaAlternativasY(i + 5 * j) - MarcaAlternativasY(i + 1 + 5 * j)) > System.Math.Round(43 * KAjuste)) Or (System.Math.Abs(MarcaAlternativasY(i + 5 * j) - MarcaAlternativasY(i + 1 + 5 * j)) < System.Math.Round(37 * KAjuste)) Then
                            DetectaError = True
                            ErrorInicio = "Falla en posicion marca alterY  distancia y entre marcas " & j & "   "
                            Exit Sub
                        End If
                    Next i
                Next
                For i = 1 To 24
                    If i >= CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If

                    If System.Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1)) > 8 Then
                        DetectaError = True
                        ErrorInicio = "Falla en posicion marca alterX delta x " & i & "   "
                        Exit Sub
                    End If
                Next
            Case 4
                ' These limits are narrower than layout 3's, 38*KAjuste to 42*KAjuste. For
                ' example, with KAjuste 1 a gap of 37 passes layout 3 but fails here.
                For j = 0 To 4
                    For i = 1 To 4
                        If i + 5 * j + 1 > CantPreg Then
                            DetectaError = False
                            ErrorInicio = "Ok"
                            Exit For
                        End If
                        If (System.Math.Abs(MarcaAlternativasY(i + 5 * j) - MarcaAlternativasY(i + 1 + 5 * j)) > System.Math.Round(42 * KAjuste)) Or (System.Math.Abs(MarcaAlternativasY(i + 5 * j) - MarcaAlternativasY(i + 1 + 5 * j)) < System.Math.Round(38 * KAjuste)) Then
                            DetectaError = True
                            ErrorInicio = "Falla en posicion marca alterY  distancia y entre marcas " & j & "   "
                            Exit Sub
                        End If
                    Next i
                Next

                For i = 1 To 24
                    If i >= CantPreg Then
                        DetectaError = False
                        ErrorInicio = "Ok"
                        Exit For
                    End If
                    If System.Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1)) > 8 Then
                        DetectaError = True
                        ErrorInicio = "Falla en posicion marca alterX delta x " & i & "   "
                        Exit Sub
                    End If
                Next
        End Select
        Dim alpha As Double
        Dim SumaX1, SumaX2 As Double
        alpha = 0
        ' FactorHoja multiplies the horizontal offsets in LeerFormaTres and LeeRutDos, so setting
        ' it to 1 leaves those offsets at Kx times their column factor.
        FactorHoja = 1
        ' With fewer questions than the layout holds, tilt is taken from the first and last mark
        ' as atan(dX / dY). For example, X values 100 and 110 with Y values 200 and 1200 give
        ' atan(10 / 1000), about 0.01 radians. A single question gives 0.
        If CantPreg < LimPreg Then
            InclinacionY = System.Math.Atan2(MarcaAlternativasX(CantPreg) - MarcaAlternativasX(1), MarcaAlternativasY(CantPreg) - MarcaAlternativasY(1))
            Exit Sub
        End If
        ' From here on the sheet is full. Layouts 0, 3 and 4 set no tilt, while layouts 1 and 2
        ' average five marks at each end.
        Select Case TipoHoja
            Case 0
                InclinacionY = 0
                Exit Sub
            Case 1
                ' Tilt uses the average X of the first five and the last five marks, so one stray
                ' mark moves it less. Rows 3 and 13 are the middle rows of those blocks. For
                ' example, averages of 100 and 106 over a Y span of 1200 give about 0.005 radians.
                SumaX1 = 0
                For i = 1 To 5
                    SumaX1 = SumaX1 + MarcaAlternativasX(i)
                Next
                SumaX1 = SumaX1 / 5

                SumaX2 = 0
                For i = 11 To 15
                    SumaX2 = SumaX2 + MarcaAlternativasX(i)
                Next
                SumaX2 = SumaX2 / 5
                InclinacionY = SumaX2 - SumaX1

                InclinacionY = System.Math.Atan((SumaX2 - SumaX1) / (MarcaAlternativasY(13) - MarcaAlternativasY(3)))
            ' This works like layout 1, but the second group is rows 21 to 25, and the Y span runs
            ' from row 3 to row 23. For example, averages of 100 and 104 over a span of 1600 give
            ' atan(0.0025), about 0.0025 radians.
            Case 2
                SumaX1 = 0
                For i = 1 To 5
                    SumaX1 = SumaX1 + MarcaAlternativasX(i)
                Next
                SumaX1 = SumaX1 / 5

                SumaX2 = 0
                For i = 21 To 25
                    SumaX2 = SumaX2 + MarcaAlternativasX(i)
                Next
                SumaX2 = SumaX2 / 5
                InclinacionY = SumaX2 - SumaX1

                InclinacionY = System.Math.Atan((SumaX2 - SumaX1) / (MarcaAlternativasY(23) - MarcaAlternativasY(3)))
            Case 3
                InclinacionY = 0
            Case 4
                InclinacionY = 0

        End Select

        Exit Sub
' The message uses i, which is still 0 if the error happens during the search, since only the
' check loops set it.
ErrorMarca:
        DetectaError = True
        ErrorInicio = "Error en marca de pregunta n° " & i & "."
        Exit Sub

    End Sub
    ''' <summary>
    ''' Returns 1 at once for a single form. Otherwise it samples four spots in the row of anchor
    ''' mark 1 and lets EncuentraFormaDos turn their colours into a number. It also stores the four
    ''' colours in ColorMarcaForma(1 to 4).
    ''' </summary>
    Private Shared Function LeerFormaTres(ByVal CantFormas As Integer, picture As Bitmap) As Integer
        Dim i, x, y As Integer

        If CantFormas = 1 Then
            Return 1
        End If


        ' The four spots sit at 7.85, 8.35, 8.85 and 9.35 times Kx*FactorHoja from the anchor. For
        ' example, with Kx 40 they are 314, 334, 354 and 374 px to the right. Each value is
        ' converted to Integer when it is assigned.
        For i = 0 To 3
            x = MarcaRutX(1) + (7.85 + 0.5 * i) * Kx * FactorHoja
            y = MarcaRutY(1)
            ColorMarcaForma(i + 1) = CalculaColorChico(picture, x, y)
        Next

        LeerFormaTres = EncuentraFormaDos(ColorMarcaForma(1), ColorMarcaForma(2), ColorMarcaForma(3), ColorMarcaForma(4))
        ' Any number above CantFormas is turned into 5, so callers see one value for every form
        ' outside the allowed range.
        If LeerFormaTres > CantFormas Then
            LeerFormaTres = 5
        End If
    End Function

    ''' <summary>
    ''' Reads eight columns of ten rows each, one character per column, using RutMasNegro. It then
    ''' reads a ninth column of eleven rows and passes it to DigitoVerificador. The result is the
    ''' eight characters followed by whatever string DigitoVerificador returns.
    ''' </summary>
    Private Shared Function LeeRutDos(ByVal picture As Bitmap) As String
        Dim i, j, x, y As Integer
        Dim Digito(11) As Integer
        ' This holds eight spaces, one slot per column, so a column that yields nothing leaves its
        ' space in place.
        Dim DigitoVerifica As String = "        "
        Dim DigitoVerLe As String
        LeeRutDos = ""
        Dim Saltar As Boolean = False
        Dim SaltaError As Integer = 0
        Dim componantePlomo As Long = 0
        For j = 0 To 7

            For i = 0 To 9
                ' Column j sits (1.25 + EspacioRutDos(j)) * Kx * FactorHoja to the right of each
                ' row's anchor mark. The sampled colours stay in ColorMarcaRut(row, column) after
                ' the function returns.
                x = MarcaRutX(i + 1) + (1.25 + EspacioRutDos(j)) * Kx * FactorHoja
                y = MarcaRutY(i + 1)
                ColorMarcaRut(i, j) = CalculaColorChico(picture, x, y)
            Next

            DigitoVerLe = RutMasNegro(ColorMarcaRut(0, j), ColorMarcaRut(1, j), ColorMarcaRut(2, j), ColorMarcaRut(3, j), ColorMarcaRut(4, j), ColorMarcaRut(5, j), ColorMarcaRut(6, j), ColorMarcaRut(7, j), ColorMarcaRut(8, j), ColorMarcaRut(9, j))
            ' In the first column only, a result of "x" is dropped, so slot 1 keeps its space.
            If j = 0 And DigitoVerLe = "x" Then
                DigitoVerLe = ""
            End If
            ' The Mid statement overwrites at most one character and never changes the string's
            ' length. An empty result therefore changes nothing, and only the first character of a
            ' longer result is kept.
            Mid(DigitoVerifica, j + 1, 1) = DigitoVerLe
        Next
        LeeRutDos = DigitoVerifica
        ' The ninth column uses EspacioRutDos(8) and all eleven anchor rows. Only indexes 1 to 11
        ' of Digito are filled.
        For i = 1 To 11
            x = MarcaRutX(i) + (1.25 + EspacioRutDos(8)) * Kx * FactorHoja
            y = MarcaRutY(i)
            Digito(i) = CalculaColorChico(picture, x, y)
        Next

        ' The buffer is reused here, so the eight characters must already be copied into LeeRutDos
        ' before this line.
        DigitoVerifica = DigitoVerificador(Digito(1), Digito(2), Digito(3), Digito(4), Digito(5), Digito(6), Digito(7), Digito(8), Digito(9), Digito(10), Digito(11))
        LeeRutDos = LeeRutDos & DigitoVerifica

        picture.Clone()

    End Function

End Class
