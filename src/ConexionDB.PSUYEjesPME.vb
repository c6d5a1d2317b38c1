' Queries and seeds a MySQL database of learning outcomes, evaluation criteria, axis catalogs,
' student lists and PSU test results, returning DataTables or single values. Every method reuses
' the same cn and cmd objects: it sets the connection string from its argument and replaces cmd's
' text and parameters before running, so a call never depends on the previous call's query but
' calls must not interleave. Table loaders show a message box on error and return whatever rows
' were loaded, while the scalar helpers swallow errors and return their starting value.
' AgregarEjesPME instead reports failure through its Boolean result.
Imports MySql.Data.MySqlClient
Partial Public Class ConexionDB


    ''' <summary>
    ''' Returns the TP_AprendizajeEsperado rows for module IDTP_Mod ordered by Clave. If none exist,
    ''' it falls back to the single active row with TP_IDAE = 1.
    ''' </summary>
    Public Shared Function loadAEACT(rutacn As String, IDTP_Mod As Integer) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' The timeout is set on the shared command, so it also stays in force for later methods
        ' that do not set their own.
        cmd.CommandTimeout = 999999

        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "SELECT AE.TP_IDAE, AE.Clave, AE.Detalle, AE.Activo FROM TP_AprendizajeEsperado as AE WHERE AE.IDTP_Mod =  @IDTP_Mod ORDER BY AE.Clave ASC"
        Try
            cn.Open()
            ' Parameters are cleared first because cmd keeps those added by whichever method ran
            ' before.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IDTP_Mod", IDTP_Mod)

            ' Ejecutamos la consulta y llenamos el DataTable
            dt.Load(cmd.ExecuteReader())
            cn.Close()

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar AE en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")

            ' Si la conexión se encuentra abierta se cierra
            cn.Close()
            ' An error in the first query returns the empty table without trying the fallback
            ' query.
            Return dt
        End Try

        ' Si el datatable esta vacio se toma la AE transversal (TP_IDAE = 1) activa
        If dt.Rows.Count < 1 Then
            ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
            cmd.CommandText = "SELECT AE.TP_IDAE, AE.Clave, AE.Detalle, AE.Activo FROM TP_AprendizajeEsperado as AE WHERE AE.TP_IDAE =  1 and AE.Activo=1 ORDER BY AE.Clave ASC"

            Try
                cn.Open()
                ' The fallback query has no parameters, and clearing here stops the @IDTP_Mod
                ' value from lingering on cmd.
                cmd.Parameters.Clear()
                ' Ejecutamos la consulta y llenamos el DataTable
                dt.Load(cmd.ExecuteReader())
                cn.Close()

            Catch ex As Exception
                MsgBox("Se produjo un error al cargar AE en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")

                ' Si la conexión se encuentra abierta se cierra
                cn.Close()
                Return dt
            End Try
        End If

        Return dt
    End Function


    ''' <summary>
    ''' Returns the active TP_CriteriosEvaluación rows for outcome TP_IDAE. It follows the same
    ''' pattern as loadAEACT: if none are found, it loads the row with TP_IDCE = 1.
    ''' </summary>
    Public Shared Function loadCEACT(rutacn As String, TP_IDAE As Integer) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "SELECT CE.TP_IDCE, CE.Clave, CE.Detalle, CE.Activo FROM TP_CriteriosEvaluación as CE WHERE CE.TP_IDAE =  @TP_IDAE and CE.Activo = 1 ORDER BY CE.Clave ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@TP_IDAE", TP_IDAE)

            ' Ejecutamos la consulta y llenamos el DataTable
            dt.Load(cmd.ExecuteReader())
            cn.Close()

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar AE en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")

            ' Si la conexión se encuentra abierta se cierra
            cn.Close()
            Return dt
        End Try

        ' Si el datatable esta vacio se toma el CE transversal (TP_IDCE = 1)
        If dt.Rows.Count < 1 Then
            ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
            cmd.CommandText = "SELECT CE.TP_IDCE, CE.Clave, CE.Detalle, CE.Activo FROM TP_CriteriosEvaluación as CE WHERE CE.TP_IDCE =  1 ORDER BY CE.Clave ASC"

            Try
                cn.Open()
                cmd.Parameters.Clear()
                ' Ejecutamos la consulta y llenamos el DataTable
                dt.Load(cmd.ExecuteReader())
                cn.Close()

            Catch ex As Exception
                MsgBox("Se produjo un error al cargar AE en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")

                ' Si la conexión se encuentra abierta se cierra
                cn.Close()
                Return dt
            End Try
        End If

        Return dt
    End Function


    ''' <summary>
    ''' Seeds axis and sub-axis rows through insEjePME, insSEjePME and insHabPME in a fixed order,
    ''' returning True only if every call completes.
    ''' </summary>
    Public Shared Function AgregarEjesPME(ByVal rutacn As String) As Boolean
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        Dim idEje As Long = 0
        Try
        ' idEje is overwritten on every call, so each insSEjePME below receives the value from the
        ' insEjePME call just before it. Moving a line breaks that pairing.
        idEje = insEjePME("Número y Operaciones", 57, 62)
        idEje = insEjePME("Patrones y Álgebra", 57, 62)
        idEje = insEjePME("Geometría", 57, 62)
        idEje = insEjePME("Medición", 57, 62)
        idEje = insEjePME("Datos y Probabilidades", 57, 62)

        idEje = insEjePME("Historia", 33, 38)
        idEje = insEjePME("Geografía", 33, 38)
        idEje = insEjePME("Formación Ciudadana", 33, 38)

        idEje = insEjePME("Ciencias de la vida", 11, 16)
        idEje = insEjePME("Ciencias de la vida: Cuerpo humano y salud", 11, 16)
        idEje = insEjePME("Ciencias Físicas y Químicas", 11, 16)
        idEje = insEjePME("Ciencias de la Tierra y el Universo", 11, 16)

        ' From here on, each axis call is followed by the insSEjePME calls that take its returned
        ' idEje.
        idEje = insEjePME("Comprensión de la información y los procesos sociales", 39, 44)
        insSEjePME("Identifica información", idEje)
        insSEjePME("Comprende procesos", idEje)

        idEje = insEjePME("Comunicación y valoración de los derechos y deberes ciudadanos", 39, 44)
        insSEjePME("Comunica posiciones", idEje)
        insSEjePME("Valora", idEje)

        idEje = insEjePME("Evaluación y participación en una sociedad plural", 39, 44)
        insSEjePME("Evalúa", idEje)
        insSEjePME("Participa activamente", idEje)


        idEje = insEjePME("Lectura de Variedad deTextos", 53, 56)
        insSEjePME("Lee comprensivamente", idEje)

        idEje = insEjePME("Extracción de Información", 53, 56)
        insSEjePME("Extrae información explícita", idEje)
        insSEjePME("Extrae información implícita", idEje)

        idEje = insEjePME("Construcción de significado", 53, 56)
        insSEjePME("Interpreta lo leído (infiere)", idEje)

        idEje = insEjePME("Evaluación", 53, 56)
        insSEjePME("Evalúa", idEje)

        idEje = insEjePME("Incremento de vocabulario", 53, 56)
        insSEjePME("Incrementa vocabulario", idEje)

        idEje = insEjePME("Extracción de la información", 65, 68)
        insSEjePME("Selecciona información", idEje)
        insSEjePME("Realiza Inferencias", idEje)

        idEje = insEjePME("Procesamiento de la información", 65, 68)
        insSEjePME("Organiza la información", idEje)
        insSEjePME("Representa la información", idEje)

        idEje = insEjePME("Incremento de lenguaje disciplinario", 65, 68)
        insSEjePME("Utiliza lenguaje disciplinario", idEje)

        idEje = insEjePME("Argumentación", 65, 68)
        insSEjePME("Fundamenta posibles respuestas", idEje)
        insSEjePME("Elabora estrategias de solución", idEje)
        insSEjePME("Evalúa y argumenta la respuesta", idEje)

        ' These calls pass two numbers and do not use idEje.
        insHabPME("Desarrollo de destrezas de lectura inicial", 45, 45)
        insHabPME("Reflexión sobre el texto", 45, 50)
        insHabPME("Extracción de información explícita", 45, 50)
        insHabPME("Extracción de información implícita", 45, 50)
        insHabPME("Reconocimiento de Funciones gramaticales y usos ortográficos", 46, 50)
        insHabPME("Reflexión sobre el contenido", 49, 50)
        Catch ex As Exception
            cn.Close()
            Return False
        End Try
        Return True
    End Function

    ' FUNCION QUE ENTREGA LAS FILAS PARA EL REPORTE SIPPSU ALUMNO
    Public Shared Function SIPPSUAlumnoResultado(ruta As String, IdAlumno As Integer, E1 As String, E2 As String, E3 As String, E4 As String, E5 As String) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT

        cmd.CommandText = "(Select 'Buenas' as Nombre, ROUND(E1.B, 0) as 'Ensayo1', ROUND(E2.B, 0) as 'Ensayo2', ROUND(E3.B, 0) as 'Ensayo3' , ROUND(E4.B, 0) as 'Ensayo4', ROUND(E5.B, 0) as 'Ensayo5' FROM 
        (Select sum(R.B) as B from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E1) E1 
        Join (Select sum(R.B) as B from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E2) E2 
        join (Select sum(R.B) as B from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E3) E3
        join (Select sum(R.B) as B from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E4) E4
        join (Select sum(R.B) as B from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E5) E5) Union 
        (Select 'Malas' as Nombre, ROUND(E1.M, 0) as 'Ensayo1', ROUND(E2.M, 0) as 'Ensayo2', ROUND(E3.M, 0) as 'Ensayo3' , ROUND(E4.M, 0) as 'Ensayo4', ROUND(E5.M, 0) as 'Ensayo5' FROM 
        (Select sum(R.M) as M from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E1) E1 
        Join (Select sum(R.M) as M from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E2) E2 
        join (Select sum(R.M) as M from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E3) E3
        join (Select sum(R.M) as M from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E4) E4
        join (Select sum(R.M) as M from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E5) E5) Union  
        (Select 'Omitidas' as Nombre, ROUND(E1.O, 0) as 'Ensayo1', ROUND(E2.O, 0) as 'Ensayo2', ROUND(E3.O, 0) as 'Ensayo3' , ROUND(E4.O, 0) as 'Ensayo4', ROUND(E5.O, 0) as 'Ensayo5' FROM 
        (Select sum(R.O) as O from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E1) E1 
        Join (Select sum(R.O) as O from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E2) E2 
        join (Select sum(R.O) as O from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E3) E3
        join (Select sum(R.O) as O from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E4) E4
        join (Select sum(R.O) as O from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E5) E5)Union  
        (Select 'Puntaje' as Nombre, ROUND(E1.PS, 0) as 'Ensayo1', ROUND(E2.PS, 0) as 'Ensayo2', ROUND(E3.PS, 0) as 'Ensayo3' , ROUND(E4.PS, 0) as 'Ensayo4', ROUND(E5.PS, 0) as 'Ensayo5' FROM 
        (Select sum(R.PS) as PS from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E1) E1 
        Join (Select sum(R.PS) as PS from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E2) E2 
        join (Select sum(R.PS) as PS from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E3) E3
        join (Select sum(R.PS) as PS from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E4) E4
        join (Select sum(R.PS) as PS from ResultadosPSU R where R.IdAlumno = " & IdAlumno & " and R.IdPrueba = @E5) E5)"

        Try
            ' Each of @E1 to @E5 appears in all four blocks of the query and is bound once here.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@E1", E1)
            cmd.Parameters.AddWithValue("@E2", E2)
            cmd.Parameters.AddWithValue("@E3", E3)
            cmd.Parameters.AddWithValue("@E4", E4)
            cmd.Parameters.AddWithValue("@E5", E5)
            da.SelectCommand = cmd
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the id, Rut and name of active students linked to the course, sorted by name.
    ''' DISTINCT collapses students linked to the course more than once.
    ''' </summary>
    Public Shared Function loadAlumnosId(rutacn As String, curso As Integer) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "SELECT DISTINCT A.IdAlumno, A.Rut AS Rut, A.Nombre AS Nombre FROM Alumnos A INNER JOIN RelAlumCur R ON A.IdAlumno = R.IdAlumno WHERE R.IdCurso = @curso AND A.Activo = 1 ORDER BY A.Nombre ASC"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@curso", curso)

        da.SelectCommand = cmd
        Try
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los alumnos existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Same as loadAlumnosId, but the inner join on ResultadosPSU keeps only students with at least
    ''' one result row for idprueba. DISTINCT removes the duplicates that several result rows would
    ''' produce.
    ''' </summary>
    Public Shared Function loadAlumnosIdPruebaCursoPSU(rutacn As String, curso As Integer, idprueba As Integer) As DataTable
        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "SELECT DISTINCT A.IdAlumno, A.Rut AS Rut, A.Nombre AS Nombre FROM Alumnos A INNER JOIN RelAlumCur R ON A.IdAlumno = R.IdAlumno inner join ResultadosPSU on ResultadosPSU.IdAlumno=R.IdAlumno and ResultadosPSU.IdPrueba= " + idprueba.ToString + " WHERE R.IdCurso = @curso AND A.Activo = 1 ORDER BY A.Nombre ASC"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@curso", curso)

        da.SelectCommand = cmd
        Try
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los alumnos existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the average PS over all ResultadosPSU rows for the test, converted to Integer. With
    ''' no matching rows AVG yields NULL, the conversion throws, and the catch leaves the result at
    ''' 0.
    ''' </summary>
    Public Shared Function PromedioColegioPRuebaPSU(rutacn As String, IdPrueba As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        Dim cant As Integer = 0
        cmd.CommandTimeout = 999999
        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "Select avg(R.PS) from ResultadosPSU R where R.IdPrueba = " & IdPrueba

        Try
            cn.Open()
            ' The implicit conversion rounds half to even, so an average of 512.5 becomes 512 and
            ' 513.5 becomes 514.
            cant = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return cant
    End Function

    ''' <summary>
    ''' COUNT(R.PS) counts only rows whose PS is not NULL, so rows without a score are not included
    ''' in the result.
    ''' </summary>
    Public Shared Function CantidadColegioPRuebaPSU(rutacn As String, IdPrueba As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        Dim cant As Integer = 0
        cmd.CommandTimeout = 999999
        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "Select count(R.PS) from ResultadosPSU R where R.IdPrueba = " & IdPrueba

        Try
            cn.Open()
            cant = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return cant
    End Function


    ''' <summary>
    ''' Returns column B from the DetalleAlumnoPSU row where tipo = 1 and Id is the given axis, for
    ''' that student and test. If no row exists, ExecuteScalar gives Nothing, which converts to 0.
    ''' </summary>
    Public Shared Function PromedioAlunoPRuebaPSUEje(rutacn As String, IdPrueba As Integer, IdAlumno As Integer, IdEje As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        Dim cant As Integer = 0
        cmd.CommandTimeout = 999999
        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "Select B from DetalleAlumnoPSU R where R.IdPrueba = " & IdPrueba & " And R.IdAlumno = " & IdAlumno & " and tipo =1 and Id=" & IdEje

        Try
            cn.Open()
            cant = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return cant
    End Function

    ''' <summary>
    ''' T-B is computed on the server. For example, T = 10 and B = 7 returns 3. A missing row gives
    ''' 0, as in PromedioAlunoPRuebaPSUEje.
    ''' </summary>
    Public Shared Function PromedioMalAlunoPRuebaPSUEje(rutacn As String, IdPrueba As Integer, IdAlumno As Integer, IdEje As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        Dim cant As Integer = 0
        cmd.CommandTimeout = 999999
        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "Select T-B from DetalleAlumnoPSU R where R.IdPrueba = " & IdPrueba & " And R.IdAlumno = " & IdAlumno & " and tipo =1 and Id=" & IdEje

        Try
            cn.Open()
            cant = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return cant
    End Function

    ''' <summary>
    ''' Returns the student's B for the test, but uses -1 whenever the value is 0, the row is
    ''' missing (Nothing converts to 0) or the query fails (the initial -1 is kept). A real zero
    ''' therefore cannot be told apart from the absence of data.
    ''' </summary>
    Public Shared Function BuenasAlumnoEnPrueba(rutacn As String, IdPrueba As Integer, IdAlumno As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        Dim cant As Integer = -1
        cmd.CommandTimeout = 999999
        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "Select B from ResultadosPSU R where R.IdPrueba = " & IdPrueba & " And R.IdAlumno = " & IdAlumno

        Try
            cn.Open()
            cant = cmd.ExecuteScalar()
            cn.Close()
            ' The check runs after the connection is closed, and maps a genuine 0 to the same -1
            ' sentinel.
            If cant = 0 Then
                cant = -1
            End If
        Catch ex As Exception
            cn.Close()
        End Try
        Return cant
    End Function

    ''' <summary>
    ''' Concatenates the letters whose flag column equals 1 for the question and form. For example,
    ''' A = 1 and C = 1 gives "AC", and no flags set gives "O".
    ''' </summary>
    Public Shared Function RespuestaPreguntaPSU(rutacn As String, IdPrueba As Integer, Pregunta As Integer, Optional Forma As Integer = 1) As String
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' The numeric literal becomes the string "-1", which is returned if the query throws
        ' before ExecuteScalar assigns resp.
        Dim resp As String = -1
        cmd.CommandTimeout = 999999
        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "select CONCAT(CASE when A =1 then 'A' else '' END, CASE when B =1 then 'B' else '' END, CASE when C =1 then 'C' else '' END, CASE when D =1 then 'D' else '' END, CASE when E =1 then 'E' else '' END) AS RESPUESTA from RespuestasPSU where IdPrueba = " & IdPrueba & " and Pregunta=" & Pregunta & " and Forma = @forma"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@forma", Forma)
        Try
            cn.Open()
            resp = cmd.ExecuteScalar()
            If resp.Length = 0 Then
                resp = "O"
            End If
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return resp
    End Function

    ' FUNCION QUE DEVUELVE LA INFORMACION PARA GENERAR LA TABLA DE REPORTE PSU POR LOS ALUMNOS DEL COLEGIO, TODAS LAS PRUEBAS
    Public Shared Function AlumnosEnsayosPAraColegio(rutacn As String, TodasLasPruebas As String, curso As Integer, IdLen As Integer, IdMat As Integer, IdHis As Integer, IdBio As Integer, IdFis As Integer, IdQui As Integer, PromLen As Integer, PromMat As Integer, PromHis As Integer, PromBio As Integer, PromFis As Integer, PromQui As Integer) As DataTable


        Dim dt As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' Se separa la lista de pruebas en parametros
        Dim pruebas() As String = Split(TodasLasPruebas, ",")
        ' The upper bound pruebas.Length - 1 makes this array the same length as pruebas.
        Dim nombresPruebas(pruebas.Length - 1) As String
        For i As Integer = 0 To pruebas.Length - 1
            nombresPruebas(i) = "@prueba" & i
        Next

        ' Declaramos una variable SQL que será empleada para almacenar la sentencia SELECT
        cmd.CommandText = "select 1 as N, UPPER(Rendidos.Alumno) as Alumno , LEN.PS as LenPun , LEN.PS - " & PromLen & " as LenDifPun , MAT.PS as MatPun , MAT.PS- " & PromMat & " as MatDifPun , HIS.PS as HisPun, HIS.PS-" & PromHis & " as HisDifPun,
(CASE 
	WHEN BIO.PS is not NULL THEN BIO.PS
    WHEN FIS.PS is not NULL THEN FIS.PS
    WHEN QUI.PS is not NULL THEN QUI.PS
    ELSE null
    END
) AS CienPun,
(CASE 
	WHEN BIO.PS is not NULL THEN BIO.PS - " & PromBio & "
    WHEN FIS.PS is not NULL THEN FIS.PS - " & PromFis & "
    WHEN QUI.PS is not NULL THEN QUI.PS - " & PromQui & "
    ELSE null
    END
) AS CienDifPun,
(CASE 
	WHEN BIO.PS is not NULL THEN 'B'
    WHEN FIS.PS is not NULL THEN 'F'
    WHEN QUI.PS is not NULL THEN 'Q'
    ELSE null
    END
) AS Esp
from (select distinct AL.IdAlumno, CUR.Nombre as Curso, AL.Nombre as Alumno from ResultadosPSU as RT inner join Alumnos as AL on AL.IdAlumno = RT.IdAlumno inner join RelAlumCur RAC on RAC.IdAlumno = AL.IdAlumno inner join Cursos CUR on CUR.IdCurso=RAC.IdCurso where RT.IdPrueba in (" & String.Join(", ", nombresPruebas) & ") and CUR.IdCurso=@curso order by AL.Nombre) As Rendidos 
left join ResultadosPSU as LEN on Rendidos.IdAlumno = LEN.IdAlumno and LEN.IdPrueba= " & IdLen & "
left join ResultadosPSU as MAT on Rendidos.IdAlumno = MAT.IdAlumno and MAT.IdPrueba= " & IdMat & "
left join ResultadosPSU as HIS on Rendidos.IdAlumno = HIS.IdAlumno and HIS.IdPrueba= " & IdHis & "
left join ResultadosPSU as BIO on Rendidos.IdAlumno = BIO.IdAlumno and BIO.IdPrueba= " & IdBio & "
left join ResultadosPSU as FIS on Rendidos.IdAlumno = FIS.IdAlumno and FIS.IdPrueba= " & IdFis & "
left join ResultadosPSU as QUI on Rendidos.IdAlumno = QUI.IdAlumno and QUI.IdPrueba= " & IdQui & " order by Rendidos.Alumno"

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@curso", curso)
        ' Binding uses the same index as nombresPruebas, so each placeholder in the IN list
        ' receives its own trimmed id.
        For i As Integer = 0 To pruebas.Length - 1
            cmd.Parameters.AddWithValue(nombresPruebas(i), Trim(pruebas(i)))
        Next

        da.SelectCommand = cmd
        Try
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los alumnos existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
        End Try

        Return dt
    End Function

End Class
