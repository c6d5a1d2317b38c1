' Locates the printed registration marks on a scanned answer-sheet bitmap so that later readers
' can find the Rut, form and answer bubbles. MarcasInicio200 finds two top marks, which fix the
' vertical origin and the scale factor KAjuste. MarcasRut200 then follows a chain of 11 Rut marks
' downward from them, and MarcasAlter200TP follows two columns of 41 alternative marks below the
' last Rut mark. Each stage writes into shared fields that the next stage reads, so they must run
' in that order. The public Escanear* functions reset the error flags, run the stages and stop at
' the first one that sets DetectaError, copying ErrorInicio into RutEnHoj with IndicaError set;
' otherwise they read the form, Rut and answers.
Partial Public Class Lectura
    Private Const BlancoMult As String = ""
    Private Shared ContestaMult As String
    ''' <summary>
    ''' Written only by EscanearHojaTP, which stores the trimmed Rut it just read.
    ''' </summary>
    Private Shared RutAlunmoHoja200 As String
    Private Shared FormaAlunmoHoja200 As String
    Private Shared StringError200 As String
    'Color de fondo, debe concordar con el que esta al impresor de cheques.
    Private Const Blanco As Integer = 220
    Private Const AnchoLinea As Integer = 8
    Private Const AltoLinea As Integer = 6
    ' pixel referido a la imagen de la hoja en la imagen procesada
    ' esta es la base del sistema de coordenadas. Las medidas de las alternativas y del rut estan referidas a el
    ' que corresponden a las intersecciones de una linea vertical y horizontal de los 2 rectangulos que estan
    ' en la base de la hoja
    Private Shared OrigenX As Integer
    Private Shared OrigenY As Integer

    'variables que indican la posicion de la hoja  en el mundo real(al momento de ser leida)
    'y en relacion a la hoja ideal
    Private Shared Derecha1 As Integer
    ''' <summary>
    ''' X of the second top mark, searched from 760 px right of Derecha1; the gap Derecha2 -
    ''' Derecha1 is the scale reference for the whole sheet.
    ''' </summary>
    Private Shared Derecha2 As Integer
    Private Shared Izquerda1 As Integer
    Private Shared Izquerda2 As Integer
    Private Shared Superior1 As Integer
    Private Shared Superior2 As Integer
    Private Shared Provi As Single
    ''' <summary>
    ''' Pixels-per-unit correction derived from the top-mark gap; every layout offset below (70, 20,
    ''' 50, 60) is multiplied by it, so a sheet scanned larger or smaller still lands on its marks.
    ''' </summary>
    Private Shared KAjuste As Single
    Private Shared Kx As Single
    Private Shared FactorHoja As Single
    Private Shared InclinacionY As Single
    Private Shared TipoHoja As Integer
    ''' <summary>
    ''' Error channel shared by every stage: a stage sets DetectaError and writes or appends a
    ''' message to ErrorInicio, and the caller checks the flag after each call. As Shared fields,
    ''' they describe only the most recent scan.
    ''' </summary>
    Private Shared DetectaError As Boolean
    Private Shared ErrorInicio As String
    Private Shared alfa As Integer
    Private Shared InfoDeEscaneo As Estructuras.LecturaDeHoja
    ''' <summary>
    ''' Vertical gap, scaled by KAjuste, from the last Rut mark to the first alternative mark in
    ''' MarcasAlter200TP.
    ''' </summary>
    Private Const InicioRut As Integer = 70
    Private Const InicioAlter As Integer = 630
    ''' <summary>
    ''' Index 0 is a seed taken from the top mark; indexes 1 to 11 hold the located Rut marks, each
    ''' found relative to the previous one.
    ''' </summary>
    Private Shared MarcaRutX(11) As Integer
    Private Shared MarcaRutY(11) As Integer
    ''' <summary>
    ''' Indexes 1 to 41 are used, one per alternative mark; the "2" arrays hold the second column,
    ''' found about 1500 px to the right.
    ''' </summary>
    Private Shared MarcaAlternativasX(41) As Integer
    Private Shared MarcaAlternativasY(41) As Integer
    Private Shared MarcaAlternativas2X(41) As Integer
    Private Shared MarcaAlternativas2Y(41) As Integer
    Private Shared ColorMarcaForma(4) As Integer
    Private Shared ColorMarca(230, 40) As Integer
    Private Shared TonoMarca(230, 40) As Integer
    Private Shared ColorMarcaRut(9, 7) As Integer
    Private Shared Dv(11) As Integer

    ''' <summary>
    ''' Runs the three mark stages, then reads the Rut and answers. FormaEnHoj keeps its initial
    ''' value of 1 because no form reader is called here.
    ''' </summary>
    Public Shared Function EscanearHojaTP(ByVal picture As Bitmap, XIni As Integer, YIni As Integer, HIni As Integer) As Estructuras.LecturaDeHoja
        EscanearHojaTP.IndicaError = False
        EscanearHojaTP.RutEnHoj = ""
        EscanearHojaTP.FormaEnHoj = 1
        EscanearHojaTP.RespLeida = ""
        DetectaError = False
        StringError200 = ""
        MarcasInicio200(picture, XIni, YIni, HIni)
        If DetectaError = True Then
            EscanearHojaTP.RutEnHoj = ErrorInicio
            EscanearHojaTP.IndicaError = True
            Exit Function
        End If
        MarcasRut200(picture)
        If DetectaError = True Then
            EscanearHojaTP.RutEnHoj = ErrorInicio
            EscanearHojaTP.IndicaError = True
            Exit Function
        End If
        MarcasAlter200TP(picture)
        If DetectaError = True Then
            EscanearHojaTP.RutEnHoj = ErrorInicio
            EscanearHojaTP.IndicaError = True
            Exit Function
        End If
        If EscanearHojaTP.FormaEnHoj = 5 Then
            EscanearHojaTP.RutEnHoj = "Forma inválida"
            EscanearHojaTP.IndicaError = True
            Exit Function
        End If

        If EscanearHojaTP.FormaEnHoj = 0 Then
            EscanearHojaTP.RutEnHoj = "Forma no leída"
            EscanearHojaTP.IndicaError = True
            Exit Function
        End If
        EscanearHojaTP.RutEnHoj = Trim(LeeRutDos(picture))
        RutAlunmoHoja200 = Trim(LeeRutDos(picture))
        EscanearHojaTP.RespLeida = CorreccionAlternativas200TP(picture)
    End Function

    ''' <summary>
    ''' Same pipeline as EscanearHojaTP, but MarcasAlter200 receives the sheet type and question
    ''' count, and the form is read with LeerFormaTres before the Rut and answers.
    ''' </summary>
    Public Shared Function EscanearHoja(ByVal picture As Bitmap, XIni As Integer, YIni As Integer, HIni As Integer, TipoHoja As Integer, CantPreg As Integer, CantForm As Integer) As Estructuras.LecturaDeHoja
        EscanearHoja.IndicaError = False
        EscanearHoja.RutEnHoj = ""
        EscanearHoja.FormaEnHoj = 1
        EscanearHoja.RespLeida = ""
        DetectaError = False
        StringError200 = ""
        MarcasInicio200(picture, XIni, YIni, HIni)
        If DetectaError = True Then
            EscanearHoja.RutEnHoj = ErrorInicio
            EscanearHoja.IndicaError = True
            Exit Function
        End If
        MarcasRut200(picture)
        If DetectaError = True Then
            EscanearHoja.RutEnHoj = ErrorInicio
            EscanearHoja.IndicaError = True
            Exit Function
        End If
        MarcasAlter200(picture, TipoHoja, CantPreg)
        If DetectaError = True Then
            EscanearHoja.RutEnHoj = ErrorInicio
            EscanearHoja.IndicaError = True
            Exit Function
        End If
        ' LeerFormaTres result 5 is reported as an invalid form and 0 as an unread form; any other
        ' value lets reading continue.
        EscanearHoja.FormaEnHoj = LeerFormaTres(CantForm, picture)
        If EscanearHoja.FormaEnHoj = 5 Then
            EscanearHoja.RutEnHoj = "Forma inválida"
            EscanearHoja.IndicaError = True
            Exit Function
        End If
        If EscanearHoja.FormaEnHoj = 0 Then
            EscanearHoja.RutEnHoj = "Forma no leída"
            EscanearHoja.IndicaError = True
            Exit Function
        End If
        EscanearHoja.RutEnHoj = Trim(LeeRutDos(picture))
        EscanearHoja.RespLeida = CorrecioneS200(picture, CantPreg, TipoHoja)
    End Function
    ''' <summary>
    ''' Differs from EscanearHoja in two ways: the mark search always uses 60 questions whatever
    ''' CantPreg is, and answers are graded by CorrecioneS200EPPS with the caller's CantPreg.
    ''' </summary>
    Public Shared Function EscanearHojaEPPS(ByVal picture As Bitmap, XIni As Integer, YIni As Integer, HIni As Integer, TipoHoja As Integer, CantPreg As Integer, CantForm As Integer) As Estructuras.LecturaDeHoja
        EscanearHojaEPPS.IndicaError = False
        EscanearHojaEPPS.RutEnHoj = ""
        EscanearHojaEPPS.FormaEnHoj = 1
        EscanearHojaEPPS.RespLeida = ""
        DetectaError = False
        StringError200 = ""
        MarcasInicio200(picture, XIni, YIni, HIni)
        If DetectaError = True Then
            EscanearHojaEPPS.RutEnHoj = ErrorInicio
            EscanearHojaEPPS.IndicaError = True
            Exit Function
        End If
        MarcasRut200(picture)
        If DetectaError = True Then
            EscanearHojaEPPS.RutEnHoj = ErrorInicio
            EscanearHojaEPPS.IndicaError = True
            Exit Function
        End If
        MarcasAlter200(picture, TipoHoja, 60)
        If DetectaError = True Then
            EscanearHojaEPPS.RutEnHoj = ErrorInicio
            EscanearHojaEPPS.IndicaError = True
            Exit Function
        End If
        EscanearHojaEPPS.FormaEnHoj = LeerFormaTres(CantForm, picture)
        If EscanearHojaEPPS.FormaEnHoj = 5 Then
            EscanearHojaEPPS.RutEnHoj = "Forma inválida"
            EscanearHojaEPPS.IndicaError = True
            Exit Function
        End If
        If EscanearHojaEPPS.FormaEnHoj = 0 Then
            EscanearHojaEPPS.RutEnHoj = "Forma no leída"
            EscanearHojaEPPS.IndicaError = True
            Exit Function
        End If
        EscanearHojaEPPS.RutEnHoj = Trim(LeeRutDos(picture))
        EscanearHojaEPPS.RespLeida = CorrecioneS200EPPS(picture, CantPreg, TipoHoja)
    End Function

    ''' <summary>
    ''' Skips the alternative marks entirely; only the top marks, Rut marks, form and Rut are read,
    ''' and RespLeida is a fixed text.
    ''' </summary>
    Public Shared Function EscanearHojaTexto(ByVal picture As Bitmap, XIni As Integer, YIni As Integer, HIni As Integer, TipoHoja As Integer, CantPreg As Integer, CantForm As Integer) As Estructuras.LecturaDeHoja
        EscanearHojaTexto.IndicaError = False
        EscanearHojaTexto.RutEnHoj = ""
        EscanearHojaTexto.FormaEnHoj = 1
        EscanearHojaTexto.RespLeida = ""
        DetectaError = False
        StringError200 = ""
        MarcasInicio200(picture, XIni, YIni, HIni)
        If DetectaError = True Then
            EscanearHojaTexto.RutEnHoj = ErrorInicio
            EscanearHojaTexto.IndicaError = True
            Exit Function
        End If
        MarcasRut200(picture)
        If DetectaError = True Then
            EscanearHojaTexto.RutEnHoj = ErrorInicio
            EscanearHojaTexto.IndicaError = True
            Exit Function
        End If
        EscanearHojaTexto.FormaEnHoj = LeerFormaTres(CantForm, picture)
        If EscanearHojaTexto.FormaEnHoj = 5 Then
            EscanearHojaTexto.RutEnHoj = "Forma inválida"
            EscanearHojaTexto.IndicaError = True
            Exit Function
        End If
        If EscanearHojaTexto.FormaEnHoj = 0 Then
            EscanearHojaTexto.RutEnHoj = "Forma no leída"
            EscanearHojaTexto.IndicaError = True
            Exit Function
        End If
        EscanearHojaTexto.RutEnHoj = Trim(LeeRutDos(picture))
        EscanearHojaTexto.RespLeida = "Hoja de preguntas abiertas"
    End Function

    ''' <summary>
    ''' Runs the three mark stages with no result structure and uses the shared TipoHoja field with
    ''' 30 questions. Any runtime error is turned into DetectaError with the message "overload".
    ''' </summary>
    Private Shared Sub MarcaS200(ByVal picture As Bitmap, XInicio As Integer, YInicio As Integer, HInicio As Integer)
        On Error GoTo error1
        DetectaError = False
        MarcasInicio200(picture, XInicio, YInicio, HInicio)
        If DetectaError = True Then Exit Sub
        MarcasRut200(picture)
        If DetectaError = True Then Exit Sub
        MarcasAlter200(picture, TipoHoja, 30)
        If DetectaError = True Then Exit Sub
        Exit Sub
