Imports System.IO
Imports ClosedXML.Excel

''' <summary>CargaBase's Excel imports: each test writes the workbook it imports and reads back rows and notes.</summary>
Public Class CargaBaseTests
    ''' <summary>
    ''' Shared by every test here and never rebuilt, so each test that writes to it calls
    ''' LimpiarCentral first.
    ''' </summary>
    Private Const Central As String = BaseDatos.Sys & "Database=central_db;"
    ''' <summary>
    ''' Client id that the central link tables are written and filtered with; LimpiarCentral removes
    ''' its links.
    ''' </summary>
    Private Const Cliente As Integer = 14014

    ''' <summary>A workbook with one sheet per pair of arguments: its name, then its rows of cells.</summary>
    Private Shared Function Libro(ruta As String, ParamArray hojas() As Object) As String
        ' A ruta with no "/" is a short name, so "cursos" becomes <temp>/t_i14_cursos.xlsx; any
        ' other ruta is used as given, and its folders are created first.
        If Not ruta.Contains("/") Then ruta = Path.Combine(Path.GetTempPath(), "t_i14_" & ruta & ".xlsx")
        Directory.CreateDirectory(Path.GetDirectoryName(ruta))
        Using wb As New XLWorkbook()
            ' hojas alternates a sheet name and its rows, so it must hold an even count: the loop
            ' steps by 2 and reads the rows at h + 1.
            For h = 0 To hojas.Length - 1 Step 2
                Dim ws = wb.Worksheets.Add(CStr(hojas(h)))
                Dim filas = CType(hojas(h + 1), Object()())
                For r = 0 To filas.Length - 1
                    For c = 0 To filas(r).Length - 1
                        ' Cells are 1-based, so filas(0)(0) lands in A1; Nothing leaves the cell
                        ' empty, which the tests use for blank inputs.
                        If filas(r)(c) IsNot Nothing Then ws.Cell(r + 1, c + 1).SetValue(filas(r)(c))
                    Next
                Next
            Next
            wb.SaveAs(ruta)
        End Using
        Return ruta
    End Function

    ''' <summary>The rows of a sheet under its header, as texts ("" for empty cells).</summary>
    Private Shared Function Hoja(ruta As String, nombre As String) As List(Of String())
        Using wb As New XLWorkbook(ruta)
            Dim ws = wb.Worksheet(nombre)
            ' The width comes from the last used column of the whole sheet, so shorter rows are
            ' padded with "" up to it.
            Dim n = ws.LastColumnUsed().ColumnNumber()
            ' Skip(1) drops the first used row as the header. ToList runs the query while the
            ' workbook is still open; a lazy query would be read only after the Using disposes it.
            Return ws.RowsUsed().Skip(1).Select(Function(r) Enumerable.Range(1, n).Select(Function(c) r.Cell(c).GetString()).ToArray()).ToList()
        End Using
    End Function

    ''' <summary>"colour text" on the first sheet: palette index of a cell's fill (0 when none), then the text of another cell (or its own).</summary>
    Private Shared Function Nota(ruta As String, celda As String, Optional texto As String = Nothing) As String
        Using wb As New XLWorkbook(ruta)
            Dim c = wb.Worksheet(1).Cell(celda)
            ' With texto, the colour comes from a recursive call on celda, keeping only its first
            ' token, and the text comes from texto. For example, Nota(ruta, "A4", "E4") gives "3
            ' RUT no válido." when A4 has fill index 3 and E4 holds that message.
            If texto IsNot Nothing Then Return (Nota(ruta, celda).Split(" "c)(0) & " " & wb.Worksheet(1).Cell(texto).GetString()).Trim()
            Dim color = 0
            If c.Style.Fill.PatternType <> XLFillPatternValues.None Then
                ' Index i is matched by ARGB against XLColor.IndexedColors(i + 7), for i from 1 to
                ' 56; First throws if the fill matches none of them.
                color = Enumerable.Range(1, 56).First(Function(i) XLColor.IndexedColors(i + 7).Color.ToArgb() = c.Style.Fill.BackgroundColor.Color.ToArgb())
            End If
            ' Trim drops the trailing space when the cell is empty, so a filled cell with no text
            ' reads as its index alone, such as "4".
            Return (color & " " & c.GetString()).Trim()
        End Using
    End Function

    ''' <summary>A RUT as verRut takes it: the number and its check digit (0 for 11, k for 10).</summary>
    Private Shared Function Rut(n As Integer) As String
        ' Modulo-11 check digit. Digits are read from the right with weights 2 to 7, repeating.
        ' For 14140001 the digits 1,0,0,0,4,1,4,1 weigh 2,3,4,5,6,7,2,3 and sum to 2+24+7+8+3 =
        ' 44.
        Dim suma = 0, peso = 2
        For Each c In StrReverse(n.ToString())
            suma += CInt(Val(c)) * peso
            peso = If(peso = 7, 2, peso + 1)
        Next
        ' Mod binds tighter than minus, so dv = 11 - (suma Mod 11) runs from 1 to 11. For the sum
        ' of 44 above, 44 Mod 11 = 0 gives dv = 11, so Rut(14140001) is "141400010".
        Dim dv = 11 - suma Mod 11
        Return n.ToString() & If(dv = 11, "0", If(dv = 10, "k", dv.ToString()))
    End Function

    Private Shared Function Cuenta(cn As String, sql As String) As Integer
        ' Also used for single numeric columns such as IdRel or Horas; CInt throws if the query
        ' returns no row.
        Return CInt(BaseDatos.Valor(cn, sql))
    End Function

    ''' <summary>A school database with subject 1 taught in grades 1 and 2 (relations 1 and 2), and course "1A" of grade 1.</summary>
    Private Shared Function Colegio(nombre As String) As String
        ' The imports match course names and grades against these rows; "1A" is the only course,
        ' so any other course name in a workbook is unknown.
        Dim cn = BaseDatos.Nueva(nombre)
        BaseDatos.Ejecutar(cn, "INSERT INTO Asignaturas(Nombre) VALUES ('Matemática'); INSERT INTO RelAsigGrad(IdAsignatura,IdGrado) VALUES (1,1),(1,2);" &
                           "INSERT INTO Cursos(Nombre,IdGrado) VALUES ('1A',1)")
        Return cn
    End Function

    ''' <summary>Removes this class's students and teachers from the central database.</summary>
    Private Shared Sub LimpiarCentral()
        ' Every rut made with Rut here starts with "141400", so the LIKE pattern reaches only this
        ' class's people. Link rows are deleted before the students and teachers they point at.
        BaseDatos.Ejecutar(Central, "DELETE FROM RelAlumClien WHERE IdCliente=" & Cliente & "; DELETE FROM Alumnos WHERE Rut LIKE '141400%';" &
                           "DELETE FROM RelProfClien WHERE IdCliente=" & Cliente & "; DELETE FROM Profesores WHERE Rut LIKE '141400%'")
    End Sub

    ''' <summary>
    ''' Course import: each row ends up added, on Advertencias or on Errores, and both sheets are
    ''' rebuilt on each run.
    ''' </summary>
    <Fact>
    Public Sub ImportarCursosAgregaYAnotaErroresYAdvertencias()
        Dim cn = Colegio("t_i14_cursos")
        ' The three data rows cover three outcomes: a new course for grade 2, "1A" which Colegio
        ' already made, and a blank course name.
        Dim ruta = Libro("cursos", "Cursos", New Object()() {
            New Object() {"Curso", "Grado", "Id Grado"},
            New Object() {"2B", "Segundo", 2},
            New Object() {"1A", "Primero", 1},
            New Object() {Nothing, "Tercero", 3}})
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarCursos(cn, ruta, New ProgressBar))
        ' Only "2B" is added; the duplicate and the blank together make the 2 under "Mal
        ' ingresados".
        Assert.Equal({": Cursos ingresados correctamente: 1" & vbLf & "Mal ingresados al Excel : 2" & vbLf & "Otros Problemas: 0"}, vistos)
        Assert.Equal(2L, BaseDatos.Valor(cn, "SELECT IdGrado FROM Cursos WHERE Nombre='2B'"))
        ' Each flagged row is copied as its three input cells plus a reason column.
        Assert.Equal({"1A", "Primero", "1", "Curso ya ingresado"}, Hoja(ruta, "Advertencias").Single())
        Assert.Equal({"", "Tercero", "3", "Curso en blanco"}, Hoja(ruta, "Errores").Single())
        ' a second run on the same workbook makes both sheets again with only its own rows
        vistos = Dialogos.Cerrar(Sub() CargaBase.importarCursos(cn, ruta, New ProgressBar))
        ' On the second run "2B" is a duplicate too, so nothing is added and all 3 rows are
        ' flagged.
        Assert.Equal({": Cursos ingresados correctamente: 0" & vbLf & "Mal ingresados al Excel : 3" & vbLf & "Otros Problemas: 0"}, vistos)
        Assert.Equal(2, Hoja(ruta, "Advertencias").Count)
        Assert.Single(Hoja(ruta, "Errores"))
    End Sub

    ''' <summary>
    ''' Two header rows: the first labels columns H and I, the second A to G. Data starts on row 3,
    ''' and the import writes its notes in column J, after the nine input columns.
    ''' </summary>
    Private Shared ReadOnly CabeceraUnidad As Object()() = {
        New Object() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "Eje", "Área temática"},
        New Object() {"N°", "Nombre", "Semestre", "Clave", "Descripción", "Clave", "Descripción"}}

    <Fact>
    Public Sub Importar1CargaUnidadesEjesObjetivosEIndicadores()
        Dim cn = Colegio("t_i14_unidad")
        ' Rows 3 and 4 are identical and row 5 has unit number 0, so each note checked below
        ' belongs to one of these cases.
        Dim ruta = Libro("unidad", "Unidad", CabeceraUnidad.Concat({
            New Object() {1, "Números", 1, "OA 1", "Contar hasta 100", "IE 1", "Cuenta de 10 en 10", "Números", "Conteo"},
            New Object() {1, "Números", 1, "OA 1", "Contar hasta 100", "IE 1", "Cuenta de 10 en 10", "Números", "Conteo"},
            New Object() {0, "Sin número", 1, "OA 2", "Otro", Nothing, Nothing, "Números", Nothing}}).ToArray())
        ' With 1, 1 as the last two arguments, the unit lands on relation 1, as the IdRel column
        ' below shows.
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importar1(cn, ruta, New ProgressBar, 1, 1))
        Assert.Empty(vistos)
        ' The repeated row adds no second unit: the one unit made here reads back as IdRel 1,
        ' name, semester 1, number 1.
        Assert.Equal("1 Números 1 1", String.Join(" ", BaseDatos.Tabla(cn, "SELECT IdRel, Nombre, Semestre, Numero FROM Unidades WHERE IdUnidad>1").Rows(0).ItemArray))
        ' Each count of 1 shows the repeated row added no second axis, area, objective or
        ' indicator; row 5 leaves the area empty.
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM EjesEnRel R JOIN Ejes E ON E.IdEje=R.IdEje WHERE E.Nombre='Números' AND R.IdRel=1"))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM Areas WHERE Nombre='Conteo'"))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM OAE O JOIN RelUnidadOAE R ON R.IdOAE=O.IdOAE WHERE O.Nombre='OA 1' AND O.Detalle='Contar hasta 100'"))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM IndicadoresEvaluacion I JOIN RelOAEIndicador R ON R.IdIndicador=I.IdIndicador WHERE I.Nombre='IE 1'"))
        Assert.Equal("4 Ingresado Correctamente.", Nota(ruta, "J3"))
        Assert.Equal("6 El Indicador ya existe.", Nota(ruta, "J4"))
        Assert.Equal("3 No se ha podido comprobar unidad.", Nota(ruta, "J5"))
    End Sub

    <Fact>
    Public Sub Importar1RechazaCabecerasIncorrectas()
        Dim cn = Colegio("t_i14_unidad")
        ' With only "Eje" in A1 and "N°" in A2, the header does not match the CabeceraUnidad
        ' layout, so the data row must not be read.
        Dim ruta = Libro("unidadmal", "Unidad", New Object()() {New Object() {"Eje"}, New Object() {"N°"}, New Object() {1, "Números"}})
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importar1(cn, ruta, New ProgressBar, 1, 1))
        ' Normalises line endings so either form passes. vbLf becomes vbCrLf, and the vbCr &
        ' vbCrLf that a CRLF text turns into collapses back: "a" & vbCrLf & "b" and "a" & vbLf &
        ' "b" both end as "a" & vbCrLf & "b".
        Assert.Equal({"ERROR DE FORMATO: El libro no tiene las columnas correctas." & vbCrLf & "No se importará."}, vistos.Select(Function(v) v.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf)))
        ' A count of 0 above IdUnidad 1 shows nothing was written.
        Assert.Equal(0, Cuenta(cn, "SELECT COUNT(*) FROM Unidades WHERE IdUnidad>1"))
    End Sub

    <Fact>
    Public Sub ImportarResumenCargaResumenConocimientosYOAA()
        Dim cn = Colegio("t_i14_resumen")
        ' The Resumen rows refer to this unit by its number 1; the queries below expect it under
        ' IdUnidad 2.
        BaseDatos.Ejecutar(cn, "INSERT INTO Unidades(IdRel,Numero,Nombre) VALUES (1,1,'Números')")
        ' Row 3 fills only the "Conocimiento previo" column, to check that a row with everything
        ' else blank still adds its item.
        Dim ruta = Libro("resumen", "Resumen", New Object()() {
            New Object() {"Unidad", "Clase", "Objetivo", "Resumen", "Conocimiento", "Conocimiento previo", "OAA", "Minutos"},
            New Object() {1, 6, "Contar", "Repaso de decenas", "decenas", "Contar hasta 20", "Cuenta objetos", "45"},
            New Object() {Nothing, Nothing, Nothing, Nothing, Nothing, "Sumar", Nothing, Nothing}})
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarResumen(cn, ruta, New ProgressBar, 1, 1))
        Assert.Empty(vistos)
        ' The header labels do not name the target tables. Objetivo and Conocimiento form the
        ' PLAN_Resumen row, the Resumen text goes to PLAN_ConocimientosPrevios, and the
        ' "Conocimiento previo" column fills PLAN_Conocimientos.
        Assert.Equal("Contar decenas", String.Join(" ", BaseDatos.Tabla(cn, "SELECT Proposito, PalabraClave FROM PLAN_Resumen WHERE IdUnidad=2 AND IdRel=1").Rows(0).ItemArray))
        Assert.Equal("Repaso de decenas", BaseDatos.Valor(cn, "SELECT Conocimiento FROM PLAN_ConocimientosPrevios"))
        Assert.Equal("Contar hasta 20,Sumar", BaseDatos.Valor(cn, "SELECT GROUP_CONCAT(Conocimiento ORDER BY Conocimiento) FROM PLAN_Conocimientos"))
        ' The Minutos text is kept as the OAA detail, and the Clase value 6 becomes the unit's
        ' Horas.
        Assert.Equal("45", BaseDatos.Valor(cn, "SELECT Detalle FROM OAA WHERE Nombre='Cuenta objetos' AND IdUnidad=2"))
        Assert.Equal(6, Cuenta(cn, "SELECT Horas FROM Unidades WHERE IdUnidad=2"))
        ' Notes are written one per column from J to M, for OAA, summary, knowledge and prior
        ' knowledge.
        Assert.Equal({"4 OAA Ingresado Correctamente.", "4 Resumen creado correctamente", "4 conocimiento Ingresado Correctamente", "4 conocimiento previo Ingresado Correctamente"},
                     {Nota(ruta, "J2"), Nota(ruta, "K2"), Nota(ruta, "L2"), Nota(ruta, "M2")})
        ' The row with only prior knowledge has no OAA, so J3 reports that, while L3 still records
        ' its knowledge item.
        Assert.Equal({"6 Sin datos de OAA", "4 conocimiento Ingresado Correctamente"}, {Nota(ruta, "J3"), Nota(ruta, "L3")})
    End Sub

    <Fact>
    Public Sub ImportarOAHCargaHabilidadesObjetivosEIndicadores()
        Dim cn = Colegio("t_i14_oah")
        BaseDatos.Ejecutar(cn, "INSERT INTO Unidades(IdRel,Numero,Nombre) VALUES (1,1,'Números')")
        ' Two header rows, with data from row 3; the second data row leaves Detalle, Indicador and
        ' Enlace empty.
        Dim ruta = Libro("oah", "Habilidad", New Object()() {
            New Object() {"Unidad", "Habilidad"}, New Object() {"N°", "Nombre", "OAH", "Detalle", "Indicador", "Enlace"},
            New Object() {1, "Resolver problemas", "OAH 1", "Resolver con números", "Explica su estrategia", "1"},
            New Object() {1, "Resolver problemas", "OAH 2", Nothing, Nothing, Nothing}})
        ' Here the relation id 1 is the first argument, not one of the last two as in importar1
        ' and importarResumen.
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarOAH(1, cn, ruta, New ProgressBar))
        Assert.Empty(vistos)
        ' Both rows name the same skill, yet it is linked once to relation 1 and unit 2.
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM Habilidades H JOIN HabsEnRel R ON R.IdHabilidad=H.IdHabilidad JOIN RelUnidadHabs U ON U.IdHabilidad=H.IdHabilidad WHERE H.Nombre='Resolver problemas' AND R.IdRel=1 AND U.IdUnidad=2"))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM OAH O JOIN RelUnidadOAH U ON U.IdOAH=O.IdOAH JOIN RelHabsOAH H ON H.IdOAH=O.IdOAH WHERE O.Nombre='OAH 1' AND O.Detalle='Resolver con números' AND U.IdUnidad=2 AND H.IdHabilidad>1"))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM IndicadorOAH I JOIN RelOAHIndicador R ON R.IdIndicador=I.IdIndicador JOIN OAH O ON O.IdOAH=R.IdOAH WHERE I.Nombre='Explica su estrategia' AND O.Nombre='OAH 1'"))
        ' Notes go in column G, right after the six input columns.
        Assert.Equal({"4 Ingresado Correctamente.", "3 Tiene Campos Vacíos."}, {Nota(ruta, "G3"), Nota(ruta, "G4")})
    End Sub

    Private Shared Function HojaAlumnos(ParamArray filas As Object()()) As Object()()
        ' Prepends the header row that importarAlumnos reads, so the caller's rows start at row 2.
        Return {New Object() {"Rut", "Nombre", "Curso", "Mail"}}.Concat(filas).ToArray()
    End Function

    <Fact>
    Public Sub ImportarAlumnosCargaLocalYCentralYAnotaErrores()
        LimpiarCentral()
        Dim cn = Colegio("t_i14_alumnos")
        ' This rut is already a local student, so its row below is expected on Advertencias rather
        ' than added.
        BaseDatos.Ejecutar(cn, "INSERT INTO Alumnos(IdAlumno,Rut,Nombre) VALUES (900,'" & Rut(14140002) & "','Ya Estaba')")
        ' The five rows are: a new student with no mail; a mail that starts with the first
        ' student's rut, under another rut; an existing rut; "141400031", whose check digit should
        ' be 7 (weighted sum 48, 48 Mod 11 = 4, 11 − 4 = 7); and the unknown course "9Z".
        Dim ruta = Libro("alumnos", "Alumnos", HojaAlumnos(
            New Object() {Rut(14140001), "Ana Pérez", "1A", Nothing},
            New Object() {Rut(14140006), "Otro Rut", "1A", Rut(14140001) & "@correo.example"},
            New Object() {Rut(14140002), "Ya Estaba", "1A", "ya@correo.example"},
            New Object() {"141400031", "Mal Rut", "1A", Nothing},
            New Object() {Rut(14140004), "Sin Curso", "9Z", Nothing}))
        Dim etiqueta As New Label
        ' The import updates the label passed in; after it ends, the label shows the second step.
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarAlumnos(cn, ruta, New ProgressBar, Cliente, New Form, etiqueta))
        ' The three totals, 1 + 1 + 3, cover all five rows.
        Assert.Equal({": Alumnos ingresados correctamente: 1" & vbLf & "Mal ingresados al Excel : 1" & vbLf & "Otros Problemas: 3"}, vistos)
        Assert.Equal("Ingresando Registros, por favor espere. (Paso 2 de 2)", etiqueta.Text)
        Dim ana = Rut(14140001)
        ' The first row gave no mail, yet the stored mail is its rut at correo.example: the same
        ' address the next row offered under another rut.
        Assert.Equal(ana & "@correo.example", BaseDatos.Valor(cn, "SELECT Mail FROM Alumnos WHERE Rut='" & ana & "'"))
        ' Over the joined rows, GROUP_CONCAT and COUNT give "1,1": one course link on relation 1
        ' and one level row, because "1A" is in grade 1 and only relation 1 covers that grade.
        Assert.Equal("1,1", BaseDatos.Valor(cn, "SELECT CONCAT(GROUP_CONCAT(R.IdRel), ',', COUNT(N.IdRel)) FROM Alumnos A JOIN RelAlumCur R ON R.IdAlumno=A.IdAlumno JOIN NivelAlumno N ON N.IdAlumno=A.IdAlumno WHERE A.Rut='" & ana & "'"))
        ' The central copy of the student carries the same mail and is linked to Cliente.
        Assert.Equal(1, Cuenta(Central, "SELECT COUNT(*) FROM Alumnos A JOIN RelAlumClien R ON R.IdAlumno=A.IdAlumno WHERE R.IdCliente=" & Cliente & " AND A.Rut='" & ana & "' AND A.Correo='" & ana & "@correo.example'"))
        ' the row refused for another rut's mail links no student to the client
        Assert.Equal(2, Cuenta(Central, "SELECT COUNT(*) FROM RelAlumClien WHERE IdCliente=" & Cliente))
        ' Both sheets keep the four input columns, so index 0 is the rut and index 4 the reason.
        Assert.Equal({Rut(14140006) & "|Correo asociado a otro RUT", "141400031|RUT no válido", Rut(14140004) & "|Curso no existente en la base de datos"}, Hoja(ruta, "Errores").Select(Function(f) f(0) & "|" & f(4)))
        Assert.Equal({Rut(14140002) & "|Alumno previamente ingresado"}, Hoja(ruta, "Advertencias").Select(Function(f) f(0) & "|" & f(4)))
    End Sub

    ''' <summary>
    ''' A second batch in the same session on the same workbook: the Errores sheet is emptied and refilled,
    ''' and the course-subject and level tables are read afresh, so a new student gets one link per subject.
    ''' </summary>
    <Fact>
    Public Sub ImportarAlumnosDosVecesNoDuplicaRelacionesNiErrores()
        LimpiarCentral()
        Dim cn = Colegio("t_i14_alumnos2")
        ' The first run sees only the bad-rut row, which leaves one row on Errores.
        Dim ruta = Libro("alumnos2", "Alumnos", HojaAlumnos(New Object() {"141400031", "Mal Rut", "1A", Nothing}))
        Dialogos.Cerrar(Sub() CargaBase.importarAlumnos(cn, ruta, New ProgressBar, Cliente, New Form, New Label))
        Using wb As New XLWorkbook(ruta)
            ' Row 3, under the bad row, gets a valid student in "1A", so the second run has one
            ' addition and one rejection.
            wb.Worksheet("Alumnos").Cell(3, 1).SetValue(Rut(14140005)) : wb.Worksheet("Alumnos").Cell(3, 2).SetValue("Luis") : wb.Worksheet("Alumnos").Cell(3, 3).SetValue("1A")
            wb.Save()
        End Using
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarAlumnos(cn, ruta, New ProgressBar, Cliente, New Form, New Label))
        ' The totals count this run only: one student added, and the bad rut reported once.
        Assert.Equal({": Alumnos ingresados correctamente: 1" & vbLf & "Mal ingresados al Excel : 0" & vbLf & "Otros Problemas: 1"}, vistos)
        ' After two runs Errores holds one row, not two.
        Assert.Single(Hoja(ruta, "Errores"))
        ' One course link and one level row: the new student gets one of each and nothing is
        ' repeated.
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM RelAlumCur"))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM NivelAlumno"))
    End Sub

    <Fact>
    Public Sub ImportarAlumnos53CargaFilaPorFilaConCentral()
        LimpiarCentral()
        Dim cn = Colegio("t_i14_alumnos53")
        ' The rut 14140012 already sits in "2A" (grade 2), and 14140019 is already in "1A" with a
        ' level row of Niv 3 and Prom 5.5. This sets up a course change and a re-import into the
        ' same course.
        BaseDatos.Ejecutar(cn, "INSERT INTO Cursos(Nombre,IdGrado) VALUES ('2A',2); INSERT INTO Alumnos(Rut,Nombre) VALUES ('" & Rut(14140012) & "','Antes');" &
                           "INSERT INTO RelAlumCur VALUES (1,2,2,1); INSERT INTO Alumnos(Rut,Nombre) VALUES ('" & Rut(14140019) & "','Cata');" &
                           "INSERT INTO RelAlumCur VALUES (2,1,1,1); INSERT INTO NivelAlumno VALUES (2,3,'2024-03-01',1,5.5)")
        ' A1 is left empty, and the import writes "RUT" there, as its note below shows. Data rows
        ' 2 to 11 each check one case.
        Dim ruta = Libro("alumnos53", "Hoja1", New Object()() {
            New Object() {Nothing, "Nombre", "Curso", "Mail"},
            New Object() {Rut(14140011), "Ana", "1A", "ana@correo.example"},
            New Object() {Rut(14140012), "Beto", "1A", "beto@correo.example"},
            New Object() {"141400131", "Mal Rut", "1A", "x@correo.example"},
            New Object() {Rut(14140014), "Sin Curso", "9Z", "y@correo.example"},
            New Object() {Rut(14140015), "Sin Mail", "1A", Nothing},
            New Object() {Rut(14140016), "Otro Rut", "1A", "ana@correo.example"},
            New Object() {Rut(14140017), "Sin Curso Dos", "9Z", "z@correo.example"},
            New Object() {Nothing, "Sin Rut", "1A", "w@correo.example"},
            New Object() {Rut(14140018), "Dani", "1A", New String("d"c, 120) & "@correo.example"},
            New Object() {Rut(14140019), "Cata", "1A", "cata@correo.example"}})
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarAlumnos53(cn, ruta, New ProgressBar, New Form, Cliente, True))
        ' The totals 3 + 4 + 3 cover all ten data rows.
        Assert.Equal({": Alumnos ingresados correctamente: 3" & vbLf & "Mal ingresados al Excel : 4" & vbLf & "Otros Problemas: 3"}, vistos)
        ' The first student, found by mail, has a course link and a level row, both on relation 1.
        Assert.Equal("Ana 1 1", String.Join(" ", BaseDatos.Tabla(cn, "SELECT A.Nombre, R.IdRel, N.IdRel FROM Alumnos A JOIN RelAlumCur R ON R.IdAlumno=A.IdAlumno JOIN NivelAlumno N ON N.IdAlumno=A.IdAlumno WHERE A.Mail='ana@correo.example'").Rows(0).ItemArray))
        ' The rut 14140012 moves from course 2 to course 1 ("1A"), and F3 notes the change.
        Assert.Equal("Beto 1", String.Join(" ", BaseDatos.Tabla(cn, "SELECT A.Nombre, R.IdCurso FROM Alumnos A JOIN RelAlumCur R ON R.IdAlumno=A.IdAlumno WHERE A.Rut='" & Rut(14140012) & "'").Rows(0).ItemArray))
        ' The master database gets both the new student and the one who changed course.
        Assert.Equal(2, Cuenta(Central, "SELECT COUNT(*) FROM Alumnos A JOIN RelAlumClien R ON R.IdAlumno=A.IdAlumno WHERE R.IdCliente=" & Cliente & " AND A.Correo IN ('ana@correo.example','beto@correo.example')"))
        ' A single cell gives its own fill and text; a pair gives the fill of the first cell and
        ' the message of the second. E6's message goes with Y6's fill.
        Assert.Equal({"0 RUT", "4 " & Rut(14140011), "4 beto@correo.example", "6 Se Cambio de curso", "3 RUT no válido.", "6 Curso mal escrito o no ingresado a la Base.", "6 No ingresado, No hay correo."},
                     {Nota(ruta, "A1"), Nota(ruta, "A2"), Nota(ruta, "D3"), Nota(ruta, "F3"), Nota(ruta, "A4", "E4"), Nota(ruta, "A5", "E5"), Nota(ruta, "Y6", "E6")})
        ' An e-mail already held by another rut in the master database leaves the row out.
        Assert.Equal("3 Correo ya utilizado en base de datos. (ana@correo.example)", Nota(ruta, "A7", "E7"))
        ' The row after it looks up its own course on the school connection.
        Assert.Equal("6 Curso mal escrito o no ingresado a la Base.", Nota(ruta, "A8", "E8"))
        Assert.Equal("3 RUT no válido.", Nota(ruta, "A9", "E9"))
        ' Neither refused rut leaves a local row.
        Assert.Equal(0, Cuenta(cn, "SELECT COUNT(*) FROM Alumnos WHERE Rut IN ('" & Rut(14140016) & "','" & Rut(14140017) & "')"))
        ' a mail too long for the master database leaves the row local only, and the next row still reaches the master database
        Assert.Equal("4 " & Rut(14140018), Nota(ruta, "A10"))
        ' a student already in this course keeps the course and its levels
        Assert.Equal({"6 Alumno previamente ingresado", "0"}, {Nota(ruta, "A11", "E11"), Nota(ruta, "F11")})
        ' The existing level row is unchanged: one row, with Niv 3 and Prom 5.5 as the query
        ' returns it.
        Assert.Equal("1 3 5.50", String.Join(" ", BaseDatos.Tabla(cn, "SELECT COUNT(*), MAX(N.Niv), MAX(N.Prom) FROM NivelAlumno N WHERE N.IdAlumno=2").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub ImportarAlumnosSIGECreaCursosYAlumnos()
        Dim cn = Colegio("t_i14_sige")
        ' SIGE gives the run and the check digit in separate columns. Substring(8) takes the ninth
        ' character, here "5": digits 1,2,0,0,4,1,4,1 weigh to 50, 50 Mod 11 = 6, and 11 − 6 = 5.
        ' The other rows have the digit "x", type code 999, and no digit.
        Dim ruta = Libro("sige", "SIGE", New Object()() {
            New Object() {"Cod Tipo Enseñanza", "Cod Grado", "Desc Grado", "Letra Curso", "Run", "Dígito Ver.", "Nombres", "Apellido Paterno", "Apellido Materno", "Email"},
            New Object() {110, 2, "2° Básico", "A", 14140021, Rut(14140021).Substring(8), "Ana María", "Pérez", "Soto", Nothing},
            New Object() {110, 2, "2° Básico", "A", 14140022, "x", "Mal", "Rut", "Uno", Nothing},
            New Object() {999, 2, "2° Básico", "A", 14140023, "1", "Otro", "Tipo", "Uno", Nothing},
            New Object() {110, 2, "2° Básico", "A", 14140024, Nothing, "Sin", "Digito", "Uno", Nothing}})
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarAlumnosSIGE(cn, ruta, New ProgressBar, New Form, Cliente, False))
        ' The three totals, 1 + 1 + 2, cover the four data rows.
        Assert.Equal({": Alumnos ingresados correctamente: 1" & vbLf & "Retirados : 1" & vbLf & "Otros Problemas: 2"}, vistos)
        Dim ana = Rut(14140021)
        ' The full name is paternal surname, maternal surname, then given names. An empty Email
        ' becomes <rut>@alumnos.example. The course is made from Desc Grado and Letra Curso, on
        ' grade 2 and relation 2.
        Assert.Equal("Pérez Soto Ana María|Ana María|Pérez|Soto|" & ana & "@alumnos.example|2° Básico A|2|2",
                     String.Join("|", BaseDatos.Tabla(cn, "SELECT A.Nombre, A.Nombres, A.ApellidoP, A.ApellidoM, A.Mail, C.Nombre, C.IdGrado, R.IdRel FROM Alumnos A JOIN RelAlumCur R ON R.IdAlumno=A.IdAlumno JOIN Cursos C ON C.IdCurso=R.IdCurso WHERE A.Rut='" & ana & "'").Rows(0).ItemArray))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM NivelAlumno WHERE IdRel=2"))
        ' Y2 has the row's fill and no text, J2 (the Email cell) now holds the generated address,
        ' and rejected rows get their message in column Z.
        Assert.Equal({"4", "4 " & ana & "@alumnos.example", "3 RUT no válido.", "6 Codigo de grado no reconocido."},
                     {Nota(ruta, "Y2"), Nota(ruta, "J2"), Nota(ruta, "A3", "Z3"), Nota(ruta, "A4", "Z4")})
        Assert.Equal("3 RUT no válido.", Nota(ruta, "A5", "Z5"))
        ' importing a student again into the same course keeps the levels
        BaseDatos.Ejecutar(cn, "UPDATE NivelAlumno SET Niv = 3")
        Dim otra = Libro("sige2", "SIGE", New Object()() {
            New Object() {"Cod Tipo Enseñanza", "Cod Grado", "Desc Grado", "Letra Curso", "Run", "Dígito Ver.", "Nombres", "Apellido Paterno", "Apellido Materno", "Email"},
            New Object() {110, 2, "2° Básico", "A", 14140021, Rut(14140021).Substring(8), "Ana María", "Pérez", "Soto", Nothing}})
        vistos = Dialogos.Cerrar(Sub() CargaBase.importarAlumnosSIGE(cn, otra, New ProgressBar, New Form, Cliente, False))
        ' The single row is not added; the totals still add up to that one row.
        Assert.Equal({": Alumnos ingresados correctamente: 0" & vbLf & "Retirados : 1" & vbLf & "Otros Problemas: 0"}, vistos)
        Assert.Equal("1 3", String.Join(" ", BaseDatos.Tabla(cn, "SELECT COUNT(*), MAX(Niv) FROM NivelAlumno").Rows(0).ItemArray))
        Assert.Equal("6 Alumno previamente ingresado", Nota(otra, "A2", "Z2"))
    End Sub

    <Fact>
    Public Sub ImportarAlumnosSIGEFaltanColumnas()
        Dim cn = Colegio("t_i14_sige")
        ' The header lacks "Cod Tipo Enseñanza" and "Email", and a single message names both.
        Dim ruta = Libro("sigemal", "SIGE", New Object()() {New Object() {"Cod Grado", "Desc Grado", "Letra Curso", "Run", "Dígito Ver.", "Nombres", "Apellido Paterno", "Apellido Materno"}})
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarAlumnosSIGE(cn, ruta, New ProgressBar, New Form, Cliente, False))
        Assert.Equal({"Error: No se encontraron las Columnas 'Cod Tipo Enseñanza' y 'Email', No se puede continuar."}, vistos)
    End Sub

    <Fact>
    Public Sub ImportarMailsActualizaPorRut()
        Dim cn = Colegio("t_i14_mails")
        ' One student has an old mail to replace; the other has a mail that an empty cell will
        ' overwrite.
        BaseDatos.Ejecutar(cn, "INSERT INTO Alumnos(Rut,Nombre,Mail) VALUES ('" & Rut(14140031) & "','Ana','viejo@correo.example'),('" & Rut(14140034) & "','Bea','bea@correo.example')")
        ' The rows are a valid update, a rut not in the database, a rut with a wrong check digit,
        ' and an empty mail.
        Dim ruta = Libro("mails", "Hoja1", New Object()() {
            New Object() {"RUT", "Nombre", "Curso", "Mail"},
            New Object() {Rut(14140031), "Ana", "1A", "nuevo@correo.example"},
            New Object() {Rut(14140032), "Nadie", "1A", "otro@correo.example"},
            New Object() {"141400331", "Mal", "1A", "mal@correo.example"},
            New Object() {Rut(14140034), "Bea", "1A", Nothing}})
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarMails(cn, ruta, New ProgressBar))
        ' The totals, 2 + 1 + 1, cover the four rows; the empty-mail row counts as an update.
        Assert.Equal({": Correos ingresados correctamente: 2" & vbLf & "Mal ingresados al Excel : 1" & vbLf & "Otros Problemas: 1"}, vistos)
        Assert.Equal("nuevo@correo.example", BaseDatos.Valor(cn, "SELECT Mail FROM Alumnos WHERE Rut='" & Rut(14140031) & "'"))
        ' an empty mail cell is stored as an empty mail
        Assert.Equal("", BaseDatos.Valor(cn, "SELECT Mail FROM Alumnos WHERE Rut='" & Rut(14140034) & "'"))
        ' The unknown rut is not inserted, so only the two seeded students remain.
        Assert.Equal(2, Cuenta(cn, "SELECT COUNT(*) FROM Alumnos"))
        ' D2 is the mail cell, noted with the new address.
        Assert.Equal({"4 nuevo@correo.example", "6 Alumno no existente en la base de datos", "3 RUT no válido."},
                     {Nota(ruta, "D2"), Nota(ruta, "A3", "E3"), Nota(ruta, "A4", "E4")})
    End Sub

    <Fact>
    Public Sub ImportarProfesoresLocalYWeb()
        LimpiarCentral()
        Dim cn = Colegio("t_i14_profes")
        ' Seeds the teacher with rut 14140042, so that row becomes a warning in both imports.
        BaseDatos.Ejecutar(cn, "INSERT INTO Profesores(Nombre,Rut) VALUES ('Ya Estaba','" & Rut(14140042) & "')")
        ' The rows are a name with an apostrophe, an existing teacher, a wrong check digit and a
        ' blank name; the same rows feed the local and the web import.
        Dim filas = {New Object() {"Nombre", "Rut", "Correo"},
            New Object() {"Rosa O'Neil", Rut(14140041), Nothing},
            New Object() {"Ya Estaba", Rut(14140042), "ya@docentes.example"},
            New Object() {"Mal Rut", "141400431", Nothing},
            New Object() {Nothing, Rut(14140044), Nothing}}
        Dim local = Libro("profes", "Profesores", filas)
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarProfesoresLocal(cn, local, New ProgressBar))
        Assert.Equal({": Profesores ingresados correctamente: 1" & vbLf & "Mal ingresados al Excel : 1" & vbLf & "Otros Problemas: 2"}, vistos)
        ' The apostrophe survives into the stored name.
        Assert.Equal("Rosa O'Neil", BaseDatos.Valor(cn, "SELECT Nombre FROM Profesores WHERE Rut='" & Rut(14140041) & "'"))
        ' The sheets copy Nombre, Rut and Correo, and put the reason at index 3.
        Assert.Equal({"141400431|RUT no válido", Rut(14140044) & "|Nombre en blanco"}, Hoja(local, "Errores").Select(Function(f) f(1) & "|" & f(3)))
        Assert.Equal({Rut(14140042) & "|Profesor previamente ingresado"}, Hoja(local, "Advertencias").Select(Function(f) f(1) & "|" & f(3)))

        ' Removing the new teacher lets the web import add it again.
        BaseDatos.Ejecutar(cn, "DELETE FROM Profesores WHERE Rut='" & Rut(14140041) & "'")
        ' A separate workbook keeps the local run's sheets and notes out of the web run.
        Dim web = Libro("profesweb", "Profesores", filas)
        vistos = Dialogos.Cerrar(Sub() CargaBase.importarProfesoresWeb(cn, web, New ProgressBar, Cliente))
        Assert.Equal({": Profesores ingresados correctamente: 1" & vbLf & "Mal ingresados al Excel : 1" & vbLf & "Otros Problemas: 2"}, vistos)
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM Profesores WHERE Rut='" & Rut(14140041) & "'"))
        ' The central rows, in rut order (14140041 sorts before 14140042): a generated
        ' <rut>@docentes.example for the teacher who gave no mail, and the given mail for the
        ' existing one.
        Assert.Equal(Rut(14140041) & "@docentes.example;ya@docentes.example", BaseDatos.Valor(Central, "SELECT GROUP_CONCAT(P.Correo ORDER BY P.Rut SEPARATOR ';') FROM Profesores P JOIN RelProfClien R ON R.IdProfesor=P.IdProfesor WHERE R.IdCliente=" & Cliente))
        Assert.Equal({"Mal Rut|RUT no válido", "|Nombre en blanco"}, Hoja(web, "Errores").Select(Function(f) f(0) & "|" & f(3)))
        Assert.Equal({"Ya Estaba|Profesor previamente ingresado"}, Hoja(web, "Advertencias").Select(Function(f) f(0) & "|" & f(3)))
    End Sub

    <Fact>
    Public Sub ImportarConvCargaTablasPSUyPTUPorAnnoTambienDesdeAddEnsayos()
        Dim cn = Colegio("t_i14_conv")
        ' Sheet "2020" holds a conversion table; "Notas" has a non-numeric name and must be
        ' refused.
        Dim ruta = Libro("conv", "2020", New Object()() {New Object() {"PC", "PS", "P"}, New Object() {10, 20, 300}, New Object() {11, 21, 310}},
                         "Notas", New Object()() {New Object() {"PC"}})
        ' 7 becomes the first column of each AnnoPSU row, followed by the year from the sheet name
        ' and the row's three values.
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarConv(cn, ruta, 7))
        ' addEnsayos, given the same workbook, fills AnnoPTU for the new essay, so importarConvPTU
        ' then finds 2020 already loaded.
        vistos.AddRange(Dialogos.Cerrar(Sub() ConexionDB.addEnsayos(cn, "Ensayo PTU", 0, 0, New ListBox, "PTU", ruta)))
        vistos.AddRange(Dialogos.Cerrar(Sub() CargaBase.importarConvPTU(cn, ruta, 1)))
        Assert.Equal("7 2020 10 20 300;7 2020 11 21 310", String.Join(";", BaseDatos.Tabla(cn, "SELECT * FROM AnnoPSU ORDER BY PC").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray))))
        Assert.Equal(2, Cuenta(cn, "SELECT COUNT(*) FROM AnnoPTU A JOIN EnsayosPTU E ON E.IdEnsayo=A.IdEnsayo WHERE E.Nombre='Ensayo PTU' AND A.Anno=2020"))
        Assert.Equal("Error de formato: El nombre de la hoja debe ser un número (el año asociado a la tabla). La tabla Notas no será ingresada.", vistos(0))
        ' The message at index 2 refuses 2020 as already loaded.
        Assert.Equal("Tabla ingresada: El año 2020 ya fue ingresado. La tabla 2020 no será ingresada.", vistos(2))
    End Sub

    <Fact>
    Public Sub ImportarTecnicoProfesionalCargaModulosOAsAprendizajesYCriterios()
        Dim cn = Colegio("t_i14_tp")
        ' Five sheets: three OA lists, a module summary and module details. The detail sheet has
        ' two header rows, and its second data row names a module that is missing from the
        ' summary.
        Dim ruta = Libro("tp", "OA genericos", New Object()() {New Object() {"Código", "Nombre"}, New Object() {"G1", "Comunicarse"}},
            "OA especialidad", New Object()() {New Object() {"Código", "Texto"}, New Object() {"E1", "Instalar redes"}},
            "OA mención", New Object()() {New Object() {"Código", "Texto"}, New Object() {"M1", "Configurar equipos"}},
            "Resúmen módulos", New Object()() {New Object() {"N°", "Módulo", "Horas", "Grado"}, New Object() {1, "Redes", 228, 11}},
            "Detalle Modulos", New Object()() {New Object() {"Detalle"}, New Object() {"Módulo", "OA esp", "OA men", "AE", "Aprendizaje", "Criterio", "Detalle"},
                New Object() {"Redes", "E1", "M1", "AE1", "Instala una red", "1.1", "Conecta equipos"},
                New Object() {"Sin Resumen", Nothing, Nothing, "AE2", "Otro", "2.1", "Otro"}})
        ' The last two arguments are stored in reverse: 4 as IDTP_Esp and 5 as IDTP_Men.
        Dim vistos = Dialogos.Cerrar(Sub() CargaBase.importarTecnicoProfecional(cn, ruta, New ProgressBar, 5, 4))
        ' Collapsing vbCr & vbCrLf lets a doubled carriage return still match.
        Assert.Equal({"Resultados de Carga: Correctamente ingresados: 1" & vbCrLf & "Ya existen: 0" & vbCrLf & "No ingresados por Errores: 1"}, vistos.Select(Function(v) v.Replace(vbCr & vbCrLf, vbCrLf)))
        Assert.Equal("Redes 228 11 4 5", String.Join(" ", BaseDatos.Tabla(cn, "SELECT Nombre, Horas, IdGrado, IDTP_Esp, IDTP_Men FROM TP_Modulo").Rows(0).ItemArray))
        ' Tipo follows the source sheet: 1 for generic, 2 for specialty, 3 for mention OAs.
        Assert.Equal("E1 Instalar redes 2;G1 Comunicarse 1;M1 Configurar equipos 3", String.Join(";", BaseDatos.Tabla(cn, "SELECT Clave, Detalle, Tipo FROM TP_OA WHERE IDTP_OA>1 ORDER BY Clave").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray))))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM TP_AprendizajeEsperado A JOIN `TP_CriteriosEvaluación` C ON C.TP_IDAE=A.TP_IDAE WHERE A.Clave='AE1' AND A.Detalle='Instala una red'"))
        Using wb As New XLWorkbook(ruta)
            ' Results go in column H of the detail sheet, after its seven columns.
            Assert.Equal("Resumen creado correctamente|No se encontro modulo Sin Resumen", wb.Worksheet("Detalle Modulos").Cell("H3").GetString() & "|" & wb.Worksheet("Detalle Modulos").Cell("H4").GetString())
        End Using
    End Sub

    <Fact>
    Public Sub GeneraClaveDaDiezLetrasODigitosAlAzar()
        ' Separate calls must give different keys; with 62 symbols in 10 places, a clash is very
        ' unlikely.
        Dim a = CargaBase.generaClave(10), b = CargaBase.generaClave(10)
        Assert.Matches("^[0-9A-Za-z]{10}$", a)
        Assert.NotEqual(a, b)
    End Sub

    ''' <summary>updateDB33333 reads Application.StartupPath\Carga\{Unidad,Habilidad,Resumen}\&lt;subject&gt; &lt;grade&gt;.xlsx.</summary>
    <Fact>
    Public Sub UpdateDB33333CargaElCurriculoDesdeLaCarpetaCarga()
        ' The subject name and grade come from the workbooks' file name, "Filosofia 11".
        Dim cn = BaseDatos.Nueva("t_i14_carga")
        ' A unit already loaded for the subject and grade is set inactive before the workbook's units come in.
        BaseDatos.Ejecutar(cn, "INSERT INTO Asignaturas(Nombre) VALUES ('Filosofia'); INSERT INTO RelAsigGrad(IdAsignatura, IdGrado) SELECT IdAsignatura, 11 FROM Asignaturas WHERE Nombre = 'Filosofia';
            INSERT INTO Unidades(Nombre, IdRel, Numero, Activo) SELECT 'Vieja', IdRel, 1, 1 FROM RelAsigGrad WHERE IdGrado = 11")
        Dim carga = Path.Combine(Application.StartupPath, "Carga")
        ' Unit workbook with the same two header rows as importar1's test and one data row on row
        ' 3.
        Libro(Path.Combine(carga, "Unidad", "Filosofia 11.xlsx"), "Unidad", CabeceraUnidad.Concat({
            New Object() {1, "Ética", 1, "OA 1", "Argumentar", "IE 1", "Da razones", "Ética", Nothing}}).ToArray())
        ' The Habilidad sheet needs two header rows above its data; the Resumen sheet needs one.
        Libro(Path.Combine(carga, "Habilidad", "Filosofia 11.xlsx"), "Habilidad", New Object()() {
            New Object() {"Unidad"}, New Object() {"N°"}, New Object() {1, "Pensar críticamente", "OAH 1", "Evalúa", Nothing, Nothing}})
        Libro(Path.Combine(carga, "Resumen", "Filosofia 11.xlsx"), "Resumen", New Object()() {
            New Object() {"Unidad"}, New Object() {1, 4, "Argumentar", "Previo", "razones", "Lógica", "Debate", "90"}})
        Dim vistos As List(Of String)
        Try
            vistos = Dialogos.Cerrar(Sub() ConexionDB.updateDB33333(cn))
        Finally
            ' Runs whether or not the import throws, so the Carga folder never outlives the test.
            Directory.Delete(carga, True)
        End Try
        Dim idrel = Cuenta(cn, "SELECT R.IdRel FROM RelAsigGrad R JOIN Asignaturas A ON A.IdAsignatura=R.IdAsignatura WHERE A.Nombre='Filosofia' AND R.IdGrado=11")
        ' Activo+0 turns the stored flag into a number: the old unit is now 0 and the imported one
        ' 1, in insert order.
        Assert.Equal({"Vieja 0", "Ética 1"}, BaseDatos.Tabla(cn, "SELECT Nombre, Activo+0 FROM Unidades WHERE IdRel=" & idrel & " ORDER BY IdUnidad").AsEnumerable().Select(Function(r) String.Join(" ", r.ItemArray)))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM OAH WHERE Nombre='OAH 1' AND IdRel=" & idrel))
        Assert.Equal(1, Cuenta(cn, "SELECT COUNT(*) FROM PLAN_Resumen WHERE Proposito='Argumentar' AND IdRel=" & idrel))
        ' No message names Filosofia, so its three workbooks loaded without complaint.
        Assert.DoesNotContain(vistos, Function(v) v.Contains("Filosofia"))
        ' This message is expected once for every pair and folder except the three Filosofia
        ' workbooks: 90 × 3 − 3 = 267.
        Assert.Equal(dtaFilas * 3 - 3, vistos.Where(Function(v) v = "Atención: El libro está abierto, Por favor ciérrelo y vuelva a cargarlo").Count())
    End Sub

    ''' <summary>Subject and grade pairs updateDB33333 walks through.</summary>
    Private Const dtaFilas As Integer = 90
End Class
