Imports System.Drawing
Imports System.IO
Imports System.Reflection

''' <summary>
''' Draws answer sheets with Hoja, reads them back through the Lectura scanners and checks the RUT,
''' form and answer strings, or the error text a bad sheet yields. Each sheet is built in a fixed
''' order: New draws the marks, RUT and form; Filas sets the row tops; Contestar places bubbles on
''' those tops; Imagen returns a reloaded bitmap. On an error the reader puts its message in
''' RutEnHoj, so several asserts show that field. One test writes PNG pages to a temp folder and
''' points the scanner at it through an environment variable; another clears a private static field
''' of Lectura by reflection, so later reads in the same process see that value.
''' </summary>
Public Class LecturaTests
    ''' <summary>
    ''' Eight option offsets, 0.5 Kx units apart from 1.25, measured right of the row mark edge.
    ''' </summary>
    Private Shared ReadOnly Ocho As Double() = {1.25, 1.75, 2.25, 2.75, 3.25, 3.75, 4.25, 4.75}

    <Fact>
    Public Sub EscanearHojaLeeCadaTipo()
        ' Type, rows, pitch, blocks of 5, column step, option offsets, answers (with a blank and a double), form.
        Dim casos = {
            (0, 30, 39, True, 1.5, New Double() {1.25, 1.75}, "abmoabbaabbaababbabaabbaabbaabbab", 2),
            (1, 15, 87, False, 10.0, New Double() {1.4, 3.2, 5.0, 6.8}, "abcdmoabcdabcdadcbab", 1),
            (2, 25, 63, False, 6.0, New Double() {1, 2.2, 3.4, 4.6}, "abcdmoabcdabcdabcdabcdabcddcba", 3),
            (3, 35, 39, True, 4.5, Ocho, "abcdefghmoabcdefghabcdefghabcdefghabcdefgh", 1),
            (4, 35, 39, True, 4.5, New Double() {1.25, 1.75, 2.25, 2.75, 3.25, 3.75, 4.25, 4.75, 5.25, 5.75}, "abcdefghijm", 4)}
        ' Each case draws the sheet 20 px lower per type step and wraps answers by its row count.
        ' For example, type 0 puts 33 answers on 30 rows, so questions 31-33 land in column 1, 1.5
        ' units right; type 1 puts 20 answers on 15 rows, so questions 16-20 sit 10 units right.
        For Each c In casos
            ' Contestar gets the same row count as Filas, so q Mod rows picks the row and q \ rows
            ' the column; type 2 fills boxes instead of bubbles.
            Dim hoja = New Hoja("12345678k", c.Item8, 20 * c.Item1).Filas(c.Item2, c.Item3, c.Item4).Contestar(c.Item7, c.Item2, c.Item5, c.Item6, cuadro:=c.Item1 = 2).Imagen()
            ' The fifth argument is the case's type and the sixth the number of answers drawn.
            Dim r = Lectura.EscanearHoja(hoja, 0, 20, 0, c.Item1, c.Item7.Length, 4)
            Assert.False(r.IndicaError, c.Item1 & ": " & r.RutEnHoj)
            Assert.Equal("12345678k", r.RutEnHoj)
            Assert.Equal(c.Item8, r.FormaEnHoj)
            Assert.Equal(c.Item7, r.RespLeida)
        Next
    End Sub

    <Fact>
    Public Sub EscanearHojaEPPSLee225Items()
        ' 225 answers cycling "abbaoabm", so single, blank ("o") and double ("m") marks all recur.
        Dim resp = String.Concat(Enumerable.Range(0, 225).Select(Function(q) "abbaoabm"(q Mod 8)))
        ' The leading space leaves the first RUT column empty, and the expected RUT has eight
        ' characters without it; 225 answers over 30 rows fill columns 0 to 7, each 1.5 units
        ' right of the last.
        Dim hoja = New Hoja(" 9876543k").Filas(30, 39, True).Contestar(resp, 30, 1.5, {1.25, 1.75}).Imagen()
        Dim r = Lectura.EscanearHojaEPPS(hoja, 0, 20, 0, 0, 225, 1)
        Assert.False(r.IndicaError, r.RutEnHoj)
        Assert.Equal("9876543k", r.RutEnHoj)
        Assert.Equal(resp, r.RespLeida)
    End Sub

    <Fact>
    Public Sub EscanearHojaTPLeeDosColumnas()
        ' Moved 60 px down: the first answer mark is searched from below the last RUT mark.
        Dim izq = String.Concat(Enumerable.Range(0, 41).Select(Function(q) "abcdeom"(q Mod 7)))
        ' The right column's pattern differs from the left's, so a swapped or mirrored read would
        ' not match.
        Dim der = String.Concat(Enumerable.Range(0, 41).Select(Function(q) "edcbamo"(q Mod 7)))
        ' The second Filas clears and redraws the same tops, which both Contestar calls use; paso
        ' is 0 because 41 answers on 41 rows never wrap. The right column's offsets are negative
        ' from 1559, the right edge of marks drawn at 1530 and 30 px wide.
        Dim hoja = Function(grados As Single) New Hoja("10203040" & "5", dy:=60).Filas(41, 39, x:=1530).Filas(41, 39) _
            .Contestar(izq, 41, 0, {1.25, 1.75, 2.25, 2.75, 3.25}) _
            .Contestar(der, 41, 0, {-3.25, -2.75, -2.25, -1.75, -1.25}, 1559).Imagen(grados)
        ' The left column is read first, then the right.
        Dim r = Lectura.EscanearHojaTP(hoja(0), 0, 20, 0)
        Assert.False(r.IndicaError, r.RutEnHoj)
        Assert.Equal("102030405", r.RutEnHoj)
        Assert.Equal(izq & der, r.RespLeida)
        ' Fed 2 degrees askew, either way: the bubbles are found along the tilt of their rows.
        Assert.Equal({izq & der, izq & der}, {Lectura.EscanearHojaTP(hoja(2), 0, 20, 0).RespLeida, Lectura.EscanearHojaTP(hoja(-2), 0, 20, 0).RespLeida})
    End Sub

    <Fact>
    Public Sub EscanearHojaTextoLeeRutYFormaEnLaPrimeraLectura()
        ' As the first read of a run: no answer-mark search has set FactorHoja yet.
        GetType(Lectura).GetField("FactorHoja", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, 0.0F)
        ' No answer rows are drawn: the sheet carries only the top marks, RUT and form 2.
        Dim r = Lectura.EscanearHojaTexto(New Hoja("11222333k", 2).Imagen(), 0, 20, 0, 3, 10, 3)
        Assert.False(r.IndicaError, r.RutEnHoj)
        Assert.Equal("11222333k", r.RutEnHoj)
        Assert.Equal(2, r.FormaEnHoj)
        ' For this sheet the reader returns a fixed text in place of answers.
        Assert.Equal("Hoja de preguntas abiertas", r.RespLeida)
    End Sub

    <Fact>
    Public Sub ScannerEscaneaLaFuenteYLasPaginasSeLeen()
        ' The root is removed first so pages left by an earlier run are not picked up.
        Dim raiz = Path.Combine(Path.GetTempPath(), "t_i13_twain")
        If Directory.Exists(raiz) Then Directory.Delete(raiz, True)
        ' The one subfolder is the source that selScanner reports back as a full path.
        Dim fuente = Directory.CreateDirectory(Path.Combine(raiz, "Escaner1")).FullName
        For Each p In {"12345678k abcde", "87654321k edcba"}
            ' Each spec is a RUT, a space, then five answers; the file takes the RUT's first digit
            ' as its name. Filas draws 5 rows while Contestar wraps at 35, which never applies to
            ' five answers.
            Call New Hoja(p.Substring(0, 9)).Filas(5, 39).Contestar(p.Substring(10), 35, 0, Ocho).Imagen().Save(Path.Combine(fuente, p(0) & ".png"))
        Next
        ' The scanner looks for its sources under the folder this variable names.
        Environment.SetEnvironmentVariable("TALNEVIO_TWAIN", raiz)
        Dim info As String = ""
        Scanner.selScanner(info)
        Assert.Equal(fuente, info)
        Dim paginas = Scanner.Scan(info)
        Assert.Equal(2, paginas.Count)
        Dim leidas = paginas.Select(Function(p) Lectura.EscanearHoja(New Bitmap(p), 0, 20, 0, 3, 5, 1)).ToList()
        ' Pages come back as .jpg files even though the sources are PNG.
        Assert.True(paginas.All(Function(p) p.EndsWith(".jpg") AndAlso File.Exists(p)))
        Assert.Equal({"12345678k", "87654321k"}, leidas.Select(Function(l) l.RutEnHoj))
        Assert.Equal({"abcde", "edcba"}, leidas.Select(Function(l) l.RespLeida))
        Assert.Equal(2, TwainOperations.ScanImage(".png", True, info).Count)
        ' A folder that does not exist yields no pages rather than an exception.
        Assert.Empty(Scanner.Scan(Path.Combine(raiz, "NoExiste")))
        ' The JPEG pages live in their own folder, removed apart from the source root.
        Directory.Delete(Path.GetDirectoryName(paginas(0)), True)
        Directory.Delete(raiz, True)
    End Sub

    <Fact>
    Public Sub HojaSinMarcaSuperiorEsError()
        ' Without the two top marks the reader stops before the RUT with a fixed error text.
        Dim r = Lectura.EscanearHoja(New Hoja("12345678k", superior:=False).Filas(5, 39).Imagen(), 0, 20, 0, 3, 5, 1)
        Assert.True(r.IndicaError)
        Assert.Equal("Error en marcas superiores", r.RutEnHoj)
    End Sub

    <Fact>
    Public Sub FormaSinMarcarOMayorQueCantFormEsError()
        ' No form bubble is drawn here while the last argument allows two forms, so the form is
        ' reported unread; below, form 3 exceeds that limit and is rejected.
        Dim r = Lectura.EscanearHoja(New Hoja("12345678k").Filas(5, 39).Imagen(), 0, 20, 0, 3, 5, 2)
        Assert.True(r.IndicaError)
        Assert.Equal("Forma no leída", r.RutEnHoj)
        r = Lectura.EscanearHoja(New Hoja("12345678k", 3).Filas(5, 39).Imagen(), 0, 20, 0, 3, 5, 2)
        Assert.True(r.IndicaError)
        Assert.Equal("Forma inválida", r.RutEnHoj)
    End Sub

    <Fact>
    Public Sub HojaInvertidaDeUnaPreguntaSeLee()
        ' Imagen returns a bitmap reloaded from PNG, which RotateFlip may turn.
        Dim hoja = New Hoja("12345678k", 2).Filas(1, 39).Contestar("c", 35, 0, Ocho).Imagen()
        hoja.RotateFlip(RotateFlipType.Rotate180FlipNone)
        Dim r = Lectura.EscanearHoja(hoja, 0, 20, 0, 3, 1, 2)
        Assert.False(r.IndicaError, r.RutEnHoj)
        Assert.Equal("12345678k", r.RutEnHoj)
        Assert.Equal(2, r.FormaEnHoj)
        Assert.Equal("c", r.RespLeida)
    End Sub
End Class
