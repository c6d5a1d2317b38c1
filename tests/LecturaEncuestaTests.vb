Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Public Class LecturaEncuestaTests
    ' 200 dpi sheet: top marks 669 px apart give KAjuste = 669·2.54/1700.
    Private Shared ReadOnly Kx As Double = 78.74015748 * 669 * 2.54 / 1700

    ''' <summary>
    ''' A survey sheet: top marks, one mark per group digit (tops 140, 179...) with its digit filled,
    ''' answer marks from y = 330 every 39 px (blocks of 40 side by side, maxOp options wide), each
    ''' answer letter filled ("o" blank). dy moves everything down; group number corrido is moved
    ''' 10 px right (the top-left mark widens with it: the reader takes its edge from that band).
    ''' </summary>
    Private Shared Function Hoja(grupos As String, resp As String, marcas As Integer, maxOp As Integer,
                                 Optional dy As Integer = 0, Optional corrido As Integer = 0, Optional gris As Integer = -1, Optional tono As Integer = 150) As Bitmap
        Dim bmp As New Bitmap(1700, 2600, PixelFormat.Format24bppRgb)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            Dim punto = Sub(x As Double, y As Integer, b As Brush) g.FillEllipse(b, CSng(x - 8), y - 8, 16, 16)
            If grupos IsNot Nothing Then
                Dim dx = If(corrido > 0, 10, 0)
                g.FillRectangle(Brushes.Black, 40, 60 + dy, 40 + dx, 25)
                g.FillRectangle(Brushes.Black, 710 + dx, 60 + dy, 40, 25)
            End If
            For i = 0 To If(grupos, "").Length - 1
                Dim x = 79 + If(i + 1 = corrido, 10, 0), top = 140 + 39 * i + dy
                g.FillRectangle(Brushes.Black, x - 29, top, 30, 16)
                punto(x + (1.25 + 0.5 * Val(grupos(i))) * Kx, top + 8, Brushes.Black)
                If gris >= 0 Then punto(x + (1.25 + 0.5 * gris) * Kx, top + 8, New SolidBrush(Color.FromArgb(tono, tono, tono)))
            Next
            For q = 0 To marcas - 1
                g.FillRectangle(Brushes.Black, 50, 330 + 39 * q + dy, 30, 16)
            Next
            For q = 0 To resp.Length - 1
                If resp(q) <> "o"c Then punto(79 + (1.25 + 0.5 * (AscW(resp(q)) - 97) + (0.5 * (maxOp - 1) + 1) * (q \ 40)) * Kx, 330 + 39 * (q Mod 40) + 8 + dy, Brushes.Black)
            Next
        End Using
        ' A drawn-on bitmap must be reloaded before the reader may rotate it (libgdiplus).
        Dim ms As New MemoryStream
        bmp.Save(ms, ImageFormat.Png)
        Return New Bitmap(ms)
    End Function

    Private Shared Function Opciones(ParamArray n As Integer()) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Opciones", GetType(Integer))
        For Each o In n
            dt.Rows.Add(o)
        Next
        Return dt
    End Function

    <Fact>
    Public Sub LeeHojaDeEncuestaYGuardaPorGrupo()
        Dim rutacn = BaseDatos.Nueva("t_i12_lectura")
        ConexionDB2.addTipo(rutacn, "Frecuencia", {"Nunca", "A veces", "Siempre", "", "", "", "", "", "", ""}, 3)
        ConexionDB2.addTipo(rutacn, "Acuerdo", {"1", "2", "3", "4", "5", "", "", "", "", ""}, 5)
        Dim tipos As New DataTable
        For Each c In {"Tema", "Tipo", "Preguntas", "Nombre"}
            tipos.Columns.Add(c)
        Next
        tipos.Rows.Add(1, 1, 2, "T1")
        tipos.Rows.Add(2, 2, 3, "T2")
        ConexionDB.addEncuesta(rutacn, "Clima", 2, 5, Today, tipos, 1, Nothing)
        Dim enc As New Estructuras.Encuesta("Clima", 1, 2, 5)
        Dim l As Estructuras.LecturaDeHoja
        Assert.Empty(Dialogos.Cerrar(Sub() l = LecturaEncuesta.EscanearHojaEnc(Hoja("471", "cbeao", 5, 5), 0, 20, 0, 0, 5, 1, enc.getDistribucion(rutacn), True)))
        Assert.False(l.IndicaError)
        Assert.Equal(("471", "cbeao"), (l.RutEnHoj, l.RespLeida))
        ConexionDB2.addResp(rutacn, l.RespLeida, enc, Today, CInt(l.RutEnHoj))
        Assert.Equal({"cbeao", "471"}, enc.getRespuestasMasGrupo(rutacn).Rows(0).ItemArray.Where(Function(v) Not TypeOf v Is Date).Select(Function(v) v.ToString()))
        ' A personalised sheet of one question: its first and last marks are the same.
        Assert.Empty(Dialogos.Cerrar(Sub() l = LecturaEncuesta.EscanearHojaEnc(Hoja("471", "c", 1, 3), 0, 20, 0, 0, 1, 1, Opciones(3), True)))
        Assert.Equal(("471", "c", False), (l.RutEnHoj, l.RespLeida, l.IndicaError))
    End Sub

    <Fact>
    Public Sub HojaCorridaConGrupoDesplazadoYDosBloques()
        ' Lower on the glass, the last group's mark 10 px right of the one above, 42 questions: 41-42 in the second block.
        Dim resp = New String("a"c, 38) & "dbca"
        For Each g In {2, 3}
            Dim l As Estructuras.LecturaDeHoja
            Assert.Empty(Dialogos.Cerrar(Sub() l = LecturaEncuesta.EscanearHojaEnc(Hoja("581".Substring(0, g), resp, 40, 4, dy:=140, corrido:=g), 0, 20, 0, 0, 42, 1, Opciones(Enumerable.Repeat(4, 42).ToArray()), False)))
            Assert.Equal(("581".Substring(0, g), resp), (l.RutEnHoj, l.RespLeida))
        Next
    End Sub

    <Fact>
    Public Sub GrupoNueveJuntoAUnBorradoYHojaSinMarcas()
        ' Each digit black next to an erased (grey) 3: the counts tie and the tone decides.
        Dim l As Estructuras.LecturaDeHoja
        Dialogos.Cerrar(Sub() l = LecturaEncuesta.EscanearHojaEnc(Hoja("929", "ab", 2, 2, gris:=3), 0, 20, 0, 0, 2, 1, Opciones(2, 2), True))
        Assert.Equal(("929", "ab", False), (l.RutEnHoj, l.RespLeida, l.IndicaError))
        ' Two equally black digits: the counts and the tones tie, so each group reads X, and a group of all X is 0.
        Dialogos.Cerrar(Sub() l = LecturaEncuesta.EscanearHojaEnc(Hoja("92", "ab", 2, 2, gris:=3, tono:=0), 0, 20, 0, 0, 2, 1, Opciones(2, 2), True))
        Assert.Equal("0", l.RutEnHoj)
        Dialogos.Cerrar(Sub() l = LecturaEncuesta.EscanearHojaEnc(Hoja(Nothing, "", 0, 2), 0, 20, 0, 0, 2, 1, Opciones(2, 2), True))
        Assert.Equal(("Hoja no leida correctamente 033", "", True), (l.RutEnHoj, l.RespLeida, l.IndicaError))
    End Sub
End Class
