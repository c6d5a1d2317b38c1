Imports System.Text

''' <summary>Tests (pruebas): list, open, create, answer keys and item classification.</summary>
Public Class PruebasTests
    ''' <summary>
    ''' Fixed creation date that Crear passes to every addPruebas call, so all tests created through
    ''' Crear share one date value.
    ''' </summary>
    Private Shared ReadOnly Fecha As New Date(2024, 5, 10)

    ''' <summary>A school database with two subjects, three grade pairs, a teacher, a course and one ensayo of each family.</summary>
    Friend Shared Function Colegio(nombre As String) As String
        ' BaseDatos.Nueva is given a different name by each test, and the value it returns is the
        ' connection argument that every later BaseDatos and ConexionDB call takes.
        Dim r = BaseDatos.Nueva(nombre)
        ' Subject 1 is paired with grades 1 and 2 (rels 1 and 2) and subject 2 with grade 11 (rel
        ' 3). Course 1 sits on grade 2. Ensayo 1 exists in the SIMCE, PSU, PTU and PME families.
        ' Eje 2 and area 2 back the DistEjesPSU rows used later. REPLACE lets the subject rows go
        ' in whether or not ids 1 and 2 already exist.
        BaseDatos.Ejecutar(r, "REPLACE INTO Asignaturas(IdAsignatura,Nombre) VALUES (1,'Lenguaje'),(2,'Matematica');
            INSERT INTO RelAsigGrad(IdRel,IdAsignatura,IdGrado) VALUES (1,1,1),(2,1,2),(3,2,11);
            INSERT INTO Profesores(IdProfesor,Nombre,Rut) VALUES (1,'Ana','111');
            INSERT INTO Cursos(IdCurso,Nombre,IdGrado) VALUES (1,'8A',2);
            INSERT INTO EnsayosSIMCE(IdEnsayo,Nombre,C1,C2) VALUES (1,'SIMCE Len',250,300);
            INSERT INTO DistEnsayosSIMCE VALUES (1,2);
            INSERT INTO EnsayosPSU(IdEnsayo,Nombre,NumPreg) VALUES (1,'PSU Mat',80);
            INSERT INTO DistEnsayosPSU VALUES (1,3);
            INSERT INTO EnsayosPTU(IdEnsayo,Nombre,NumPreg) VALUES (1,'PTU Mat',80);
            INSERT INTO EnsayosPME(IdEnsayo,Nombre) VALUES (1,'PME 1');
            INSERT INTO Ejes(IdEje,Nombre) VALUES (2,'Numeros');
            INSERT INTO Areas(IdArea,Nombre) VALUES (2,'Fracciones');")
        ' The tests call this first and then add their own rows on top of this shared seed.
        Return r
    End Function

    ''' <summary>Answer key of n questions and nalt alternatives (no question column); question i has alternative i mod nalt right (2).</summary>
    Friend Shared Function Matriz(n As Integer, nalt As Integer) As DataTable
        ' The columns are C1 to Cnalt with no question column, so grid column k stands for
        ' alternative k+1.
        Dim m As New DataTable
        For k = 1 To nalt
            m.Columns.Add("C" & k, GetType(Integer))
        Next
        For i = 0 To n - 1
            Dim fila = m.NewRow()
            For k = 0 To nalt - 1
                ' Question index i gets 2 in column i mod nalt and 0 elsewhere. Example: with
                ' nalt=5, index 2 (question 3) marks C3, i.e. alternative C; with nalt=4, index 3
                ' (question 4) marks C4, i.e. D.
                fila(k) = If(k = i Mod nalt, 2, 0)
            Next
            m.Rows.Add(fila)
        Next
        Return m
    End Function

    ''' <summary>addPruebas as the creation form calls it: pregc closed questions, open ones at prega.</summary>
    Friend Shared Function Crear(r As String, tipo As String, nombre As String, rel As Integer, pregc As Integer, Optional prega As Integer() = Nothing, Optional nalt As Integer = 5, Optional unidades As DataTable = Nothing) As Long
        ' A missing prega becomes an empty array, so the Select calls and prega.Length below work
        ' when there are no open questions.
        prega = If(prega, New Integer() {})
        ' Each open question gets a minimal RTF statement as ASCII bytes; for question 4 that is
        ' "{\rtf1 P4}", which the PregAbtas assertion reads back.
        Dim rtf = prega.Select(Function(p) Encoding.ASCII.GetBytes("{\rtf1 P" & p & "}")).ToArray()
        ' Each open question gets 2 points and a step of 0.5, read back as "2.00 0.50". The single
        ' answer key has pregc plus the number of open questions as rows, e.g. 3 + {4} gives 4
        ' rows. The remaining arguments are fixed values. The result is the new id, and 0 when the
        ' prueba is not created.
        Return ConexionDB.addPruebas(False, nalt, tipo, r, nombre, rel, 1, Fecha, pregc, prega, rtf, prega.Select(Function(p) 2).ToArray(),
                                     prega.Select(Function(p) 0.5D).ToArray(), 1, 2, 60, 100, 0, {Matriz(pregc + prega.Length, nalt)}, 2024, False, unidades, 0, 1, 2)
    End Function

    ''' <summary>
    ''' Reads one scalar and converts it to Long, which is why the count and id assertions compare
    ''' against Long literals.
    ''' </summary>
    Private Shared Function N(r As String, sql As String) As Long
        Return CLng(BaseDatos.Valor(r, sql))
    End Function

    <Fact>
    Public Sub ListarYAbrirPruebas()
        Dim r = Colegio("t_i7_listar")
        ' Prueba 1 is not private and belongs to professor 1; prueba 2 has Priv=1 and professor 9.
        ' Online ids 3 and 4 point to Curr 1 and PSU 5. Online 3 is assigned to courses 8A (form
        ' 2) and 8B (form 1).
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasCurr(IdPrueba,Nombre,IdRel,IdProfesor,Fecha,PregC,PregA,Formas,NotaMin,P4,P7,Priv,Institucional) VALUES
              (1,'Curr abierta',2,1,'2024-03-01',20,2,2,2,60,100,0,0),(2,'Curr privada',2,9,'2024-04-01',10,0,1,2,60,100,1,0);
            INSERT INTO PruebasPSU(IdPrueba,Nombre,IdEnsayo,IdProfesor,Fecha,Formas,NotaMin,P4,P7,Anno,PregME) VALUES (5,'PSU 1',1,1,'2024-03-02',1,2,60,100,2024,0);
            INSERT INTO PruebasPTU(IdPrueba,Nombre,IdEnsayo,IdProfesor,Fecha,Formas,NotaMin,P4,P7,Anno) VALUES (6,'PTU 1',1,1,'2024-03-03',1,2,60,100,2024);
            INSERT INTO PruebaOnline(IdPruebaOnline,IdPrueba,TipoPrueba) VALUES (3,1,'Curr'),(4,5,'PSU');
            INSERT INTO Cursos(IdCurso,Nombre,IdGrado) VALUES (2,'8B',2);
            INSERT INTO CursoPruebaOnline(IdPruebaOnline,IdCurso,Forma) VALUES (3,1,2),(3,2,1);")
        Dim lista, ptu, abierta, online, datos, info As DataTable, oculta As Integer, p As Estructuras.Prueba, ids(2) As Integer
        ' The tests treat the result of Dialogos.Cerrar as the list of dialog texts raised while
        ' the block runs, so an empty list means no message appeared.
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' Only the rel-2 Curr rows come back, and the expected
                                         ' order puts prueba 2 before prueba 1.
                                         lista = ConexionDB.loadPruebas(r, "Curr", 0, False, 1, Nothing, 2)
                                         ptu = ConexionDB.loadPruebas(r, "PTU", 0, False, 1, Nothing, 2)
                                         ' The same call with 1 as the third argument is expected
                                         ' to return exactly one row.
                                         oculta = ConexionDB.loadPruebas(r, "Curr", 1, False, 1, Nothing, 2).Rows.Count
                                         abierta = ConexionDB.loadPrueba(r, "Curr", "1")
                                         Dim sel As New DataTable
                                         sel.Columns.Add("Id")
                                         sel.Rows.Add(1)
                                         ' cargarPrueba takes the selected id from the Id column
                                         ' of a one-row table, here prueba 1.
                                         p = ConexionDB.cargarPrueba(r, 0, sel, "Curr")
                                         online = ConexionDB.loadPruebasOnline(r, "Curr", 1)
                                         datos = ConexionDB.getDatos(r, 1, "Curr")
                                         info = ConexionDB.LoadInfoPrueba(r, "PSU", "5")
                                         ' Prueba 2 has no PruebaOnline row, so its lookup is
                                         ' expected to give 0; the PSU lookup finds online id 4.
                                         ids = {ConexionDB.getidPruebaOnline(1, "Curr", r), ConexionDB.IdPruebaOnlineDePSU(r, 5), ConexionDB.getidPruebaOnline(2, "Curr", r)}
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal({"Curr privada", "Curr abierta"}, lista.AsEnumerable().Select(Function(f) CStr(f("Nombre"))))
        Assert.Equal("PTU 1", ptu.Rows.Cast(Of DataRow).Single()("Nombre"))
        Assert.Equal(1, oculta)
        Assert.Equal("Curr abierta", abierta(0)("Nombre"))
        ' Asig is expected to equal IdRel 2, and Formas, pregc and prega come straight from the
        ' inserted row.
        Assert.Equal(("Curr abierta", 1, 2, 2, 20, 2), (p.Nombre, p.Id, p.Asig, p.Formas, p.pregc, p.prega))
        ' The pairs are sorted before comparing, so the assertion does not depend on the order in
        ' which loadPruebasOnline returns rows.
        Assert.Equal({"8A 2", "8B 1"}, online.AsEnumerable().Select(Function(f) f("Curso") & " " & f("Forma")).OrderBy(Function(c) c))
        ' The subject, teacher name and grade label are reached through IdRel 2 and IdProfesor 1;
        ' every cell is compared as text.
        Assert.Equal({"Lenguaje", "2", "20", "2", "Ana", "Segundo Básico"}, datos.Rows(0).ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal("PSU 1", info(0)("Nombre"))
        Assert.Equal({3, 4, 0}, ids)
    End Sub

    <Fact>
    Public Sub ActivarYDesactivarPruebasYAlumnos()
        Dim r = Colegio("t_i7_activar")
        ' Prueba 2 starts inactive and student 7 keeps the table default; the edits below invert
        ' both pruebas.
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasCurr(IdPrueba,Nombre,IdRel,Fecha) VALUES (1,'C1',2,'2024-03-01'),(2,'C2',2,'2024-03-02');
            UPDATE PruebasCurr SET Activo=0 WHERE IdPrueba=2;
            INSERT INTO Alumnos(IdAlumno,Rut,Nombre) VALUES (7,'124','Luis');")
        Dim vacia = Function() New DataTable
        Dim curr, alumnos As DataTable
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' This overload returns an editable table with an Activo
                                         ' column, and the form is expected to save that column
                                         ' back.
                                         curr = ConexionDB.loadPruebas(r, 0)
                                         For Each f As DataRow In curr.Rows
                                             ' Prueba 1 becomes False and prueba 2 True, so the
                                             ' stored "0,1" proves that changes in both directions
                                             ' were written.
                                             f("Activo") = CInt(f("IdPrueba")) = 2
                                         Next
                                         alumnos = BaseDatos.Tabla(r, "SELECT IdAlumno, Activo FROM Alumnos")
                                         alumnos.Rows(0)("Activo") = False
                                         ' Empty tables for every other change set leave curr and
                                         ' alumnos as the only sources of updates.
                                         ConexionDB.updatePruebas(r, curr, vacia(), vacia(), vacia(), vacia(), vacia(), alumnos, vacia(), vacia(), vacia(), vacia(), vacia(), vacia())
                                     End Sub)
        ' A successful save shows exactly one confirmation text.
        Assert.Equal({"Terminado: Cambios realizados"}, vistos)
        ' The fifth column carries the display header used by the grid, not the database column
        ' name.
        Assert.Equal("Nota mínima", curr.Columns(4).ColumnName)
        ' Activo+0 turns the stored flag into a number, so the joined text is "0,1".
        Assert.Equal("0,1", String.Join(",", BaseDatos.Tabla(r, "SELECT Activo+0 FROM PruebasCurr ORDER BY IdPrueba").AsEnumerable().Select(Function(f) f(0))))
        Assert.Equal(0L, N(r, "SELECT Activo+0 FROM Alumnos"))
    End Sub

    <Fact>
    Public Sub CrearPruebaDeCadaTipo()
        Dim r = Colegio("t_i7_crear")
        ' Ensayo 1 maps question 1 to eje 2 and area 2, and question 2 to eje 2 and area 1.
        ' RelTest row 50 carries test type 3.
        BaseDatos.Ejecutar(r, "INSERT INTO DistEjesPSU(IdEnsayo,Pregunta,IdEje,IdArea) VALUES (1,1,2,2),(1,2,2,1);
            INSERT INTO RelTest VALUES (50,3);")
        ' A single unit 4, used only for the Curr prueba and expected later in
        ' UnidadesPruebasCurr.
        Dim unidades As New DataTable
        unidades.Columns.Add("Unidad")
        unidades.Rows.Add(4)
        Dim ids As New Dictionary(Of String, Long)
        Dim alcalde As Long, rel As Boolean
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' Curr uses rel 2 and the unit table; every other family
                                         ' below uses rel 1 with 3 closed questions and open
                                         ' question 4.
                                         ids("Curr") = Crear(r, "Curr", "Curr 1", 2, 3, {4}, 5, unidades)
                                         For Each t In {"Diag", "Libre", "Universitario", "Base", "Test", "PME", "TP"}
                                             ids(t) = Crear(r, t, t & " 1", 1, 3, {4})
                                         Next
                                         ids("SIMCE") = Crear(r, "SIMCE", "SIMCE 1", 1, 3, {4})
                                         ' 80 closed questions, the NumPreg of PSU ensayo 1, so
                                         ' RespuestasPSU is expected to hold 80 rows.
                                         ids("PSU") = Crear(r, "PSU", "PSU 1", 1, 80)
                                         ids("PTU") = Crear(r, "PTU", "PTU 1", 1, 3)
                                         ' Creates an institutional Diag prueba; the second
                                         ' argument, 7, is expected back in
                                         ' PruebasDiag.Institucional.
                                         alcalde = ConexionDB.addPruebasAlcalde(True, 7, 5, "Diag", r, "Diag inst", 1, 1, Fecha, 3, 0, Nothing, Nothing, Nothing, 1, 2, 60, 100, 0, Nothing, 2024, False)
                                         ' Links RelTest row 50 to the new Test prueba; the type
                                         ' on that row is expected to stay 3.
                                         rel = ConexionDB.addrelTest(r, 50, ids("Test"))
                                     End Sub)
        Assert.Empty(vistos)
        ' Every creation is expected to return a positive id, so none was rejected.
        Assert.True(ids.Values.All(Function(i) i > 0))
        For Each t In {"Curr", "Diag", "Libre", "SIMCE", "Universitario", "PME", "Test", "TP"}
            ' 3 closed plus 1 open question give 4 answer rows and 4 classification rows in each
            ' family's tables.
            Assert.Equal(4L, N(r, $"SELECT COUNT(*) FROM Respuestas{t} WHERE IdPrueba={ids(t)}"))
            Assert.Equal(4L, N(r, $"SELECT COUNT(*) FROM EjesHabs{t} WHERE IdPrueba={ids(t)}"))
        Next
        For Each t In {"Curr", "Diag", "Libre", "SIMCE"}
            ' The stored open question joins as number, points, step and the RTF text decoded with
            ' CAST.
            Assert.Equal("4 2.00 0.50 {\rtf1 P4}", String.Join(" ", BaseDatos.Tabla(r, $"SELECT Pregunta, PMax, Salto, CAST(Enunciado AS CHAR) FROM PregAbtas{t} WHERE IdPrueba={ids(t)}").Rows(0).ItemArray))
        Next
        ' Question 3 is index 2, and 2 mod 5 = 2 marks alternative C.
        Assert.Equal(2L, N(r, $"SELECT C FROM RespuestasCurr WHERE IdPrueba={ids("Curr")} AND Pregunta=3"))
        Assert.Equal(4L, N(r, $"SELECT IdUnidad FROM UnidadesPruebasCurr WHERE IdPrueba={ids("Curr")}"))
        ' The PME row stores one open question and measurement 2.
        Assert.Equal("1 2", String.Join(" ", BaseDatos.Tabla(r, $"SELECT PregA, Medicion FROM PruebasPME WHERE IdPrueba={ids("PME")}").Rows(0).ItemArray))
        Assert.Equal(3L, N(r, $"SELECT PregC FROM PruebasBase WHERE IdPrueba={ids("Base")}"))
        Assert.Equal(80L, N(r, $"SELECT COUNT(*) FROM RespuestasPSU WHERE IdPrueba={ids("PSU")}"))
        ' EjesHabsPSU is expected to copy the ensayo's DistEjesPSU rows one to one.
        Assert.Equal("1 2 2|2 2 1", String.Join("|", BaseDatos.Tabla(r, $"SELECT Pregunta, IdEje, IdArea FROM EjesHabsPSU WHERE IdPrueba={ids("PSU")}").AsEnumerable().Select(Function(f) String.Join(" ", f.ItemArray))))
        ' For PTU, the 3 closed questions land in PregME, and 3 classification rows are created.
        Assert.Equal(3L, N(r, $"SELECT PregME FROM PruebasPTU WHERE IdPrueba={ids("PTU")}"))
        Assert.Equal(3L, N(r, $"SELECT COUNT(*) FROM EjesHabsPTU WHERE IdPrueba={ids("PTU")}"))
        Assert.Equal("7 Diag inst", String.Join(" ", BaseDatos.Tabla(r, $"SELECT Institucional, Nombre FROM PruebasDiag WHERE IdPrueba={alcalde}").Rows(0).ItemArray))
        Assert.True(rel)
        Assert.Equal(3L, N(r, $"SELECT IdTipoTest FROM RelTest WHERE IdPrueba={ids("Test")}"))
    End Sub
    <Fact>
    Public Sub ArchivosBanderasYParametrosDeUnaPrueba()
        Dim r = Colegio("t_i7_banderas")
        Dim pdf = Encoding.ASCII.GetBytes("%PDF-1.4 forma")
        Dim id As Long, ok(2) As Boolean, nulos(1) As Boolean, web(1) As Boolean, banco As Boolean, med As Integer, roman As String, leido As Byte()
        Dim existe(2) As Boolean, p As Estructuras.Prueba
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' A PME prueba with 2 closed questions and no open ones;
                                         ' its id is used for every file and flag call below.
                                         id = Crear(r, "PME", "PME 1", 1, 2)
                                         ' In order: add the PDF, store it again for form 2, and
                                         ' set the web flag to 2. All three are expected to return
                                         ' True.
                                         ok = {ConexionDB.addPruebasPDF(id, "PME", pdf, Nothing, Nothing, Nothing, r), ConexionDB.updatePruebasPDF(id, "PME", 2, pdf, r), ConexionDB.updateAplicableWeb(id, "PME", 2, r)}
                                         ' pdf_null is expected to be True for form 2, which now
                                         ' holds the PDF, and False for form 3.
                                         nulos = {ConexionDB.pdf_null(id, "PME", 2, r), ConexionDB.pdf_null(id, "PME", 3, r)}
                                         ' The second slot is a placeholder, overwritten after the
                                         ' flag is set to 1.
                                         web = {ConexionDB.aplicableWeb(id, "PME", r), False}
                                         banco = ConexionDB.desdeBanco(id, "PME", r)
                                         ' Measurement 2 is read as a number and rendered by
                                         ' Medicion_PME as the roman numeral "II".
                                         med = ConexionDB.getMedicion(r, id)
                                         roman = ConexionDB.Medicion_PME(id, r)
                                         ' nueva returns the filled prueba, so the result must be
                                         ' assigned back to p.
                                         p = p.nueva("PME 1", id, 1, "PME", 1, 2, 60, 100, 1, 0, 2024, False, 2)
                                         ' The bytes read from PDF2 are expected to match the
                                         ' array stored above byte for byte.
                                         leido = p.getPDF("PDF2", r)
                                         ' Expected results: True for the existing name with 1,
                                         ' False with 2, and existeNombre finds the name.
                                         existe = {ConexionDB.valida_prueba("PME", "PME 1", 1, r), ConexionDB.valida_prueba("PME", "PME 1", 2, r), ConexionDB.existeNombre(r, "PME", "PME 1")}
                                         p.Nombre = "PME final"
                                         p.notamin = 3
                                         ' updateParam writes the edited name and minimum grade
                                         ' back to PruebasPME, read as "PME final 3".
                                         p.updateParam(r)
                                         ' Setting the flag to 1 makes aplicableWeb return False.
                                         ConexionDB.updateAplicableWeb(id, "PME", 1, r)
                                         web(1) = ConexionDB.aplicableWeb(id, "PME", r)
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal({True, True, True}, ok)
        Assert.Equal({True, False}, nulos)
        Assert.Equal({True, False}, web)
        Assert.False(banco)
        Assert.Equal((2, "II"), (med, roman))
        Assert.Equal(pdf, leido)
        Assert.Equal({True, False, True}, existe)
        Assert.Equal("PME final 3", String.Join(" ", BaseDatos.Tabla(r, $"SELECT Nombre, NotaMin FROM PruebasPME WHERE IdPrueba={id}").Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub NombreRepetidoNoCreaLaPrueba()
        Dim r = Colegio("t_i7_repetido")
        Dim ids(1) As Long
        ' Both calls use the same name. The second is expected to return 0 and raise one error
        ' text, which ends in "Error: ".
        Dim vistos = Dialogos.Cerrar(Sub() ids = {Crear(r, "Curr", "Curr 1", 2, 2, Nothing, 5, New DataTable), Crear(r, "Curr", "Curr 1", 2, 2, Nothing, 5, New DataTable)})
        Assert.Equal({"Error: El nombre de la prueba ya existe. Error: "}, vistos)
        Assert.Equal(0L, ids(1))
        ' Only the first prueba was inserted.
        Assert.Equal(1L, N(r, "SELECT COUNT(*) FROM PruebasCurr"))
    End Sub

    <Fact>
    Public Sub LibreDeCuatroAlternativasGuardaPautaYPreguntaAbierta()
        Dim r = Colegio("t_i7_libre")
        Dim id As Long
        ' Four alternatives, 3 closed questions and open question 4, so the key has 4 rows of 4
        ' columns.
        Assert.Empty(Dialogos.Cerrar(Sub() id = Crear(r, "Libre", "Libre 4", 1, 3, {4}, 4)))
        ' Skip(1).Prepend(3) puts 3 in place of the selected question number before comparing.
        ' Column D holds 2 because 3 mod 4 = 3, and E, F and H stay 0.
        Assert.Equal("3 0 0 0 2 0 0 0", String.Join(" ", BaseDatos.Tabla(r, $"SELECT Pregunta, A, B, C, D, E, F, H FROM RespuestasLibre WHERE IdPrueba={id} AND Pregunta=4").Rows(0).ItemArray.Skip(1).Prepend(3)))
        Assert.Equal(4L, N(r, $"SELECT COUNT(*) FROM EjesHabsLibre WHERE IdPrueba={id}"))
        ' Only the single open question reaches PregAbtasLibre.
        Assert.Equal(1L, N(r, $"SELECT COUNT(*) FROM PregAbtasLibre WHERE IdPrueba={id}"))
    End Sub

    <Fact>
    Public Sub MiniPSUYPTUSeLeenEnSusTablas()
        Dim r = Colegio("t_i7_mini")
        ' PTU 4 has AplicableWeb and BasePreg set. Eje 5 and area 6 come from the PTU-specific
        ' tables and are tied to question 1.
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasPTU(IdPrueba,Nombre,IdEnsayo,IdProfesor,Fecha,Formas,NotaMin,P4,P7,Anno,PregME,AplicableWeb,BasePreg) VALUES (4,'PTU mini',1,1,'2024-01-01',1,2,60,100,2024,30,1,1);
            INSERT INTO EjesPTU(IdEjes,Nombre,Visible,IdEnsayo) VALUES (5,'Algebra',1,1);
            INSERT INTO AreasPTU(IdArea,Nombre,Visible,IdEjes) VALUES (6,'Ecuaciones',1,5);
            INSERT INTO EjesHabsPTU(IdPrueba,Pregunta,IdEje,IdArea) VALUES (4,1,5,6);")
        Dim flags(1) As Boolean, ejes As DataTable
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' The type "PTUMini" is expected to read both flags from
                                         ' the PruebasPTU row inserted above.
                                         flags = {ConexionDB.aplicableWeb(4, "PTUMini", r), ConexionDB.desdeBanco(4, "PTUMini", r)}
                                         ejes = ConexionDB.loadEjes(r, 4, "PTUMini")
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal({True, True}, flags)
        ' The classification row is expected as question, eje name, eje id, area id and area name.
        Assert.Equal("1 Algebra 5 6 Ecuaciones", String.Join(" ", ejes.Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub AbrirPruebasTPYBaseDesdeSusTablas()
        Dim r = Colegio("t_i7_tpbase")
        ' All three tables hold id 3, so cargarPrueba must choose the table from the type
        ' argument.
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasTP(IdPrueba,Nombre,IDTP_Mod,IdProfesor,Fecha,PregC,PregA,Formas,Institucional) VALUES (3,'TP 1',8,1,'2024-01-01',12,1,2,0);
            INSERT INTO PruebasBase(IdPrueba,Nombre,IdRel,IdProfesor,Fecha,PregC,NAlt) VALUES (3,'Base 1',2,1,'2024-01-01',15,4);
            INSERT INTO PruebasPSU(IdPrueba,Nombre,IdEnsayo,IdProfesor,Fecha,Formas,NotaMin,P4,P7,Anno) VALUES (3,'PSU 3',1,1,'2024-01-01',1,2,60,100,2024);")
        Dim sel As New DataTable
        sel.Columns.Add("Id")
        sel.Rows.Add(3)
        Dim tp, base As Estructuras.Prueba
        Assert.Empty(Dialogos.Cerrar(Sub()
                                         tp = ConexionDB.cargarPrueba(r, 0, sel, "TP")
                                         base = ConexionDB.cargarPrueba(r, 0, sel, "Base")
                                     End Sub))
        ' For TP, Asig is expected to come from IDTP_Mod (8), not from a rel.
        Assert.Equal(("TP 1", 8, 2, 12, 1), (tp.Nombre, tp.Asig, tp.Formas, tp.pregc, tp.prega))
        ' Base is expected to report 1 form, although the inserted row sets no Formas column.
        Assert.Equal(("Base 1", 2, 1, 15), (base.Nombre, base.Asig, base.Formas, base.pregc))
    End Sub

    <Fact>
    Public Sub PruebaInstitucionalYSusCopias()
        Dim manager = Colegio("t_i7_inst_manager")
        Dim cliente = Colegio("t_i7_inst_cliente")
        ' Manager prueba 9 is marked -1 and owns a two-question key. In the client, copy 4 points
        ' to 9 and prueba 5 has 0.
        BaseDatos.Ejecutar(manager, "INSERT INTO PruebasCurr(IdPrueba,Nombre,IdRel,Fecha,Formas,PregC,Institucional) VALUES (9,'Inst',2,'2024-01-01',1,2,-1);
            INSERT INTO RespuestasCurr(IdPrueba,Forma,Pregunta,A,B) VALUES (9,1,1,2,0),(9,1,2,0,2);")
        BaseDatos.Ejecutar(cliente, "INSERT INTO PruebasCurr(IdPrueba,Nombre,IdRel,Fecha,Formas,PregC,Institucional) VALUES (4,'Copia',2,'2024-01-01',1,2,9),(5,'Propia',2,'2024-01-01',1,2,0);")
        Dim p As New Estructuras.Prueba
        ' p wraps client copy 4; its institutional lookups run against the client database.
        p = p.nueva("Copia", 4, 2, "Curr", 1, 2, 60, 100, 1, 0, 2024, False, 2)
        Dim inst, es, num, desde As String, enCliente As Long, pauta As DataTable(), borrada As Boolean
        Dim vistos = Dialogos.Cerrar(Sub()
                                         inst = p.getInstitucional(cliente)
                                         es = CStr(p.EsInstitucional(cliente))
                                         ' A prueba with Institucional 0 is expected to report
                                         ' "0".
                                         num = ConexionDB.numeroInstitucional(5, "Curr", cliente)
                                         ' PruebaEnCliente maps manager id 9 to client copy 4, and
                                         ' IdPruebasDesdeInstitucional gives the same id as text.
                                         enCliente = ConexionDB.PruebaEnCliente(9, "Curr", cliente)
                                         desde = ConexionDB.IdPruebasDesdeInstitucional(9, "Curr", cliente)
                                         ' The institutional id and the manager connection are set
                                         ' before loadPauta. The client has no answer rows, yet
                                         ' the expected key is the manager's.
                                         p.IDInstitucional = CInt(inst)
                                         p.Conexion = manager
                                         pauta = p.loadPauta(cliente)
                                         ' Deleting copy 4 is expected to return True and remove
                                         ' its PruebasCurr row.
                                         borrada = ConexionDB.DelPruebaInstitucional(4, "Curr", cliente)
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal({"9", "9", "0", "4", "4"}, {inst, es, num, CStr(enCliente), desde})
        ' Only question, A and B are compared: question 1 marks A and question 2 marks B.
        Assert.Equal("1 2 0|2 0 2", String.Join("|", pauta(0).AsEnumerable().Select(Function(f) String.Join(" ", f.ItemArray.Take(3)))))
        Assert.True(borrada)
        Assert.Equal(0L, N(cliente, "SELECT COUNT(*) FROM PruebasCurr WHERE IdPrueba=4"))
    End Sub
    ''' <summary>A grid as the editing forms pass it: one row per question, cells as given.</summary>
    Friend Shared Function Grilla(ParamArray filas As Object()()) As DataGridView
        ' Turning off AllowUserToAddRows keeps the grid's blank new row out, so Rows holds only
        ' the given rows.
        Dim g As New DataGridView With {.AllowUserToAddRows = False}
        ' The column count comes from the first row, so filas must have at least one row.
        For k = 0 To filas(0).Length - 1
            g.Columns.Add("c" & k, "c" & k)
        Next
        For Each f In filas
            g.Rows.Add(f)
        Next
        Return g
    End Function

    <Fact>
    Public Sub PautaYClasificacionDeLasPreguntas()
        Dim r = Colegio("t_i7_pauta")
        ' Diag prueba 6 has a two-question key. Eje 3 and habilidad 5 are offered for rel 2
        ' through EjesEnRel and HabsEnRel.
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasDiag(IdPrueba,Nombre,IdRel,IdProfesor,Fecha,PregC,Formas) VALUES (6,'Diag',2,1,'2024-01-01',2,1);
            INSERT INTO RespuestasDiag(IdPrueba,Forma,Pregunta,A,B) VALUES (6,1,1,2,0),(6,1,2,2,0);
            INSERT INTO EjesHabsDiag(IdPrueba,Pregunta) VALUES (6,1),(6,2);
            INSERT INTO Ejes(IdEje,Nombre,Mineduc) VALUES (3,'Lectura',0);
            INSERT INTO EjesEnRel VALUES (3,2);
            INSERT INTO Areas(IdArea,Nombre) VALUES (4,'Inferencia');
            INSERT INTO Habilidades(IdHabilidad,Nombre,Mineduc,PME) VALUES (5,'Analizar',0,1);
            INSERT INTO HabsEnRel VALUES (5,2);
            INSERT INTO OAH(IdOAH,Nombre) VALUES (6,'OAH 6');
            INSERT INTO IndicadorOAH(IdIndicador,Nombre) VALUES (7,'Ind 7');")
        Dim p As New Estructuras.Prueba
        p = p.nueva("Diag", 6, 2, "Diag", 1, 2, 60, 100, 1, 0, 2024, False, 2)
        Dim pauta, porEje As DataTable(), ejes, habs, cbEjes, cbHabs, texto As DataTable
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' One grid per form; each row is the question followed by
                                         ' its alternatives. This replaces the seeded key, so
                                         ' question 2 now marks D.
                                         p.updatePauta(r, {Grilla({1, 0, 2, 0, 0, 0}, {2, 0, 0, 0, 2, 0})})
                                         pauta = p.loadPauta(r)
                                         ' Columns are question, blank, eje id and area id.
                                         ' Question 2 gets 1 and 1, which read back as
                                         ' "Transversal" in both name columns.
                                         p.updateEjes(r, Grilla({1, "", 3, 4}, {2, "", 1, 1}))
                                         ' Columns are question, blank, habilidad 5, OAH 6, two
                                         ' blanks and indicator 7.
                                         p.updateHabs(r, Grilla({1, "", 5, 6, "", "", 7}, {2, "", 5, 6, "", "", 7}))
                                         ' Filtering by eje 3 keeps only question 1, the one
                                         ' classified under it.
                                         porEje = p.loadPauta(r, 3, "Eje")
                                         ejes = p.loadEjes(r)
                                         habs = p.loadHabs(r)
                                         texto = p.loadTipoTexto(r)
                                         cbEjes = p.loadCbEjes(r)
                                         cbHabs = p.loadCbHabs(r)
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal("1 0 2 0 0 0|2 0 0 0 2 0", String.Join("|", pauta(0).AsEnumerable().Select(Function(f) String.Join(" ", f.ItemArray))))
        Assert.Equal(1, porEje(0).Rows.Count)
        Assert.Equal("1 Lectura 3 4 Inferencia|2 Transversal 1 1 Transversal", String.Join("|", ejes.AsEnumerable().Select(Function(f) String.Join(" ", f.ItemArray))))
        ' Row 1 is question 2; DBNull cells are dropped before joining.
        Assert.Equal("2 Analizar 5 6 OAH 6 7 Ind 7", String.Join(" ", habs.Rows(1).ItemArray.Where(Function(v) Not IsDBNull(v))))
        ' No tipo texto rows exist for this prueba.
        Assert.Equal(0, texto.Rows.Count)
        ' The combo sources list the eje and habilidad offered for rel 2, as name followed by id.
        Assert.Equal("Lectura 3", String.Join(" ", cbEjes.Rows(0).ItemArray))
        Assert.Equal("Analizar 5", String.Join(" ", cbHabs.Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub ObjetivosTipoTextoYUnidadesDeUnaCurricular()
        Dim r = Colegio("t_i7_oae")
        ' Curr prueba 8 has question 1 with tipo texto 2 and cognitive skill 3. OAE 4 is linked
        ' only through unit 9, which is attached to this prueba.
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasCurr(IdPrueba,Nombre,IdRel,IdProfesor,Fecha,PregC,Formas) VALUES (8,'Curr',2,1,'2024-01-01',1,1);
            INSERT INTO EjesHabsCurr(IdPrueba,Pregunta,IdTipoTexto,IDHabilidadCognitiva) VALUES (8,1,2,3);
            INSERT INTO OAE(IdOAE,Nombre,Detalle,Mineduc) VALUES (4,'OA 4','Leer',1);
            INSERT INTO IndicadoresEvaluacion(IdIndicador,Nombre,Detalle) VALUES (5,'IE 5','Identifica');
            INSERT INTO Unidades(IdUnidad,IdRel,Nombre) VALUES (9,2,'Cuentos');
            INSERT INTO RelUnidadOAE VALUES (9,4);
            INSERT INTO UnidadesPruebasCurr VALUES (8,9);
            INSERT INTO TipoTexto VALUES (2,'Narrativo');
            INSERT INTO HabilidadCognitiva(IDHabilidadCognitiva,Nombre) VALUES (3,'Recordar');")
        Dim p As New Estructuras.Prueba
        p = p.nueva("Curr", 8, 2, "Curr", 1, 2, 60, 100, 1, 0, 2024, False, 1)
        Dim ejes, texto, cognitiva, cb As DataTable
        Dim vistos = Dialogos.Cerrar(Sub()
                                         ' The prueba's units are loaded into p before the OAE
                                         ' grid is saved and the OAE combo is read.
                                         p.Unidades = p.loadUnidades(r)
                                         ' Columns are question, blank, OAE 4, three blanks and
                                         ' indicator 5.
                                         p.updateOAE(r, Grilla({1, "", 4, "", "", "", 5}))
                                         ejes = p.loadEjes(r)
                                         texto = p.loadTipoTexto(r)
                                         cognitiva = p.loadHabilidadCognitiva(r)
                                         cb = p.loadCbEjes(r)
                                     End Sub)
        Assert.Empty(vistos)
        ' The row is expected as question, OAE name, OAE id, detail, indicator name, indicator
        ' detail and indicator id.
        Assert.Equal("1 OA 4 4 Leer IE 5 Identifica 5", String.Join(" ", ejes.Rows(0).ItemArray))
        Assert.Equal("1 Narrativo 2", String.Join(" ", texto.Rows(0).ItemArray))
        Assert.Equal("1 Recordar 3", String.Join(" ", cognitiva.Rows(0).ItemArray))
        ' The combo lists OA 4, which is reachable only through unit 9 of this prueba.
        Assert.Equal("OA 4 4", String.Join(" ", cb.Rows(0).ItemArray))
    End Sub

    <Fact>
    Public Sub ClasificacionTPGuardaObjetivosYCriterios()
        Dim r = Colegio("t_i7_tp")
        ' TP prueba 2 has one question. Criterion 5 belongs to learning outcome 4, and its table
        ' name is backtick-quoted because it contains an accented letter.
        BaseDatos.Ejecutar(r, "INSERT INTO PruebasTP(IdPrueba,Nombre,IDTP_Mod,IdProfesor,Fecha,PregC,Formas) VALUES (2,'TP',1,1,'2024-01-01',1,1);
            INSERT INTO EjesHabsTP(IdPrueba,Pregunta) VALUES (2,1);
            INSERT INTO TP_OA(IDTP_OA,Clave,Detalle,Tipo) VALUES (3,'OA3','Soldar',1);
            INSERT INTO TP_AprendizajeEsperado(TP_IDAE,Clave,Detalle) VALUES (4,'AE4','Unir');
            INSERT INTO `TP_CriteriosEvaluación`(TP_IDCE,Clave,Detalle,TP_IDAE) VALUES (5,'CE5','Limpio',4);")
        Dim p As New Estructuras.Prueba
        p = p.nueva("TP", 2, 1, "TP", 1, 2, 60, 100, 1, 0, 2024, False, 1)
        Dim ejes, habs As DataTable
        Assert.Empty(Dialogos.Cerrar(Sub()
                                         ' Columns are question, blank and TP objective id 3.
                                         p.updateEjesTP(r, Grilla({1, "", 3}))
                                         ' For TP, updateHabs reads the learning outcome from the
                                         ' third cell and the criterion from the fifth.
                                         p.updateHabs(r, Grilla({1, "", 4, "", 5}))
                                         ejes = p.loadEjes(r)
                                         habs = p.loadHabs(r)
                                     End Sub))
        Assert.Equal("1 OA3 3 Soldar", String.Join(" ", ejes.Rows(0).ItemArray))
        ' The row is expected as question, outcome key, id and detail, followed by the criterion
        ' id, key and detail.
        Assert.Equal("1 AE4 4 Unir 5 CE5 Limpio", String.Join(" ", habs.Rows(0).ItemArray))
    End Sub
End Class
