' Runs MySQL report queries over test results, per-test detail and question tables, and returns
' them as DataTables, integers or strings for the reports. Per-test tables are named by appending
' TipoPrueba to a prefix such as "Resultados", "DetalleAlumno" or "EjesHabs", passed through
' Identificador and spliced into the SQL; every other value is bound as a parameter.
' Comma-separated id lists go through MarcadoresLista and AgregarLista, which must get the same
' prefix and string so the placeholders and parameters match. Some methods reuse the class-level
' cn, cmd and da and others create local ones, so the shared ones carry parameters and connection
' strings from one call to the next. Errors are caught inside each method and shown in a message
' box or turned into a default value.
Imports MySql.Data.MySqlClient
Partial Public Class ConexionDB

    'DECLARO LAS VARIABLES QUE USARAN LAS FUNCIONES PARA LA CONEXION A LA BD

    Private Shared Function MarcadoresLista(ByVal prefijo As String, ByVal valores As String) As String
        ' A Nothing list is treated as empty, and splitting an empty string still yields one
        ' element, so the result is never empty: "" gives the single placeholder "@Lista0".
        Dim partes() As String = If(valores, "").Split(","c)
        Dim nombres(partes.Length - 1) As String
        For i As Integer = 0 To partes.Length - 1
            nombres(i) = "@" & prefijo & i
        Next
        ' For prefijo "Lista" and valores "3, 7, 9" the result is "@Lista0, @Lista1, @Lista2",
        ' ready to sit inside an SQL IN (...).
        Return String.Join(", ", nombres)
    End Function

    ''' <summary>
    ''' Binds one parameter per comma-separated item, using the same split and index as
    ''' MarcadoresLista, so both must get the same prefijo and valores or the names will not match.
    ''' Each item is trimmed, so "3, 7" binds "3" and "7".
    ''' </summary>
    Private Shared Sub AgregarLista(ByVal comando As MySqlCommand, ByVal prefijo As String, ByVal valores As String)
        Dim partes() As String = If(valores, "").Split(","c)
        For i As Integer = 0 To partes.Length - 1
            comando.Parameters.AddWithValue("@" & prefijo & i, partes(i).Trim())
        Next
    End Sub

    ''' <summary>
    ''' Returns one row for a course with its name, the average PS of its students on the test,
    ''' counts of students in PS bands and the number of rows with a non-null B. Students are
    ''' matched through the distinct IdAlumno/IdCurso pairs of RelAlumCur for that course, so a
    ''' student listed twice is not counted twice.
    ''' </summary>
    Public Shared Function SIPPSUResultadoCurso(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal Idcurso As String) As DataTable


        Dim recorte As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        ' CommandTimeout is in seconds, so 999999 lets a query run for about eleven and a half
        ' days before the driver gives up.
        cmd.CommandTimeout = 999999

        ' Column '600' counts PS of 600 and up, '500' counts 500 to 599, '400' counts 450 to 499
        ' and '450' counts below 450. Each count repeats the course join, so all four reuse
        ' @IdCurso and @IdPrueba.
        cmd.CommandText = "Select CU.Nombre, avg(PS) as 'Promedio'" + vbCrLf +
        ", (select count(*) from " + Identificador("Resultados" + TipoPrueba) + " R inner join (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC On R.IdAlumno = AC.IdAlumno where R.IdPrueba = @IdPrueba And AC.IdCurso=@IdCurso and PS > 599) as '600'" + vbCrLf +
        ", (select count(*) from " + Identificador("Resultados" + TipoPrueba) + " R inner join (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC On R.IdAlumno = AC.IdAlumno where R.IdPrueba = @IdPrueba And AC.IdCurso=@IdCurso and PS > 499 and PS < 600) as '500'" + vbCrLf +
        ", (select count(*) from " + Identificador("Resultados" + TipoPrueba) + " R inner join  (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC On R.IdAlumno = AC.IdAlumno where R.IdPrueba = @IdPrueba And AC.IdCurso=@IdCurso and PS > 449 and PS < 500) as '400'" + vbCrLf +
        ", (select count(*) from " + Identificador("Resultados" + TipoPrueba) + " R inner join  (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC On R.IdAlumno = AC.IdAlumno where R.IdPrueba = @IdPrueba And AC.IdCurso=@IdCurso and PS < 450) as '450'" + vbCrLf +
        ", count(B) as 'Cantidad' FROM " + Identificador("Resultados" + TipoPrueba) + " R inner join (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC" +
        " On R.IdAlumno = AC.IdAlumno inner join Cursos CU on CU.IdCurso = AC.IdCurso where R.IdPrueba = @IdPrueba And AC.IdCurso=@IdCurso"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            ' cmd is shared by the class, so its parameters from a previous call must be cleared
            ' before these are added, or a duplicate name would be bound.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdCurso", Idcurso)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            da.SelectCommand = cmd
            ' Fill opens the closed connection itself and closes it afterwards, so no explicit
            ' Open is needed here.
            da.Fill(recorte)
        Catch ex As Exception

            ' The error is only shown; the caller still gets the table, which is empty or only
            ' partly filled.
            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Returns the course's average PS on the test from the fixed ResultadosPSU table, as a whole
    ''' number, or 0 when anything fails.
    ''' </summary>
    Public Shared Function SIPPSUResultadoCursoenPSU(ByVal ruta As String, ByVal IdPrueba As String, ByVal Idcurso As String) As Integer
        Dim resultado As Integer = 0

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' The course filter matches the one in SIPPSUResultadoCurso, so both methods average over
        ' the same students.
        cmd.CommandText = "Select avg(PS) from ResultadosPSU R" +
          " inner join (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC On R.IdAlumno = AC.IdAlumno where R.IdPrueba = @IdPrueba And AC.IdCurso=@IdCurso"

        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdCurso", Idcurso)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)


            ' ExecuteScalar needs an open connection, unlike the adapter's Fill.
            cn.Open()

            ' The average comes back as a decimal, and CInt rounds its text to the nearest integer
            ' with ties to even, so 523.4 gives 523 and 522.5 gives 522. With no matching rows the
            ' average is NULL, its text is empty, and CInt throws, which lands in the catch.
            resultado = CInt(cmd.ExecuteScalar().ToString)
            cn.Close()

        Catch ex As Exception

            ' No message is shown here; a failed query and a course with no results both return 0,
            ' so callers cannot tell them apart.
            resultado = 0
            cn.Close()

        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Local cn, cmd and da shadow the class-level ones, so this query does not share parameters or
    ''' connection state with other calls.
    ''' </summary>
    Public Shared Function SIPESHCurso(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal Idcurso As String, ByVal tipo As String, ByVal id As String) As DataTable
        'esta funcion es llamada cuando se desea saber el rendimiento por esh de un curso 
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        Dim resAlum As New DataTable

        ' The inner query sums B and T per student over the detail rows of the given Tipo whose Id
        ' is in the list, limited to the course. The outer query then gives the average, maximum
        ' and minimum of those per-student B sums, a per-student T as total, and the number of
        ' students as Cantidad. For id "2, 5" the IN clause becomes "@Lista0, @Lista1".
        cmd.CommandText = "select avg(B) as B, max(B) as Maximo, min(B) as Minimo, T as total, count(B) as 'Cantidad' from (Select sum(R.B) as B, sum(R.T) as T FROM " + Identificador("DetalleAlumno" + TipoPrueba) + " R join (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC On R.IdAlumno = AC.IdAlumno where R.IdPrueba = @IdPrueba AND Tipo = @Tipo AND Id in (" + MarcadoresLista("Lista", id) + ")  And AC.IdCurso=@IdCurso Group by R.IdAlumno) as A"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdCurso", Idcurso)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            cmd.Parameters.AddWithValue("@Tipo", tipo)
            ' Must use the same "Lista" prefix and the same id string that built the command text
            ' above, so every placeholder gets a value.
            AgregarLista(cmd, "Lista", id)

            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception

            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Computes the same figures as SIPESHCurso, but with no course join, over every student with
    ''' detail rows for the test.
    ''' </summary>
    Public Shared Function SIPESHColegio(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal tipo As String, ByVal id As String) As DataTable
        'esta funcion es llamada cuando se desea saber el rendimiento por esh de un colegio 
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        Dim resAlum As New DataTable
        cmd.CommandText = "select avg(B) as B, max(B) as Maximo, min(B) as Minimo, T as total, count(B) as 'Cantidad' from (Select sum(R.B) as B, sum(R.T) as T FROM " + Identificador("DetalleAlumno" + TipoPrueba) + " R where R.IdPrueba = @IdPrueba AND Tipo = @Tipo AND Id in (" + MarcadoresLista("Lista", id) + ") Group by R.IdAlumno) as A"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            cmd.Parameters.AddWithValue("@Tipo", tipo)
            AgregarLista(cmd, "Lista", id)

            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception

            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Returns one row per OAE category with its id, its name and the sorted list of question
    ''' numbers linked to it through the test's EjesHabs table.
    ''' </summary>
    Public Shared Function SIPCategoriasPreguntas(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String) As DataTable
        'una funcion para listar las categorias con sus respectivas preguntas por categoria
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim resAlum As New DataTable
        ' GROUP_CONCAT(' ', Pregunta ...) puts a space before each number and MySQL joins the
        ' values with commas, so questions 1, 4 and 9 come out as " 1, 4, 9". The inner ORDER BY
        ' has no effect on that order; the ORDER BY inside GROUP_CONCAT sets it.
        cmd.CommandText = "Select IdOAE,OAE, GROUP_CONCAT(' ', Pregunta ORDER BY Pregunta) as Preguntas from (SELECT EH.Pregunta,OAE.Nombre AS OAE, OAE.IdOAE,OAE.Detalle,I.Nombre ,I.Detalle as DetalleI ,I.IdIndicador FROM " + Identificador("EjesHabs" + TipoPrueba) + " EH, OAE,IndicadoresEvaluacion I" + _
" WHERE OAE.IdOAE = EH.IdOAE AND EH.IdIndicador=I.IdIndicador AND EH.IdPrueba = @IdPrueba ORDER BY Pregunta ASC) as A Group by IdOAE order by OAE"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)

            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception

            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Uses the same joins and filters as SIPCategoriasPreguntas but returns each category's name
    ''' and Detalle, so the rows of both results line up by OAE name.
    ''' </summary>
    Public Shared Function SIPCategoriasDescripcion(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String) As DataTable
        'una funcion para listar las categorias con sus respectivas descripciones
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim resAlum As New DataTable
        cmd.CommandText = "Select OAE, Detalle from (SELECT EH.Pregunta,OAE.Nombre AS OAE, OAE.IdOAE,OAE.Detalle,I.Nombre ,I.Detalle as DetalleI ,I.IdIndicador FROM " + Identificador("EjesHabs" + TipoPrueba) + " EH, OAE,IndicadoresEvaluacion I" + _
" WHERE OAE.IdOAE = EH.IdOAE AND EH.IdIndicador=I.IdIndicador AND EH.IdPrueba = @IdPrueba ORDER BY Pregunta ASC) as A Group by IdOAE order by OAE"

        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)

            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception

            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Counts a course's students on the test in three bands by the percentage of puntajeMaximo
    ''' their B represents, plus the total number of non-null B values.
    ''' </summary>
    Public Shared Function BajoMedioAltoCursoA(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal Idcurso As String, ByVal puntajeMaximo As Integer) As DataTable
        'esta funcion es llamada cuando se desea saber los Bajo, medio o alto de un curso 
        Dim recorte As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' puntajeMaximo is an Integer, so it is written straight into the SQL. The percentage is
        ' B*100/puntajeMaximo: with puntajeMaximo 80, B = 24 gives 30 (Bajo), B = 30 gives 37.5
        ' (Medio) and B = 36 gives 45 (Alto). With puntajeMaximo 0, MySQL's division yields NULL,
        ' so no band is counted while total still is.
        cmd.CommandText = "Select count( CASE WHEN (B*100/" & puntajeMaximo & ") < 31 then 1 else null end) as Bajo, count( CASE WHEN (B*100/" & puntajeMaximo & ") >= 31 AND (B*100/" & puntajeMaximo & ") < 44 then 1 else null end) as Medio, count( CASE WHEN (B*100/" & puntajeMaximo & ") >= 44 then 1 else null end) as Alto, count(B) as total" +
         " FROM " + Identificador("Resultados" + TipoPrueba) + " R inner join (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC" +
         " On R.IdAlumno = AC.IdAlumno inner join Cursos CU on CU.IdCurso = AC.IdCurso where R.IdPrueba = @IdPrueba And AC.IdCurso=@IdCurso"

        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            ' Cleared because cmd and da are the class-level ones reused by other methods.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdCurso", Idcurso)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return recorte
    End Function
    ''' <summary>
    ''' Gives the same Bajo, Medio, Alto and total counts as BajoMedioAltoCursoA over every result
    ''' row of the test, with no course filter.
    ''' </summary>
    Public Shared Function BajoMedioAltoColegioA(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal puntajeMaximo As Integer) As DataTable
        'esta funcion es llamada cuando se desea saber los Bajo, medio o alto de un colegio 
        Dim recorte As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "Select count( CASE WHEN (B*100/" & puntajeMaximo & ") < 31 then 1 else null end) as Bajo, count( CASE WHEN (B*100/" & puntajeMaximo & ") >= 31 AND (B*100/" & puntajeMaximo & ") < 44 then 1 else null end) as Medio, count( CASE WHEN (B*100/" & puntajeMaximo & ") >= 44 then 1 else null end) as Alto, count(B) as total" +
         " FROM " + Identificador("Resultados" + TipoPrueba) + " R where R.IdPrueba = @IdPrueba"

        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Returns the summed B and T of one student over detail rows of the given Tipo whose Id is in
    ''' the list, grouped by that student, so there is one row, or none if nothing matches.
    ''' </summary>
    Public Shared Function SIPESHAlumno(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal Idcurso As String, ByVal tipo As String, ByVal id As String, ByVal idalumno As String) As DataTable
        'esta funcion es llamada cuando se desea saber el rendimiento por esh de un Alumno 
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        Dim resAlum As New DataTable
        ' The student is filtered directly by IdAlumno; no course join is made.
        cmd.CommandText = "Select sum(R.B) as B, sum(R.T) as T, R.IdAlumno FROM " + Identificador("DetalleAlumno" + TipoPrueba) + " R" + _
            " where R.IdPrueba = @IdPrueba AND Tipo = @Tipo AND Id in (" + MarcadoresLista("Lista", id) + ")  And R.IdAlumno=@IdAlumno Group by R.IdAlumno"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            cmd.Parameters.AddWithValue("@Tipo", tipo)
            cmd.Parameters.AddWithValue("@IdAlumno", idalumno)
            AgregarLista(cmd, "Lista", id)

            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception

            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Lists a course's students with their name, id and B on the test, lowest B first.
    ''' </summary>
    Public Shared Function SIPAlumnosOrdenados(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal Idcurso As String) As DataTable
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        Dim resAlum As New DataTable
        ' Joining RelAlumCur without DISTINCT can repeat a student who has several rows for the
        ' course; GROUP BY IdAlumno folds those repeats into one row.
        cmd.CommandText = "select A.Nombre, A.IdAlumno, B from Alumnos as A inner join " + Identificador("Resultados" + TipoPrueba) + " as R on R.IdAlumno=A.IdAlumno inner" + _
                            " join RelAlumCur on R.IdAlumno=RelAlumCur.IdAlumno where RelAlumCur.IdCurso=@IdCurso and R.IdPrueba= @IdPrueba" + _
                            " group by IdAlumno order by B"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdCurso", Idcurso)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)

            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception

            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function
    ''' <summary>
    ''' Lists a course's students alphabetically with their percentage score, correct answers,
    ''' answer string and form, then labels each row with a level by comparing the rounded
    ''' percentage against the three cut-offs.
    ''' </summary>
    Public Shared Function JaldaviaAlumnosOrdenados(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal Idcurso As String, ByVal puntajeMaximo As Integer, ByVal Corte1 As Integer, ByVal corte2 As Integer, ByVal corte3 As Integer) As DataTable
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        Dim resAlum As New DataTable
        ' Rango is returned as a single space so the table already has a column at index 4 for the
        ' loop to fill; Rendimiento at index 2 arrives as a decimal percentage.
        cmd.CommandText = "select A.Nombre, A.IdAlumno,(B*100)/" & puntajeMaximo & " as Rendimiento, B as Correctas,' ' as Rango, R.Respuesta, R.Forma from Alumnos as A inner" + _
                            " join " + Identificador("Resultados" + TipoPrueba) + " as R on R.IdAlumno=A.IdAlumno inner" + _
                            " join RelAlumCur on R.IdAlumno=RelAlumCur.IdAlumno where RelAlumCur.IdCurso=@IdCurso and R.IdPrueba= @IdPrueba" + _
                            " group by IdAlumno order by A.Nombre"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdCurso", Idcurso)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)

            da.SelectCommand = cmd
            da.Fill(recorte)
            ' Runs inside the Try, so a failure on one row stops the loop: earlier rows keep their
            ' labels and later ones keep the blank Rango.
            For i As Integer = 0 To recorte.Rows.Count - 1
                Dim rendimiento As Integer = 0
                ' CInt rounds to the nearest integer with ties to even, and the value is written
                ' back so the shown percentage is whole: with puntajeMaximo 60 and 41 correct,
                ' 68.33 becomes 68. A NULL Rendimiento makes CInt throw.
                rendimiento = CInt(recorte.Rows(i).Item(2))
                recorte.Rows(i).Item(2) = rendimiento
                Dim rango As String = ""

                ' Each failed test means the value is at least the previous cut-off, so every row
                ' gets exactly one label. With cut-offs 50, 70 and 85, a score of 68 is
                ' Bueno-free: it falls in [50, 70) and is labelled Aceptable, while 72 is Bueno
                ' and 90 is Muy Bueno.
                If rendimiento < Corte1 Then
                    recorte.Rows(i).Item(4) = "Insuficiente"
                ElseIf rendimiento >= Corte1 And rendimiento < corte2 Then
                    recorte.Rows(i).Item(4) = "Aceptable"
                ElseIf rendimiento >= corte2 And rendimiento < corte3 Then
                    recorte.Rows(i).Item(4) = "Bueno"
                ElseIf rendimiento >= corte3 Then
                    recorte.Rows(i).Item(4) = "Muy Bueno"
                End If

            Next
        Catch ex As Exception

            ' The table is still returned, with whatever rows were already rounded and labelled.
            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Returns a single row with one value of the "Id" + esh column, the questions whose value of
    ''' that column is in the IdESH list, and their count. The query uses aggregates without GROUP
    ''' BY, so every matching question lands in that one row.
    ''' </summary>
    Public Shared Function SIPESHPreguntas(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal esh As String, ByVal IdESH As String) As DataTable
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        Dim resAlum As New DataTable
        ' The column name is built the same way as the table name: esh = "X" gives column IdX in
        ' table "EjesHabs" + TipoPrueba. Only the values of the list are bound as parameters.
        cmd.CommandText = "Select " + Identificador("Id" + esh) + ", GROUP_CONCAT(' ', Pregunta), count(*) as Preguntas from (SELECT Pregunta, " + Identificador("Id" + esh) + " FROM " + Identificador("EjesHabs" + TipoPrueba) + " WHERE " + Identificador("Id" + esh) + " in (" + MarcadoresLista("Lista", IdESH) + ") AND IdPrueba = @IdPrueba ORDER BY Pregunta ASC) as A"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            AgregarLista(cmd, "Lista", IdESH)

            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception

            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Returns the uppercased character a student gave for one question, read from the student's
    ''' answer string for the test.
    ''' </summary>
    Public Shared Function SIPContestoAlumnoPregunta(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String,
                                                ByVal IdAlumno As String, ByVal Pregunta As String) As String
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim RespuestaAlumno As String

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        Dim respuestas As New DataTable
        ' SUBSTRING positions start at 1, so Pregunta is the question number as a position: for
        ' Respuesta "abCd" and Pregunta "3" the result is "C".
        cmd.CommandText = "Select upper(SUBSTRING(Respuesta,@Pregunta,1)) FROM " + Identificador("Resultados" + TipoPrueba) + " where IdPrueba = @IdPrueba And IdAlumno=@IdAlumno"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Pregunta", Pregunta)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            cmd.Parameters.AddWithValue("@IdAlumno", IdAlumno)
            cn.Open()
            ' When the student has no result row, ExecuteScalar returns Nothing and ToString
            ' throws, which leads to the catch and an empty answer.
            RespuestaAlumno = cmd.ExecuteScalar().ToString
            cn.Close()
        Catch ex As Exception

            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")
            ' An empty string stands for both a failed query and a missing answer.
            RespuestaAlumno = ""
            cn.Close()

        End Try
        Return RespuestaAlumno
    End Function

    ''' <summary>
    ''' Returns how many of a course's students answered one question with the given key (Buenas)
    ''' and how many students were read (Total).
    ''' </summary>
    Public Shared Function SIPRendimientoPreguntaCurso(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal Idcurso As String, ByVal Correcta As String, ByVal Pregunta As String) As DataTable
        Dim recorte As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        ' Each student's character at position Pregunta is uppercased before it is compared with
        ' @Correcta, scoring 1 on a match and 0 otherwise; a shorter answer string gives an empty
        ' character, which scores 0.
        cmd.CommandText = "Select SUM(IF(upper(SUBSTRING(R.Respuesta,@Pregunta,1)) = @Correcta, 1, 0)) as Buenas , count(*) as Total FROM " + Identificador("Resultados" + TipoPrueba) + " R" +
        " inner join (Select distinct IdAlumno, IdCurso from RelAlumCur where IdCurso = @IdCurso) AC" +
        " On R.IdAlumno = AC.IdAlumno inner join Cursos CU on CU.IdCurso = AC.IdCurso where R.IdPrueba = @IdPrueba And AC.IdCurso=@IdCurso"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Pregunta", Pregunta)
            cmd.Parameters.AddWithValue("@Correcta", Correcta)
            cmd.Parameters.AddWithValue("@IdCurso", Idcurso)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Does the same count as SIPRendimientoPreguntaCurso over every result row of the test, with
    ''' no course filter.
    ''' </summary>
    Public Shared Function SIPRendimientoPreguntaColegio(ByVal ruta As String, ByVal TipoPrueba As String, ByVal IdPrueba As String, ByVal Correcta As String, ByVal Pregunta As String) As DataTable
        Dim recorte As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        cmd.CommandText = "Select SUM(IF(upper(SUBSTRING(R.Respuesta,@Pregunta,1)) = @Correcta, 1, 0)) as Buenas , count(*) as Total FROM " + Identificador("Resultados" + TipoPrueba) + " R" +
        " where R.IdPrueba = @IdPrueba"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Pregunta", Pregunta)
            cmd.Parameters.AddWithValue("@Correcta", Correcta)
            cmd.Parameters.AddWithValue("@IdPrueba", IdPrueba)
            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")
        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Returns every subject type with its id and name.
    ''' </summary>
    Public Shared Function loadTipoAsig(ByVal ruta As String) As DataTable
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        Dim resAlum As New DataTable
        cmd.CommandText = "select IdTipo, Nombre from TipoAsignatura"
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()

            da.SelectCommand = cmd
            da.Fill(recorte)
        Catch ex As Exception

            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")

        End Try
        Return recorte
    End Function

    ''' <summary>
    ''' Returns the Tipo of one subject, or 0 when the query fails or no value comes back.
    ''' </summary>
    Public Shared Function TipoAsignatura(ByVal ruta As String, ByVal IdAsignatura As Integer) As Integer
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Dim recorte As New DataTable
        Dim resultado As Integer = 0

        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' IdAsignatura is an Integer, so only a number can be concatenated into the SQL.
        cmd.CommandText = "Select Tipo FROM Asignaturas where IdAsignatura = " & IdAsignatura
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try
            cmd.Parameters.Clear()
            cn.Open()
            ' A missing row makes ExecuteScalar return Nothing and ToString throw; a NULL Tipo
            ' gives empty text that CInt cannot convert. Both end in the catch.
            resultado = CInt(cmd.ExecuteScalar().ToString)
            cn.Close()
        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), vbCritical, "Error")
            ' Tipo 0 is returned for every failure, so it cannot be told apart from a stored 0.
            resultado = 0
            cn.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Sets Activo to estado on every subject whose Tipo equals idTipo, through the class-level
    ''' connection and command.
    ''' </summary>
    Public Shared Sub updateTipoAsignaturas(ByVal idTipo As Integer, ByVal estado As Boolean, ByVal rutacn As String)
        'esta funcion es llamada cuando se desea cambiar el estado de alguna asignatura

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "UPDATE Asignaturas SET Activo = @Activo WHERE Tipo = @Tipo"
        ' The shared command still holds parameters from the last method that used it, so they are
        ' cleared before @Activo and @Tipo are bound.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Activo", estado)
        cmd.Parameters.AddWithValue("@Tipo", idTipo)
        '  la conexion con la BD en una Instrucciones Try - Catch para capturar errores
        Try

            ' Only the open, execute and close steps are inside the Try; on failure the message is
            ' shown and the connection is closed, and nothing is returned to say whether any row
            ' changed.
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al editar la asignatura en la base de datos. Error: " & ErrorToString(), vbCritical, "Error")
            cn.Close()
        End Try
    End Sub

End Class
