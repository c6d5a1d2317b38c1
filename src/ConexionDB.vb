' Data-access helpers over a MySQL database for tests and their open-ended questions: question
' text, maximum points and jump values per test, student scans and scores, test measurement, and a
' per-client login queue in the Conteo table. Most methods share one connection, command and
' adapter. Each call resets their connection string, text, timeout and parameters before running,
' so calls must not overlap. Table names are built by appending the tipo suffix to a fixed prefix.
' Some methods accept only four fixed suffixes; others check the suffix with sufijoValido. Errors
' are reported in a message box, and the method then returns whatever it has built so far.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB
    ''' <summary>
    ''' Shared by every method except tryLogin, which builds its own objects. A call replaces the
    ''' connection string and command text set by the previous call.
    ''' </summary>
    Private Shared cn As New MySqlConnection
    Private Shared cmd As New MySqlCommand
    Private Shared da As New MySqlDataAdapter
    Private Shared rutamaster As Object = "Server=db.example;Database=main_db;Uid=app_user;Pwd='<password>';"
    Dim cvdfg As Estructuras.Prueba
    Public Local As Boolean = False
    Public Web As Boolean = False

    ''' <summary>
    ''' Guards the table-name suffix before it is concatenated into SQL: it accepts Nothing, or text
    ''' made only of letters and digits (Char.IsLetterOrDigit, so non-ASCII letters also pass).
    ''' </summary>
    Private Shared Function sufijoValido(ByVal tipo As String) As Boolean
        If tipo Is Nothing Then Return True
        For Each c As Char In tipo
            If Not Char.IsLetterOrDigit(c) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns one byte array per question of the test, holding each question's Enunciado, ordered
    ''' by Pregunta. An unknown tipo returns an empty array without touching the database.
    ''' </summary>
    Public Shared Function getRTF(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String) As Byte()()
        Dim arreglo(-1)() As Byte
        If tipo = "Curr" Or tipo = "Libre" Or tipo = "SIMCE" Or tipo = "Diag" Then
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            cmd.CommandText = "SELECT Enunciado FROM PregAbtas" + tipo + " WHERE IdPrueba = @id ORDER BY Pregunta ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            da.SelectCommand = cmd

            Dim dt As New DataTable
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox(ErrorToString)
            End Try

            ' If Fill failed, dt has no rows, so this becomes ReDim arreglo(-1) and an empty array
            ' is returned.
            ReDim arreglo(dt.Rows.Count - 1)

            For i = 0 To dt.Rows.Count - 1
                arreglo(i) = DirectCast(dt(i)(0), Byte())
            Next
        End If
        Return arreglo
    End Function

    ''' <summary>
    ''' Checks how many seats the client has and records this machine in its queue. The returned
    ''' array holds: [0] rows above MaxUser, [1] the Cola value written, [2] free seats (MaxUser
    ''' minus rows with Cola 0), [3] MaxUser and [4] rows queued ahead of the caller's cola, not
    ''' counting Cola 0 rows.
    ''' </summary>
    Public Shared Function tryLogin(ByVal rutacn As String, ByVal idprof As Long, ByVal idcliente As Long, ByVal insertar As Boolean, ByVal cola As Integer) As Integer()
        ' Defaults apply if the query fails before assignment. With MaxUser left at 0, free seats
        ' become negative, so an insert writes Cola &H7FFFFFFF and an update writes Cola 1.
        Dim uss(4) As Integer
        uss(0) = &H7FFFFFFF
        uss(1) = &H7FFFFFFF
        uss(2) = &H7FFFFFFF
        uss(3) = 0
        uss(4) = &H7FFFFFFF
        Dim cn1 As New MySqlConnection(rutacn)
        Dim cmd1 As New MySqlCommand
        Dim da1 As New MySqlDataAdapter
        cmd1.Connection = cn1
        cmd1.CommandTimeout = 999999
        ' The LEFT JOIN still returns one row for a client with no Conteo rows. In that case COUNT
        ' is 0 and MAX is NULL, so uss(1) becomes 0.
        cmd1.CommandText = "SELECT COUNT(C.Cola), CL.MaxUser, MAX(C.Cola), (SELECT COUNT(Cola) FROM Conteo WHERE IdCliente = @clien AND Cola < @cola), (SELECT COUNT(*) FROM Conteo WHERE IdCliente = @clien AND Cola = 0) FROM Clientes CL LEFT JOIN Conteo C ON C.IdCliente = CL.IdCliente WHERE CL.IdCliente = @clien"
        cmd1.Parameters.Clear()
        cmd1.Parameters.AddWithValue("@clien", idcliente)
        cmd1.Parameters.AddWithValue("@cola", cola)
        Dim dt As New DataTable
        da1.SelectCommand = cmd1

        Try
            da1.Fill(dt)
            uss(0) = dt(0)(0)
            If IsDBNull(dt(0)(2)) Then
                uss(1) = 0
            Else
                uss(1) = CInt(dt(0)(2)) + 1
            End If
            uss(3) = dt(0)(1)
            uss(4) = dt(0)(3)
            uss(2) = dt(0)(4)
        Catch ex As Exception
            MsgBox(ErrorToString)
        End Try

        ' Example: MaxUser 3, existing Cola values {0,0,1,2}, cola 2. This gives count 4,
        ' uss(1)=3, 3 rows below 2 and 2 zero rows. Then uss(0)=1, uss(4)=3-2=1 and uss(2)=3-2=1.
        uss(0) = Math.Max(0, uss(0) - uss(3))
        uss(4) = uss(4) - uss(2)
        ' Must run after uss(4) is adjusted, because both lines read the zero-row count held in
        ' uss(2).
        uss(2) = uss(3) - uss(2)

        ' The query's @clien and @cola are dropped here. @cola is re-added below with the computed
        ' position instead of the caller's value.
        cmd1.Parameters.Clear()

        ' When inserting, a free seat gives Cola 0; otherwise the row joins the end at MAX+1. When
        ' updating, a free seat gives 0; otherwise the value is one past the rows queued ahead.
        If insertar Then
            cmd1.CommandText = "INSERT INTO Conteo(IdProfesor,IdCliente,BBSN,Cola) VALUES (@prof,@clien,@serie,@cola)"
            Dim baseBoardSerialNumber As String = ""
            ' Reads the motherboard serial through WMI. If several boards are enumerated, the last
            ' one wins; if none are, the field stays at its initial value.
            Dim objSelectQuery As New Management.SelectQuery("Win32_Baseboard")
            Dim objSearcher As New Management.ManagementObjectSearcher(objSelectQuery)
            For Each mao As Management.ManagementObject In objSearcher.Get()
                baseBoardSerialNumber = mao("SerialNumber").ToString()
            Next
            cmd1.Parameters.AddWithValue("@serie", baseBoardSerialNumber)
            If uss(2) > 0 Then
                uss(1) = 0
            End If
        Else
            cmd1.CommandText = "UPDATE Conteo SET Cola = @cola WHERE IdProfesor = @prof AND IdCliente = @clien"
            If uss(2) > 0 Then
                uss(1) = 0
            Else
                uss(1) = uss(4) + 1
            End If
        End If

        cmd1.Parameters.AddWithValue("@cola", uss(1))
        cmd1.Parameters.AddWithValue("@prof", idprof)
        cmd1.Parameters.AddWithValue("@clien", idcliente)

        Try
            cn1.Open()
            cmd1.ExecuteNonQuery()
            cn1.Close()
        Catch ex As Exception
            cn1.Close()
            MsgBox("Se produjo un error al intentar iniciar sesión. Error: " + ErrorToString() + " (" + ex.GetType.ToString + ")", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
        End Try

        Return uss
    End Function

    ''' <summary>
    ''' Removes every Conteo row of this teacher, for every client, releasing the seats counted by
    ''' tryLogin.
    ''' </summary>
    Public Shared Sub delLogin(ByVal rutacn As String, ByVal idprof As Long)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM Conteo WHERE IdProfesor = @prof"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@prof", idprof)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            MsgBox(ErrorToString)
        End Try
    End Sub

    ''' <summary>
    ''' Maximum points per question, in the same Pregunta order as getRTF, so index i matches across
    ''' both arrays. An unknown tipo returns an empty array.
    ''' </summary>
    Public Shared Function getMax(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String) As Integer()
        Dim arreglo(-1) As Integer
        If tipo = "Curr" Or tipo = "Libre" Or tipo = "SIMCE" Or tipo = "Diag" Then
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            cmd.CommandText = "SELECT PMax FROM PregAbtas" + tipo + " WHERE IdPrueba = @id ORDER BY Pregunta ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            da.SelectCommand = cmd

            Dim dt As New DataTable
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox(ErrorToString)
            End Try

            ReDim arreglo(dt.Rows.Count - 1)

            For i = 0 To dt.Rows.Count - 1
                arreglo(i) = dt(i)(0)
            Next
        End If
        Return arreglo
    End Function

    ''' <summary>
    ''' Salto value per question, ordered by Pregunta like getRTF and getMax.
    ''' </summary>
    Public Shared Function getSal(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String) As Decimal()
        Dim arreglo(-1) As Decimal
        If tipo = "Curr" Or tipo = "Libre" Or tipo = "SIMCE" Or tipo = "Diag" Then
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            cmd.CommandText = "SELECT Salto FROM PregAbtas" + tipo + " WHERE IdPrueba = @id ORDER BY Pregunta ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            da.SelectCommand = cmd

            Dim dt As New DataTable
            Try
                da.Fill(dt)
            Catch ex As Exception
                MsgBox(ErrorToString)
            End Try

            ReDim arreglo(dt.Rows.Count - 1)

            For i = 0 To dt.Rows.Count - 1
                arreglo(i) = dt(i)(0)
            Next
        End If
        Return arreglo
    End Function

    ''' <summary>
    ''' ExecuteScalar's Object result is converted to Integer. When no test matches, the result is
    ''' Nothing, which converts to 0. A failure also yields 0.
    ''' </summary>
    Public Shared Function getMedicion(ByVal rutacn As String, ByVal id As Long) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Medicion FROM PruebasPME where IdPrueba=@id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd

        Dim medi As Integer
        Try
            cn.Open()
            medi = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            cn.Close()
            medi = 0
            MsgBox(ErrorToString)
        End Try
        Return medi
    End Function

    ''' <summary>
    ''' With nulas True, all questions are returned. Otherwise rows marked Anulada are excluded.
    ''' </summary>
    Public Shared Function loadInfoAbtas(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String, ByVal nulas As Boolean) As DataTable
        Dim datapas As New DataTable()
        If tipo = "Curr" Or tipo = "SIMCE" Or tipo = "Libre" Or tipo = "Diag" Then
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            If nulas Then
                cmd.CommandText = "SELECT * FROM PregAbtas" + tipo + " WHERE IdPrueba = @id ORDER BY Pregunta ASC"
            Else
                cmd.CommandText = "SELECT * FROM PregAbtas" + tipo + " WHERE IdPrueba = @id AND NOT Anulada ORDER BY Pregunta ASC"
            End If
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            da.SelectCommand = cmd

            Try
                da.Fill(datapas)
            Catch ex As Exception
                MsgBox(ErrorToString)
            End Try
        End If
        Return datapas
    End Function

    ''' <summary>
    ''' Columns are read by position: 0 IdPrueba, 1 Pregunta, 2 Enunciado, 3 PMax, 4 Salto, 5
    ''' Anulada. Each row opens and closes the connection once. The first failing row stops the
    ''' loop, and rows already written stay updated.
    ''' </summary>
    Public Shared Sub updateAbtas(ByVal rutacn As String, ByVal id As Integer, ByVal tipo As String, ByVal dataabtas As DataTable)
        If Not sufijoValido(tipo) Then Exit Sub
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE PregAbtas" + tipo + " SET Enunciado = @enun, PMax = @max, Salto = @sal, Anulada = @nul WHERE IdPrueba = @id AND Pregunta = @Pregunta"

        For i = 0 To dataabtas.Rows.Count - 1
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@enun", dataabtas(i)(2))
            cmd.Parameters.AddWithValue("@max", dataabtas(i)(3))
            cmd.Parameters.AddWithValue("@sal", dataabtas(i)(4))
            cmd.Parameters.AddWithValue("@nul", dataabtas(i)(5))
            cmd.Parameters.AddWithValue("@id", dataabtas(i)(0))
            cmd.Parameters.AddWithValue("@Pregunta", dataabtas(i)(1))
            Try
                cn.Open()
                cmd.ExecuteNonQuery()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al guardar los cambios en la pauta. Error: " + ErrorToString(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                cn.Close()
                Exit For
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the Hoja and Ext columns of the scanned sheets for the student with this Rut on this
    ''' test.
    ''' </summary>
    Public Shared Function getScans(ByVal rutacn As String, ByVal rut As String, ByVal id As Long, ByVal tipo As String) As DataTable
        Dim abtas As New DataTable()
        If Not sufijoValido(tipo) Then Return abtas

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Hoja, Ext FROM HojasAbtas" + tipo + " H INNER JOIN Alumnos A ON H.IdAlumno = A.IdAlumno WHERE A.Rut = @rut AND H.IdPrueba = @id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)
        cmd.Parameters.AddWithValue("@id", id)
        da.SelectCommand = cmd

        Try
            da.Fill(abtas)
        Catch ex As Exception
            MsgBox(ErrorToString)
        End Try
        Return abtas
    End Function

    ''' <summary>
    ''' Score of one student on one question. Returns 0 when no row exists (Nothing converts to 0),
    ''' when tipo fails the check, or when the query fails.
    ''' </summary>
    Public Shared Function getPtjeAbtas(ByVal rutacn As String, ByVal rut As String, ByVal preg As Integer, ByVal id As Long, ByVal tipo As String) As Decimal
        Dim punt As Decimal = 0
        If Not sufijoValido(tipo) Then Return punt

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Puntaje FROM CorrAbtas" + tipo + " C INNER JOIN Alumnos A ON C.IdAlumno = A.IdAlumno WHERE A.Rut = @rut AND C.IdPrueba = @id AND C.Pregunta = @preg"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rut", rut)
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@preg", preg)

        Try
            cn.Open()
            punt = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            cn.Close()
            MsgBox(ErrorToString)
        End Try

        Return punt
    End Function

    ''' <summary>
    ''' Replaces the stored scores of every student in puntajes for test id. puntajes needs a Rut
    ''' column, plus question columns named by question number.
    ''' </summary>
    Public Shared Sub updateAbiertas(ByVal rutacn As String, ByVal puntajes As DataTable, ByVal id As Long, ByVal tipo As String)
        If Not sufijoValido(tipo) Then Exit Sub
        Dim test_sg As New DataTable()
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Loaded once so that each puntajes row can be mapped from Rut to IdAlumno in memory,
        ' without a query per student.
        cmd.CommandText = "SELECT IdAlumno, Rut FROM Alumnos"
        da.SelectCommand = cmd

        Try
            da.Fill(test_sg)
        Catch ex As Exception
            MsgBox(ErrorToString)
        End Try

        Dim rut_alumno As Long = 0

        For i = 0 To puntajes.Rows.Count - 1
            ' Hyphens are removed from the incoming Rut before matching, so "12-3" matches a
            ' stored "123". The first matching row's IdAlumno is used.
            rut_alumno = test_sg.Select("Rut = '" + puntajes.Rows(i)("Rut").ToString.Replace("-", "") + "'")(0)("IdAlumno")
            Dim ptj As Integer = 0
            Dim punt As Decimal = 0

            ' The first and last columns are skipped. With 5 columns, j runs 1 to 3, and each
            ' column name is used as the Pregunta value.
            For j = 1 To puntajes.Columns.Count - 2
                cmd.Parameters.Clear()
                ' Deleting before inserting makes the save repeatable. Saving the same sheet twice
                ' leaves one row per student and question rather than duplicates.
                cmd.CommandText = "DELETE FROM CorrAbtas" + tipo + " WHERE IdPrueba = @pr AND IdAlumno = @alum and Pregunta = @preg"
                cmd.Parameters.AddWithValue("@alum", rut_alumno)
                cmd.Parameters.AddWithValue("@pr", id)
                cmd.Parameters.AddWithValue("@preg", puntajes.Columns(j).ColumnName)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                    MsgBox("Error Borrando")
                End Try

                cmd.CommandText = "INSERT INTO CorrAbtas" + tipo + "(IdAlumno,IdPrueba,Pregunta,Puntaje) VALUES (@alum,@pr,@preg,@punt)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@alum", rut_alumno)
                cmd.Parameters.AddWithValue("@pr", id)
                cmd.Parameters.AddWithValue("@preg", puntajes.Columns(j).ColumnName)
                cmd.Parameters.AddWithValue("@punt", puntajes(i)(j))
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                    MsgBox("Error Guardando")
                End Try
            Next
        Next
    End Sub
End Class
