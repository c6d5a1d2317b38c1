' Computes band reports and per-student detail rows for one test stored in MySQL.
' getNivelesResultadoColegioPorcentaje counts the test's students into three or four bands by
' score cut points and turns the counts into percentages, all in one nested query run through the
' class's shared command. ActualizaCorreccionPrueba reads every stored answer of a test and
' gathers the distinct eje, subeje and habilidad ids with their answer keys. It then calls
' eliminaaejesubejehab once and insertaejesubejehab once per stored answer, which writes one row
' per id. Errors are shown in a message box and are not raised to the caller.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

    'METODOS PARA NIVELES DE RESULTADOS DE COLEGIOS
    Public Shared Function getNivelesResultadoColegioPorcentaje(ByVal nombre As String, ByVal rutacn As String, ByVal ID As String, ByVal cliente As String, ByVal tipo As String, ByVal ClasActivo As Boolean, Optional ByVal niv1 As String = "", Optional ByVal niv2 As String = "", Optional ByVal niv3 As String = "", Optional ByVal cantidad As Integer = 3, Optional ByVal corte1 As Decimal = 0, Optional ByVal corte2 As Decimal = 0, Optional ByVal corte3 As Decimal = 0, Optional ByVal nombre1 As String = "", Optional ByVal nombre2 As String = "", Optional ByVal nombre3 As String = "", Optional ByVal nombre4 As String = "") As DataTable
        ' An unaccepted tipo returns an empty table with no columns before any database work,
        ' because tipo is later concatenated into table names through NombreTabla.
        If Not sufijoValido(tipo) Then Return New DataTable
        ' ID must be numeric because CLng converts it here. The same string is later bound as @id.
        Dim esInstitucional As String = ConexionDB.EsInstitucional(CLng(ID), tipo, rutacn)
        Dim label As String = ""
        Dim signo As String = ""
        If esInstitucional <> "0" Then
            label = ConexionDB.NombreCliente(cliente)
            signo = "->"
        End If


        Dim dt As New DataTable
        ' The shared command is repointed at this call's connection string. Settings left from an
        ' earlier call are overwritten, not reused.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim final As String = ""
        Dim consulta As String = ""
        ' The cut points are written into the SQL with invariant culture, so 42.5 always becomes
        ' "42.5" and never "42,5", whatever the machine's regional settings.
        Dim txtCorte1 As String = corte1.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim txtCorte2 As String = corte2.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim txtCorte3 As String = corte3.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Only cantidad 3 or 4 builds a query. Any other value leaves final as an empty string.
        If cantidad = 3 Then
            If tipo = "PSU" Then
                ' Score is B as a percentage of B+M+O. With B=12, M=6 and O=2 it is 60, so cuts of
                ' 50 and 70 put it in band 2. Band 1 is below corte1, band 2 runs from corte1 up
                ' to corte2, and band 3 is corte2 and above. corte3 is ignored. IdNivel and
                ' IdCurso are constant 0, and @cliente and @nombre are echoed back as columns.
                consulta = "SELECT 0 as 'IdNivel' , @cliente as cliente, 0 as 'IdCurso', @nombre AS 'Curso'  , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1' ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2',count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3'  FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join " & NombreTabla("Pruebas", tipo) & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            ElseIf tipo = "SIMCE" Then
                ' SIMCE compares the P column directly against the cuts instead of a computed
                ' percentage. With cuts 250 and 300, a P of 280 lands in band 2.
                consulta = "SELECT 0 as 'IdNivel' , @cliente as cliente, 0 as 'IdCurso', @nombre AS 'Curso'  , count( CASE WHEN (P)<" & txtCorte1 & " then 1 else null END ) as '1' ,count( CASE WHEN (P)<" & txtCorte2 & " and (P)>=" & txtCorte1 & " then 1 else null END) as '2',count( CASE WHEN (P)>=" & txtCorte2 & " then 1 else null END) as '3'  FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join " & NombreTabla("Pruebas", tipo) & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            Else
                ' All other tipos use the same B percentage and band limits as PSU. The joins have
                ' no ON clauses, so the WHERE conditions alone link result, student-course, course
                ' and test rows.
                consulta = "SELECT 0 as 'IdNivel' , @cliente as cliente, 0 as 'IdCurso',  @nombre AS 'Curso' , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1' ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2',count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3' FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join " & NombreTabla("Pruebas", tipo) & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            End If

            ' Each band becomes a percentage of all banded students; counts of 5, 10 and 5 give
            ' 25, 50 and 25. If no student is banded, the divisor is zero and every column comes
            ' back NULL. Quotes and backslashes in the band names are escaped so they stay inside the alias.
            final = "select A.IdNivel, A.cliente, A.IdCurso, A.Curso, (A.1*100)/(A.1+A.2+A.3) as '" & MySqlHelper.EscapeString(nombre1) & "' , (A.2*100)/(A.1+A.2+A.3) as '" & MySqlHelper.EscapeString(nombre2) & "' ,(A.3*100)/(A.1+A.2+A.3) as '" & MySqlHelper.EscapeString(nombre3) & "' from (" & consulta & ") AS A"
        ElseIf cantidad = 4 Then
            ' Four bands use corte3 as an extra limit. With cuts 40, 60 and 80, a score of 70
            ' falls in band 3, which runs from corte2 up to corte3, and 80 or more is band 4.
            If tipo = "PSU" Then
                consulta = "Select 0 As 'IdNivel' , @cliente as cliente, 0 as 'IdCurso',  @nombre AS 'Curso' , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1' ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2',count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3' ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as '4' FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join " & NombreTabla("Pruebas", tipo) & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            Else
                ' Every tipo except PSU, SIMCE included, uses the B percentage in the four-band
                ' case.
                consulta = "SELECT 0 as 'IdNivel' , @cliente as cliente, 0 as 'IdCurso',  @nombre AS 'Curso' , count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte1 & " then 1 else null END ) as '1' ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte2 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte1 & " then 1 else null END) as '2' ,count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)<" & txtCorte3 & " and (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte2 & " then 1 else null END) as '3',count( CASE WHEN (R.B)*100/(R.B+R.M+R.O)>=" & txtCorte3 & " then 1 else null END) as '4'  FROM " & NombreTabla("Resultados", tipo) & " R INNER JOIN (select distinct IdAlumno, IdCurso from RelAlumCur) RA INNER JOIN Cursos C inner join " & NombreTabla("Pruebas", tipo) & " P WHERE R.IdPrueba = @id and R.IdAlumno = RA.IdAlumno and C.IdCurso=RA.IdCurso and R.IdPrueba=P.IdPrueba"
            End If

            ' Same percentage step over four counts. Counts of 2, 3, 3 and 2 give 20, 30, 30 and
            ' 20, and nombre1 to nombre4 become the column headers.
            final = "select A.IdNivel, A.cliente, A.IdCurso, A.Curso, (A.1*100)/(A.1+A.2+A.3+A.4) as '" & MySqlHelper.EscapeString(nombre1) & "' , (A.2*100)/(A.1+A.2+A.3+A.4) as '" & MySqlHelper.EscapeString(nombre2) & "' ,(A.3*100)/(A.1+A.2+A.3+A.4) as '" & MySqlHelper.EscapeString(nombre3) & "' ,(A.4*100)/(A.1+A.2+A.3+A.4) as '" & MySqlHelper.EscapeString(nombre4) & "' from (" & consulta & ") AS A"
        End If

        cmd.CommandText = final
        ' Clearing is needed because the command is shared and would otherwise still hold the
        ' parameters of a previous call. Only @id, @nombre and @cliente are bound; cuts and table
        ' names are already in the text.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", ID)
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@cliente", cliente)
        da.SelectCommand = cmd
        Try
            ' On failure the message box is shown and dt is returned as it stands, so callers may
            ' receive an empty table.
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Comparacion de niveles de colegios seleccionados. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
        End Try
        Return dt
    End Function

    'Calculo las correcciones por eje, subeje y habilidad y las guardo en el detalle de cada alumno
    Public Shared Sub ActualizaCorreccionPrueba(ByVal rutacn As String, ByVal correctas() As DataTable, ByVal prueba As Estructuras.Prueba, ByVal ID As Long, ByVal matriz() As DataTable)
        ' Uses its own local connection objects, so it does not disturb the shared command used by
        ' the query method above.
        Dim conex As New MySqlConnection
        Dim cm As New MySqlCommand
        Dim da As New MySqlDataAdapter
        conex.ConnectionString = rutacn
        cm.Connection = conex

        cm.CommandTimeout = 999999
        ' Only IdAlumno, Forma and Respuesta, columns 0 to 2, are used later. Each row becomes one
        ' call to insertaejesubejehab.
        cm.CommandText = "SELECT IdAlumno, Forma, Respuesta, Fecha FROM " & NombreTabla("Resultados", prueba.Tipo) & " WHERE IdPrueba = @id"
        cm.Parameters.Clear()
        cm.Parameters.AddWithValue("@id", ID)
        da.SelectCommand = cm
        Dim dtres As New DataTable
        Try
            da.Fill(dtres)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las respuestas almacenadas de los alumnos evaluados. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            ' Leaving here happens before eliminaaejesubejehab runs, so a failed read changes
            ' nothing in the database.
            Exit Sub
        End Try

        conex = New MySqlConnection
        cm = New MySqlCommand
        da = New MySqlDataAdapter
        Dim dtConvPSU As DataTable = loadConvPSU(rutacn, prueba)

        If prueba.Tipo = "PSU" Then
            If CInt(prueba.getDatos(rutacn)(0)(4)) > 0 Then
                dtConvPSU = Funciones.ajusteMini(dtConvPSU, CInt(prueba.getDatos(rutacn)(0)(4)))
            End If
        End If

        If prueba.Tipo = "PTU" Then
            If CInt(prueba.getDatos(rutacn)(0)(4)) > 0 Then
                dtConvPSU = Funciones.ajusteMini(dtConvPSU, CInt(prueba.getDatos(rutacn)(0)(4)))
            End If
        End If


        'Obtengo los datos de los ejes y subejes
        Dim Ejes, SubEjes, Habs As DataTable
        Dim matrizpauta() As DataTable
        Dim cors(,)() As DataTable
        ' Curr and SIMCE group by IdOAE and IdIndicador, TP by IDTP_OA with no subejes, and every
        ' other tipo by IdEje and IdArea. ToTable(True, column) keeps one row per distinct value,
        ' so each id is processed once.
        If prueba.Tipo = "Curr" Or prueba.Tipo = "SIMCE" Then
            Ejes = prueba.loadEjes(rutacn)
            ' SubEjes must be taken before Ejes is replaced on the next line, because the distinct
            ' IdOAE projection drops the IdIndicador column.
            SubEjes = Ejes.DefaultView.ToTable(True, "IdIndicador")
            Ejes = Ejes.DefaultView.ToTable(True, "IdOAE")
        Else
            Ejes = prueba.loadEjes(rutacn)
            If prueba.Tipo = "TP" Then
                ' An empty table with no rows makes both subeje loops, here and in
                ' insertaejesubejehab, run zero times for TP.
                SubEjes = New DataTable
                Ejes = Ejes.DefaultView.ToTable(True, "IDTP_OA")
            Else
                ' Same ordering as above: IdArea is read before Ejes is reduced to IdEje.
                SubEjes = Ejes.DefaultView.ToTable(True, "IdArea")
                Ejes = Ejes.DefaultView.ToTable(True, "IdEje")
            End If
        End If
        If prueba.Tipo = "TP" Then
            Habs = prueba.loadHabs(rutacn)
            Habs = Habs.DefaultView.ToTable(True, "TP_IDAE")
        Else
            Habs = prueba.loadHabs(rutacn)
            Habs = Habs.DefaultView.ToTable(True, "IdHabilidad")
        End If
        ' Row 0 of cors holds ejes, row 1 subejes and row 2 habilidades. The width is the largest
        ' of the three counts, so 5 ejes, 0 subejes and 8 habilidades give cors(2, 7), and slots
        ' past a category's count stay Nothing.
        ReDim cors(2, Math.Max(Math.Max(Ejes.Rows.Count, SubEjes.Rows.Count), Habs.Rows.Count) - 1)

        'Obtengo los porcentajes de correctas por eje
        If prueba.Tipo = "Curr" Or prueba.Tipo = "SIMCE" Then
            For Each Eje As DataRow In Ejes.Rows
                ' The pauta kind must match what insertaejesubejehab loads for the same tipo: OAE
                ' and Indicador for Curr and SIMCE, Eje and Area otherwise.
                matrizpauta = prueba.loadPauta(rutacn, CInt(Eje(0)), "OAE")
                ' The slot is the row's position in Ejes. insertaejesubejehab looks it up again
                ' with IndexOf on the same table, so the same DataTables must be passed to it.
                cors(0, Ejes.Rows.IndexOf(Eje)) = Funciones.Correctas(matrizpauta)
            Next

            For Each SubEje As DataRow In SubEjes.Rows
                matrizpauta = prueba.loadPauta(rutacn, CInt(SubEje(0)), "Indicador")
                cors(1, SubEjes.Rows.IndexOf(SubEje)) = Funciones.Correctas(matrizpauta)
            Next
        Else
            For Each Eje As DataRow In Ejes.Rows
                matrizpauta = prueba.loadPauta(rutacn, CInt(Eje(0)), "Eje")
                cors(0, Ejes.Rows.IndexOf(Eje)) = Funciones.Correctas(matrizpauta)
            Next

            For Each SubEje As DataRow In SubEjes.Rows
                matrizpauta = prueba.loadPauta(rutacn, CInt(SubEje(0)), "Area")
                cors(1, SubEjes.Rows.IndexOf(SubEje)) = Funciones.Correctas(matrizpauta)
            Next
        End If
        For Each hab As DataRow In Habs.Rows
            matrizpauta = prueba.loadPauta(rutacn, CInt(hab(0)), "Habilidad")
            cors(2, Habs.Rows.IndexOf(hab)) = Funciones.Correctas(matrizpauta)
        Next

        ' Called once with the test id before any row for this test is inserted by the loop below.
        eliminaaejesubejehab(rutacn, CStr(ID), prueba.Tipo)
        For i As Integer = 0 To dtres.Rows.Count - 1 'Para cada respuesta almacenada

            ' Each stored answer is handled independently. A failed insert inside the call does
            ' not stop the loop from moving on to the next student.
            insertaejesubejehab(rutacn, CStr(dtres(i)(0)), CInt(dtres(i)(1)), CStr(dtres(i)(2)), CStr(ID), prueba.Tipo, correctas, cors, Ejes, SubEjes, Habs, matriz, prueba)
        Next

    End Sub

    ''' <summary>
    ''' For one student's answer string, inserts one row per eje (Tipo 1), subeje (Tipo 2) and
    ''' habilidad (Tipo 3). B is the first column of DistResp's first row and T is the sum of its
    ''' first three columns. The matriz argument is replaced in each loop by the pauta for the
    ''' current id.
    ''' </summary>
    Public Shared Sub insertaejesubejehab(ByVal rutacn As String, ByVal idalumno As String, ByVal forma As Integer, ByVal resp As String, ByVal ID As String, ByVal tipo As String, ByVal correctas() As DataTable, ByVal cors(,)() As DataTable, ByVal ejes As DataTable, ByVal subejes As DataTable, ByVal habs As DataTable, ByVal matriz As DataTable(), ByVal prueba As Estructuras.Prueba)
        Dim cn2 As New MySqlConnection
        Dim cmd2 As New MySqlCommand
        Dim da2 As New MySqlDataAdapter
        cn2.ConnectionString = rutacn
        cmd2.Connection = cn2
        cmd2.CommandTimeout = 999999
        Dim dt As DataTable

        'Insercion ejes
        Dim consult As String = "INSERT INTO " & NombreTabla("DetalleAlumno", tipo) & "(IdPrueba, IdAlumno, Tipo, Id, B, T) VALUES (@prueba, @alumno, @tipo, @esh, @b, @total)"
        Dim pauta As String
        For Each eje As DataRow In ejes.Rows
            pauta = "Eje"
            If prueba.Tipo = "Curr" Or prueba.Tipo = "SIMCE" Then
                pauta = "OAE"
            End If
            matriz = prueba.loadPauta(rutacn, CInt(eje(0).ToString), pauta)
            ' The key tables come from the cors slot matching the row's position. PtjeAbtasTodas
            ' and loadInfoAbtas are called again for every id, with the same arguments throughout
            ' the call.
            dt = Funciones.DistResp(cors(0, ejes.Rows.IndexOf(eje)), forma, resp, matriz, PtjeAbtasTodas(rutacn, CLng(idalumno), CLng(ID), prueba.Tipo, prueba.prega), prueba.loadInfoAbtas(rutacn, False))

            cmd2.CommandText = consult
            cmd2.Parameters.Clear()
            cmd2.Parameters.AddWithValue("@b", CDec(dt(0)(0)))
            cmd2.Parameters.AddWithValue("@prueba", ID)
            cmd2.Parameters.AddWithValue("@alumno", idalumno)
            cmd2.Parameters.AddWithValue("@tipo", 1)
            cmd2.Parameters.AddWithValue("@esh", eje(0))
            ' If DistResp's first row is 7, 2 and 1, the row stores B=7 and T=10.
            cmd2.Parameters.AddWithValue("@total", CDec(dt(0)(0)) + CDec(dt(0)(1)) + CDec(dt(0)(2)))
            Try
                ' The connection is opened and closed around each single insert, and there is no
                ' transaction. After an error, rows already inserted stay, and Exit Sub skips this
                ' student's remaining ids.
                cn2.Open()
                cmd2.ExecuteNonQuery()
                cn2.Close()
            Catch ex As Exception
                MsgBox(ErrorToString)
                cn2.Close()
                Exit Sub
            End Try
        Next


        'Insercion subejes
        For Each subeje As DataRow In subejes.Rows
            ' Subejes load Area keys, or Indicador keys for Curr and SIMCE, matching the kinds
            ' used to fill cors row 1.
            pauta = "Area"
            If prueba.Tipo = "Curr" Or prueba.Tipo = "SIMCE" Then
                pauta = "Indicador"
            End If
            matriz = prueba.loadPauta(rutacn, CInt(subeje(0).ToString), pauta)
            dt = Funciones.DistResp(cors(1, subejes.Rows.IndexOf(subeje)), forma, resp, matriz, PtjeAbtasTodas(rutacn, CLng(idalumno), CLng(ID), prueba.Tipo, prueba.prega), prueba.loadInfoAbtas(rutacn, False))

            cmd2.CommandText = consult
            cmd2.Parameters.Clear()
            cmd2.Parameters.AddWithValue("@b", CDec(dt(0)(0)))
            cmd2.Parameters.AddWithValue("@prueba", ID)
            cmd2.Parameters.AddWithValue("@alumno", idalumno)
            cmd2.Parameters.AddWithValue("@tipo", 2)
            cmd2.Parameters.AddWithValue("@esh", subeje(0))
            cmd2.Parameters.AddWithValue("@total", CDec(dt(0)(0)) + CDec(dt(0)(1)) + CDec(dt(0)(2)))
            Try
                cn2.Open()
                cmd2.ExecuteNonQuery()
                cn2.Close()
            Catch ex As Exception
                MsgBox(ErrorToString)
                cn2.Close()
                Exit Sub
            End Try
        Next

        'Insercion habilidades
        For Each hab As DataRow In habs.Rows
            ' Habilidades use the Habilidad pauta for every tipo, TP included.
            Dim pautaHab As String = "Habilidad"
            matriz = prueba.loadPauta(rutacn, CInt(hab(0).ToString), pautaHab)
            dt = Funciones.DistResp(cors(2, habs.Rows.IndexOf(hab)), forma, resp, matriz, PtjeAbtasTodas(rutacn, CLng(idalumno), CLng(ID), prueba.Tipo, prueba.prega), prueba.loadInfoAbtas(rutacn, False))

            cmd2.CommandText = consult
            cmd2.Parameters.Clear()
            cmd2.Parameters.AddWithValue("@b", CDec(dt(0)(0)))
            cmd2.Parameters.AddWithValue("@prueba", ID)
            cmd2.Parameters.AddWithValue("@alumno", idalumno)
            ' Tipo 3 marks habilidad rows, just as 1 and 2 mark eje and subeje rows in the same
            ' table.
            cmd2.Parameters.AddWithValue("@tipo", 3)
            cmd2.Parameters.AddWithValue("@esh", hab(0))
            cmd2.Parameters.AddWithValue("@total", CDec(dt(0)(0)) + CDec(dt(0)(1)) + CDec(dt(0)(2)))
            Try
                cn2.Open()
                cmd2.ExecuteNonQuery()
                cn2.Close()
            Catch ex As Exception
                MsgBox(ErrorToString)
                cn2.Close()
                Exit Sub
            End Try
        Next

    End Sub

End Class