error1:
        DetectaError = True
        ErrorInicio = "overload"
    End Sub

    ''' <summary>
    ''' Sets Derecha1, Derecha2, Superior1, OrigenY, KAjuste and Kx, which every later stage depends
    ''' on. Any runtime error is reported through DetectaError rather than thrown.
    ''' </summary>
    Private Shared Sub MarcasInicio200(ByVal picture As Bitmap, XInicio As Integer, YInicio As Integer, HInicio As Integer)
        On Error GoTo error1
        DetectaError = False

        ' A result of -1 means the first mark was not found. The bitmap is then turned 180 degrees
        ' in place and searched again, so the caller's Bitmap object stays rotated for all later
        ' stages.
        Derecha1 = EncontrarDerecha200Primera(picture, XInicio, YInicio, 320)
        If Derecha1 = -1 Then
            picture.RotateFlip(RotateFlipType.Rotate180FlipNone)
            DetectaError = False
            Derecha1 = EncontrarDerecha200Primera(picture, XInicio, YInicio, 320)
        End If
        Dim Inicio As Integer
        If Derecha1 > 30 Then Inicio = Derecha1 - 30 Else Inicio = 1
        Superior1 = EncontrarSuperior200(picture, Derecha1 + 5, YInicio, 30)
        Derecha2 = EncontrarDerecha200Inicial(picture, Derecha1 + 760, Superior1 - 20, 60)
        ' Fails if either search returned -1, or if both searches landed on the same column, which
        ' would give a zero scale.
        If (Derecha1 = Derecha2) Or (Derecha1 = -1) Or (Derecha2 = -1) Then
            DetectaError = True
            ErrorInicio = "Error en marcas superiores"
            Exit Sub
        End If
        ' Worked example: a top-mark gap of 760 px gives KAjuste = 760 * 2.54 / 1700 ≈ 1.1355 and
        ' Kx ≈ 78.74 * 1.1355 ≈ 89.4.
        KAjuste = (Derecha2 - Derecha1) * 2.54 / 1700
        Kx = 200 / 2.54
        Kx = Kx * KAjuste
        FactorHoja = 1
        ' Only the Y origin is set here; the X reference used by later stages is Derecha1 itself.
        OrigenY = Superior1
        PintarColorChico(picture, Derecha1, Superior1)
        PintarColorChico(picture, Derecha2, Superior1)
        Exit Sub
