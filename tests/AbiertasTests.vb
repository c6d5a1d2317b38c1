Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Tests open-ended questions from stored settings through scanned sheets, scores and reviewer
''' comments. Each test gets its own database and test object from CorreccionTests.Preparar. The
''' first test goes from settings, to annulling, to saving sheets and scores, to reading them back,
''' to re-scoring. It depends on that order, because rows saved by one step are read by the next.
''' Dialogos.Cerrar runs a block and returns the messages it showed, so an empty result means no
''' error dialog came up.
''' </summary>
Public Class AbiertasTests

    <Fact>
    Public Sub PreguntasAbiertasHojasEscaneadasYPuntajes()
        Dim pr As Estructuras.Prueba
        Dim rutacn = CorreccionTests.Preparar("t_i8_abiertas", pr)
        Assert.Equal({New Byte() {7, 8}}, pr.getRTF(rutacn))
        Assert.Equal({2}, pr.getMax(rutacn))
        Assert.Equal({0.5D}, pr.getSal(rutacn))
        Dim info = pr.loadInfoAbtas(rutacn)
        ' The loaded table is edited and reused. Its row keeps PMax 3 when Anulada is later set
        ' back to False.
        info.Rows(0)("PMax") = 3
        info.Rows(0)("Anulada") = True
        pr.updateAbtas(rutacn, info)
        ' An annulled question leaves the list without nulls and scores nothing.
        Assert.Empty(pr.loadInfoAbtas(rutacn, False).Rows)
        ' The row holds question number 4, the new maximum 3.00 and the annulled flag, which shows
        ' that updateAbtas wrote both edited columns.
        Assert.Equal("4 3.00 True", String.Join(" ", pr.PtjeAbtas(rutacn).Rows(0).ItemArray))
        ' Annulling is undone before correcting, so the question counts again for the scores saved
        ' below.
        info.Rows(0)("Anulada") = False
        pr.updateAbtas(rutacn, info)

        CorreccionTests.Corregir(rutacn, pr, "111111111", "acdx", #3/10/2024#)
        Dim carpeta = Path.Combine(Path.GetTempPath(), "t_i8_hojas")
        Directory.CreateDirectory(carpeta)
        ' These 300 bytes cycle 0 to 6 and are not a valid PNG. The round trip below compares them
        ' byte for byte, which only works if the sheet is stored without being decoded.
        Dim imagen As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 7)).ToArray()
        File.WriteAllBytes(Path.Combine(carpeta, "ana.png"), imagen)
        Dim img As New DataTable
        img.Columns.Add("Rut")
        img.Columns.Add("Nombre")
        img.Columns.Add("Hojas")
        img.Rows.Add("11111111-1", "Ana", Path.Combine(carpeta, "ana.png"))
        Dim puntajes As New DataTable
        puntajes.Columns.Add("Rut")
        ' The score column is named after question number 4, the same number PtjeAbtas reports.
        ' Total holds the sum, which here equals the single score.
        puntajes.Columns.Add("4", GetType(Decimal))
        puntajes.Columns.Add("Total", GetType(Decimal))
        puntajes.Rows.Add("11111111-1", 1.5D, 1.5D)
        ' Without the student table nothing is saved: the error is shown once and the job returns.
        Assert.Single(Dialogos.Cerrar(Sub() pr.guardarAbiertas(rutacn.Replace("t_i8_abiertas", "t_i8_sin_base"), img, puntajes, carpeta)))
        Assert.Empty(Dialogos.Cerrar(Sub() pr.guardarAbiertas(rutacn, img, puntajes, carpeta)))

        ' The sheet comes back Deflate-compressed with its extension.
        Dim scan = pr.getScans(rutacn, "11111111-1")
        Assert.Equal(".png", scan(0)("Ext"))
        Using leido As New MemoryStream, z As New DeflateStream(New MemoryStream(CType(scan(0)("Hoja"), Byte())), CompressionMode.Decompress)
            z.CopyTo(leido)
            Assert.Equal(imagen, leido.ToArray())
        End Using
        ' The stored score is read back per student and question and matches the 1.5 in the
        ' puntajes table.
        Assert.Equal(1.5D, pr.getPtjeAbtas(rutacn, "11111111-1", 4))
        Assert.Equal(1.5D, pr.PtjeAbtas(rutacn, 1))
        Assert.Equal("4 1.50", String.Join(" ", pr.PtjeAbtasTodas(rutacn, 1).Rows(0).ItemArray))

        ' A new score replaces the old one and the sheet is scored again.
        puntajes.Rows(0)("4") = 2D
        ' The same table now carries 2 instead of 1.5. After the update, PAb in ResultadosCurr
        ' follows the new score.
        Assert.Empty(Dialogos.Cerrar(Sub() pr.updateAbiertas(rutacn, puntajes, 4D, 5.5D)))
        Assert.Equal("5.00 2.00 2.00", String.Join(" ", BaseDatos.Tabla(rutacn, "SELECT B, M, PAb FROM ResultadosCurr").Rows(0).ItemArray))
        ' A count of one row shows the score was replaced, not appended.
        Assert.Equal(1L, CLng(BaseDatos.Valor(rutacn, "SELECT COUNT(*) FROM CorrAbtasCurr")))
    End Sub

    <Fact>
    Public Sub HojasYComentariosDeLosRevisores()
        Dim pr As Estructuras.Prueba
        Dim rutacn = CorreccionTests.Preparar("t_i8_comentarios", pr)
        ' The sheet is inserted directly as the hex bytes 01 02, so loadHojas is tested without
        ' guardarAbiertas. Student 2 has no sheet, so that query comes back empty.
        BaseDatos.Ejecutar(rutacn, "INSERT INTO HojasAbtasCurr(IdAlumno, IdPrueba, Hoja, Ext) VALUES (1, " & pr.Id & ", x'0102', '.jpg')")
        Dim hojas = pr.loadHojas(rutacn, 1)
        Assert.Equal(New Byte() {1, 2}, hojas(0)("Hoja"))
        Assert.Equal(".jpg", hojas(0)("Ext"))
        Assert.Empty(pr.loadHojas(rutacn, 2).Rows)

        ' Without data only the layout comes back, ready for the reviewer's marks.
        Dim com = pr.loadComentarios(rutacn, False)
        Assert.Empty(com.Rows)
        ' Values follow the column order of the layout just loaded. The sixth value (30, then 5)
        ' is the one read back as XFin.
        com.Rows.Add("11111111-1", 1, "Revisar", 10, 20, 30, 40, 1, 1)
        com.Rows.Add("22222222-2", 1, "Bien", 0, 0, 5, 5, 1, 2)
        pr.guardarComentarios(rutacn, com)
        ' Ruts come back without the hyphen. The strings are sorted so the check does not depend
        ' on row order.
        Dim vistos = Function() pr.loadComentarios(rutacn, True).AsEnumerable.Select(Function(f) f("Rut") & " " & f("Comentario") & " " & f("XFin")).OrderBy(Function(t) t)
        Assert.Equal({"111111111 Revisar 30", "222222222 Bien 5"}, vistos())

        ' An update replaces only the comments of the students listed.
        com.Rows.Clear()
        com.Rows.Add("11111111-1", 2, "Corregido", 1, 1, 2, 2, 1, 1)
        Dim ruts As New DataTable
        ruts.Columns.Add("Rut")
        ruts.Rows.Add("11111111-1")
        ' Only Ana's rut is listed, so Eva's comment survives while Ana's old one is gone rather
        ' than kept beside the new one.
        pr.updateComentarios(rutacn, com, ruts)
        Assert.Equal({"111111111 Corregido 2", "222222222 Bien 5"}, vistos())
    End Sub
End Class