error1:
        DetectaError = True
        ErrorInicio = "Hoja no leida correctamente 033"
    End Sub

    ''' <summary>
    ''' Walks down the Rut mark column. Mark 1 is searched about 70*KAjuste below the origin. Each
    ''' following mark is searched at least round(20*KAjuste) below the previous one, near its X.
    ''' The chain stops at the first mark not found.
    ''' </summary>
    Private Shared Sub MarcasRut200(ByVal picture As Bitmap)
        Dim i As Integer
        Dim Distancia As Integer

        On Error GoTo error1
        ' The Single result is converted to Integer on assignment. With KAjuste ≈ 1.1355 this is
        ' OrigenY + 79.
        MarcaRutY(0) = OrigenY + 70 * KAjuste
        MarcaRutX(0) = Derecha1
        MarcaRutY(1) = EncontrarSuperior200(picture, Derecha1 - 4, OrigenY + Math.Round(70 * KAjuste), 20) + 8
        ' 8 is added to the search result, so a value of 7 means EncontrarSuperior200 returned -1.
        If MarcaRutY(1) = 7 Then
            DetectaError = True
            ErrorInicio = ErrorInicio & "  Rut y = 1"
            Exit Sub
        End If
        ' The X search starts 11 px above the adjusted Y (that is, 3 px above the raw top edge)
        ' and 4 px right of the previous X.
        MarcaRutX(1) = EncontrarDerecha200(picture, Derecha1 + 4, MarcaRutY(1) - 3 - 8, 15)
        If MarcaRutX(1) = -1 Then
            DetectaError = True
            ErrorInicio = ErrorInicio & "  Rut x = 1"
            Exit Sub
        End If
        For i = 2 To 11
            ' Each mark is found from the one before it, so any error in position carries down the
            ' chain; the X check below catches sideways drift.
            MarcaRutY(i) = EncontrarSuperior200(picture, MarcaRutX(i - 1) - 4, MarcaRutY(i - 1) + Math.Round(20 * KAjuste), 10) + 8
            If MarcaRutY(i) = 7 Then
                DetectaError = True
                ErrorInicio = ErrorInicio & "  Rut y = " & i
                Exit Sub
            End If
            MarcaRutX(i) = EncontrarDerecha200(picture, MarcaRutX(i - 1) + 4, MarcaRutY(i) - 3 - 8, 10)
            If MarcaRutX(i) = -1 Then
                DetectaError = True
                ErrorInicio = ErrorInicio & "  Rut x = " & i
                Exit Sub
            End If
        Next i

        ' Consecutive Rut marks must differ by at most 5 px in X. A larger jump means a search
        ' locked onto something other than the mark column.
        For i = 1 To 10
            Distancia = Math.Abs(MarcaRutX(i) - MarcaRutX(i + 1))
            PintarColorChico(picture, MarcaRutX(i), MarcaRutY(i))
            PintarColorChico(picture, MarcaRutX(i + 1), MarcaRutY(i + 1))
            If Math.Abs(MarcaRutX(i) - MarcaRutX(i + 1)) > 5 Then
                DetectaError = True
                ErrorInicio = "Falla en verificación marca Rut X " & i & " " & Distancia
                Exit Sub
            End If
        Next i
        Exit Sub
' The runtime error is shown in a message box; ErrorInicio is left as it was.
error1:
        DetectaError = True
        MsgBox(Err.Description, MsgBoxStyle.Critical, "error")
    End Sub

    ''' <summary>
    ''' Finds the 41 marks of the first alternative column, chained below the last Rut mark, then
    ''' the 41 marks of the second column. It then checks spacing and alignment in both columns and
    ''' computes the sheet tilt from the first column. It has no error handler, so a runtime error
    ''' reaches the caller.
    ''' </summary>
    Private Shared Sub MarcasAlter200TP(ByVal picture As Bitmap)
        Dim i As Integer
        Dim totMarcasAlter As Integer
        Dim Distancia As Integer
        Dim Hubicar As Integer

        totMarcasAlter = 41
        ' The first alternative mark is searched at least round(70*KAjuste) below the last Rut
        ' mark, starting from that mark's X.
        MarcaAlternativasY(1) = EncontrarSuperior200(picture, MarcaRutX(11) - 4, MarcaRutY(11) + Math.Round(InicioRut * KAjuste), 20) + 8
        MarcaAlternativasX(1) = EncontrarDerecha200(picture, MarcaRutX(11) + 4, MarcaAlternativasY(1) - 3 - 8, 15)
            For i = 2 To totMarcasAlter
                If Not MarcaAlternativasX(i - 1) = -1 And Not MarcaAlternativasY(i - 1) = -1 Then
                    MarcaAlternativasY(i) = EncontrarSuperior200(picture, MarcaAlternativasX(i - 1) - 4, MarcaAlternativasY(i - 1) + Math.Round(20 * KAjuste), 10) + 8
                Else
                    DetectaError = True
                    ErrorInicio = ErrorInicio + "  Alter y = " & i

                    Exit Sub
                End If
                ' Y must exceed 11 before searching for X. This rules out the not-found value 7
                ' (-1 + 8) and anything within 3 px of the image top.
                If Not MarcaAlternativasX(i - 1) = -1 And MarcaAlternativasY(i) > 11 Then
                    MarcaAlternativasX(i) = EncontrarDerecha200(picture, MarcaAlternativasX(i - 1) + 5, MarcaAlternativasY(i) - 10, 10)
                Else
                    DetectaError = True
                    ErrorInicio = ErrorInicio + "  Alter y = " & i

                    Exit Sub
                End If
        Next i

        ' The second column is seeded 1480 to 1500 px right of the first column's mark 1, starting
        ' round(60*KAjuste) above it. These offsets are not scaled by KAjuste.
        MarcaAlternativas2Y(1) = EncontrarSuperior200(picture, MarcaAlternativasX(1) - 4 + 1480, MarcaAlternativasY(1) - Math.Round(60 * KAjuste), 20) + 8
        MarcaAlternativas2X(1) = EncontrarDerecha200(picture, MarcaAlternativasX(1) + 1500, MarcaAlternativas2Y(1) - 3 - 8, 15)
        For i = 2 To totMarcasAlter
            If Not MarcaAlternativas2X(i - 1) = -1 And Not MarcaAlternativas2Y(i - 1) = -1 Then
                MarcaAlternativas2Y(i) = EncontrarSuperior200(picture, MarcaAlternativas2X(i - 1) - 4, MarcaAlternativas2Y(i - 1) + Math.Round(20 * KAjuste), 10) + 8
            Else
                DetectaError = True
                ErrorInicio = ErrorInicio + "  Alter y = " & i

                Exit Sub
            End If
            If Not MarcaAlternativas2X(i - 1) = -1 And MarcaAlternativas2Y(i) > 11 Then
                MarcaAlternativas2X(i) = EncontrarDerecha200(picture, MarcaAlternativas2X(i - 1) + 5, MarcaAlternativas2Y(i) - 10, 10)
            Else
                DetectaError = True
                ErrorInicio = ErrorInicio + "  Alter y = " & i

                Exit Sub
            End If
        Next i

        '*************Verificación Eje Y*************
        For i = 1 To totMarcasAlter - 1
            Hubicar = Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1))
            If Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1)) > Math.Round(50 * KAjuste) Or Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1)) < Math.Round(20 * KAjuste) Then
                DetectaError = True
                Hubicar = Math.Abs(MarcaAlternativasY(i) - MarcaAlternativasY(i + 1))
                ErrorInicio = "Falla en posicion marca alterY " & i & "  " & Hubicar
                Exit Sub
            End If
        Next i
        '*************Verificación Eje X*************
        For i = 1 To totMarcasAlter - 1
            If Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1)) > 8 Then
                DetectaError = True
                Distancia = Math.Abs(MarcaAlternativasX(i) - MarcaAlternativasX(i + 1))
                ErrorInicio = "Falla en posicion marca alterX delta x(" & i & ")= " & Distancia

                Exit Sub
            End If
        Next i

        '*************Verificación Eje Y*************
        For i = 1 To totMarcasAlter - 1
            Hubicar = Math.Abs(MarcaAlternativas2Y(i) - MarcaAlternativas2Y(i + 1))
            If Math.Abs(MarcaAlternativas2Y(i) - MarcaAlternativas2Y(i + 1)) > Math.Round(50 * KAjuste) Or Math.Abs(MarcaAlternativas2Y(i) - MarcaAlternativas2Y(i + 1)) < Math.Round(20 * KAjuste) Then
                DetectaError = True
                Hubicar = Math.Abs(MarcaAlternativas2Y(i) - MarcaAlternativas2Y(i + 1))
                ErrorInicio = "Falla en posicion marca alter2Y " & i & "  " & Hubicar

                Exit Sub
            End If
        Next i
        '*************Verificación Eje X*************
        For i = 1 To totMarcasAlter - 1
            If Math.Abs(MarcaAlternativas2X(i) - MarcaAlternativas2X(i + 1)) > 8 Then
                DetectaError = True
                Distancia = Math.Abs(MarcaAlternativas2X(i) - MarcaAlternativas2X(i + 1))
                ErrorInicio = "Falla en posicion marca alter2X delta x(" & i & ")= " & Distancia

                Exit Sub
            End If
        Next i
        ' Averaging five marks at each end reduces the effect of a single mark found a pixel or
        ' two off.
        Dim XIzq As Double
        Dim XDer As Double
        XIzq = 0
        For i = 1 To 5
            XIzq = XIzq + MarcaAlternativasX(i)
        Next i
        XIzq = XIzq / 5
        XDer = 0
        For i = 37 To 41
            XDer = XDer + MarcaAlternativasX(i)
        Next i
        XDer = XDer / 5
        InclinacionY = XDer - XIzq
        ' Tilt angle in radians: the X drift between the mean of marks 1–5 and the mean of marks
        ' 37–41, over the Y distance between their middle marks 3 and 39. A drift of 4 px over
        ' 600 px gives about 0.0067.
        InclinacionY = Math.Atan((XDer - XIzq) / (MarcaAlternativasY(39) - MarcaAlternativasY(3)))

        ' Resets the sheet factor to 1, the same value MarcasInicio200 sets.
        FactorHoja = 1
    End Sub

End Class
