' Stores and reads scores and compressed answer-sheet images for open-ended questions, and runs
' lookups and checks against the school database. Every method sets the shared command's
' connection string from its rutacn argument and replaces the command's text and parameters, so
' one call must finish before the next starts. idrel_ensayo relies on this by loading all its rows
' into a table before it calls idrel_anterior, which reuses the same command, in a loop. The tipo
' argument is joined into table names, so it picks a table family such as CorrAbtasSIMCE or
' PruebasPSU. Database errors are caught, mostly by showing a message box.
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.IO.Compression
Partial Public Class ConexionDB



    ''' <summary>
    ''' Saves every sheet listed in img and every per-question score in puntajes for test id, after
    ''' mapping each Rut to IdAlumno through one load of Alumnos. Each insert opens and closes its
    ''' own connection. A failed insert shows "Error" and the loops go on, so rows already written
    ''' stay stored.
    ''' </summary>
    Public Shared Sub guardarAbiertas(ByVal rutacn As String, ByVal img As DataTable, ByVal puntajes As DataTable, ByVal id As Long, ByVal tipo As String, ByVal temp As String)

        Dim tb As New DataTable
        Dim rhoja() As String
        Dim ext As String
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        cmd.CommandText = "SELECT IdAlumno, Rut FROM Alumnos"
        da.SelectCommand = cmd

        Try
            ' Fill opens and closes the connection itself when it is closed. If this load fails,
            ' nothing is saved, as no student could be matched.
            da.Fill(tb)
        Catch ex As Exception
            MsgBox(ErrorToString)
            Exit Sub
        End Try

        Dim ida As Long = 0
        Dim hojas As Byte() = {}

        For f = 0 To img.Rows.Count - 1
            ' Every Rut in img must exist in Alumnos. Indexing the first match throws when the Rut
            ' is missing. Ruts are stored without the hyphen.
            ida = tb.Select("Rut = '" & img(f)("Rut").ToString.Replace("-", "") & "'")(0)("IdAlumno")
            ' Column 2 holds one or more file paths joined by "|", so "a.jpg|b.png" stores two
            ' rows for this student.
            rhoja = img(f)(2).ToString.Split("|")
            For z = 0 To rhoja.Length - 1
                ' ext keeps its leading dot, such as ".jpg". It names the temp copy and is stored
                ' in Ext, so a reader can restore the file type.
                ext = Path.GetExtension(rhoja(z))
                ' The sheet is copied under a fixed name inside the temp folder, and only the copy
                ' is read.
                File.Copy(rhoja(z), Path.Combine(temp, "hoja" & ext), True)
                ' The nested Using blocks dispose the DeflateStream before hoja.cmp is read below,
                ' which flushes the last compressed block. Reading it any earlier could return
                ' incomplete data.
                Using archivoOriginal As FileStream = New FileStream(Path.Combine(temp, "hoja" & ext), FileMode.Open)
                    Using archivoZip As FileStream = New FileStream(Path.Combine(temp, "hoja.cmp"), FileMode.Create)
                        Using instanciaZip As DeflateStream = New DeflateStream(archivoZip, CompressionMode.Compress)
                            archivoOriginal.CopyTo(instanciaZip)
                        End Using
                    End Using
                End Using
                ' The stored bytes are raw deflate data with no zip header, so whatever reads Hoja
                ' back must inflate it with a DeflateStream.
                hojas = File.ReadAllBytes(Path.Combine(temp, "hoja.cmp"))

                ' With tipo "SIMCE" the row goes to HojasAbtasSIMCE. The same tipo must be used
                ' when the sheets are read back.
                cmd.CommandText = "INSERT INTO HojasAbtas" & tipo & "(IdAlumno,IdPrueba,Hoja,Ext) VALUES (@alum,@pr,@hoja,@ext)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@alum", ida)
                cmd.Parameters.AddWithValue("@pr", id)
                cmd.Parameters.AddWithValue("@hoja", hojas)
                cmd.Parameters.AddWithValue("@ext", ext)

                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                    MsgBox("Error")
                End Try
                ' Both temp files are removed after each sheet, so the next sheet, even with the
                ' same extension, starts from an empty slot.
                File.Delete(Path.Combine(temp, "hoja.cmp"))
                File.Delete(Path.Combine(temp, "hoja" & ext))
            Next
        Next
        Dim pt As Integer
        Dim rpt As Decimal
        For a = 0 To puntajes.Rows.Count - 1
            pt = 0
            rpt = 0D
            ' The same Rut lookup as for the sheets; a student in puntajes must also exist in
            ' Alumnos.
            ida = tb.Select("Rut = '" & puntajes(a)("Rut").ToString.Replace("-", "") & "'")(0)("IdAlumno")
            ' The first and last columns are skipped and every column between them is one question
            ' named by its header. With five columns, b runs from 1 to 3, giving three inserts per
            ' student.
            For b = 1 To puntajes.Columns.Count - 2
                cmd.CommandText = "INSERT INTO CorrAbtas" & tipo & "(IdAlumno,IdPrueba,Pregunta,Puntaje) VALUES (@alum,@pr,@preg,@punt)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@alum", ida)
                cmd.Parameters.AddWithValue("@pr", id)
                cmd.Parameters.AddWithValue("@preg", puntajes.Columns(b).ColumnName)
                cmd.Parameters.AddWithValue("@punt", puntajes(a)(b))
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                    MsgBox("Error")
                End Try
            Next


        Next
    End Sub
    ''' <summary>
    ''' Returns one row per stored question score of student alum in test id. When ab is zero or
    ''' less, no query runs and an empty table with no columns comes back.
    ''' </summary>
    Public Shared Function PtjeAbtasTodas(ByVal rutacn As String, ByVal alum As Long, ByVal id As Long, ByVal tipo As String, ByVal ab As Integer) As DataTable
        Dim tb As New DataTable

        If ab > 0 Then
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            cmd.CommandText = "SELECT C.Pregunta, C.Puntaje FROM CorrAbtas" & tipo & " C WHERE C.IdAlumno = @alum AND C.IdPrueba = @id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@alum", alum)
            cmd.Parameters.AddWithValue("@id", id)

            Try
                cn.Open()
                da.Fill(tb)
                cn.Close()
            Catch ex As Exception
                cn.Close()
                MsgBox(ErrorToString)
            End Try
        End If
        Return tb
    End Function
    ''' <summary>
    ''' Sums the student's scores, counting only questions whose PregAbtas row has Anulada = 0. If
    ''' no rows match, SUM gives NULL, and converting that to Decimal throws inside the Try, so dc
    ''' stays 0.
    ''' </summary>
    Public Shared Function PtjeAbtas(ByVal rutacn As String, ByVal alum As Long, ByVal id As Long, ByVal tipo As String, ByVal ab As Integer) As Decimal
        Dim dc As Decimal = 0D

        ' Callers pass ab > 0 to ask for the sum; otherwise 0 is returned without touching the
        ' database.
        If ab > 0 Then
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999
            cmd.CommandText = "SELECT SUM(C.Puntaje) FROM CorrAbtas" & tipo & " C inner join PregAbtas" & tipo & " as P on P.IdPrueba = C.IdPrueba and P.Pregunta=C.Pregunta WHERE C.IdAlumno = @alum AND C.IdPrueba = @id and P.Anulada = 0"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@alum", alum)
            cmd.Parameters.AddWithValue("@id", id)

            Try
                cn.Open()
                ' Any other failure is swallowed silently as well, so a result of 0 cannot tell no
                ' score apart from an error.
                dc = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                cn.Close()

            End Try


        End If
        Return dc
    End Function
    ''' <summary>
    ''' Loads the question list of test id, with each question's PMax and Anulada flag, ordered by
    ''' Pregunta.
    ''' </summary>
    Public Shared Function PtjeAbtas(ByVal rutacn As String, ByVal id As Long, ByVal tipo As String) As DataTable
        Dim tb As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Only these four tipo values reach a table name here. Any other value queries
        ' PregAbtasCurr for IdPrueba 0, which still yields the same three columns.
        If tipo = "Curr" Or tipo = "SIMCE" Or tipo = "Libre" Or tipo = "Diag" Then
            cmd.CommandText = "SELECT Pregunta, PMax, Anulada FROM PregAbtas" & tipo & " WHERE IdPrueba = @id ORDER BY Pregunta ASC"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
        Else
            cmd.CommandText = "SELECT Pregunta, PMax, Anulada FROM PregAbtasCurr WHERE IdPrueba = 0"
        End If

        da.SelectCommand = cmd

        Try
            da.Fill(tb)

        Catch ex As Exception
            MsgBox(ErrorToString)
        End Try


        Return tb
    End Function

    '---------------------------------------------------------

    Public Shared Function isDBAsigOK(rutacn As String) As Boolean
        ' Passes when rows 2 through 15 carry exactly these names, with case and accents included.
        ' valid starts at 1, so fourteen matches reach 15. Rows with other Ids are ignored and
        ' don't fail the check.
        Dim asignaturas As DataTable = New DataTable()
        asignaturas = loadAsig(rutacn)
        Dim asign As DataView = New DataView(asignaturas)
        asign.Sort = "IdAsignatura ASC"
        Dim dtasig As DataTable = asign.ToTable()
        Dim valid As Integer = 1

        For Each rw As DataRow In dtasig.Rows
            ' Matches are counted per row, not per distinct Id, so a repeated matching row also
            ' adds one.
            If CInt(rw("IdAsignatura")) = 2 And CStr(rw("Nombre")) = "Artes Visuales" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 3 And CStr(rw("Nombre")) = "Ciencias Naturales" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 4 And CStr(rw("Nombre")) = "Educación Física y Salud" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 5 And CStr(rw("Nombre")) = "Historia, Geografía y Ciencias Sociales" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 6 And CStr(rw("Nombre")) = "Lenguaje y Comunicación" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 7 And CStr(rw("Nombre")) = "Matemática" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 8 And CStr(rw("Nombre")) = "Música" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 9 And CStr(rw("Nombre")) = "Orientación" Then
                valid += 1
            End If
            If CInt(rw("IdAsignatura")) = 10 And CStr(rw("Nombre")) = "Tecnología" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 11 And CStr(rw("Nombre")) = "Inglés" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 12 And CStr(rw("Nombre")) = "Biología" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 13 And CStr(rw("Nombre")) = "Física" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 14 And CStr(rw("Nombre")) = "Química" Then
                valid += 1
            End If

            If CInt(rw("IdAsignatura")) = 15 And CStr(rw("Nombre")) = "Filosofía y Psicología" Then
                valid += 1
            End If

            ' The loop stops at the first moment the count reaches 15.
            If valid = 15 Then Exit For
        Next

        If valid = 15 Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Shared Function isDBGradosOK(rutacn As String) As Boolean
        ' Same kind of check for grades: Ids 1 to 12 must carry these exact names, and the count
        ' starts at 0, so twelve matches are needed.
        Dim grados As DataTable = New DataTable()
        grados = loadGrad(rutacn)
        Dim grd As DataView = New DataView(grados)
        grd.Sort = "IdGrado ASC"
        Dim dtgrad As DataTable = grd.ToTable()
        Dim contador As Integer = 0

        For Each rw As DataRow In dtgrad.Rows
            If CInt(rw("IdGrado")) = 1 And CStr(rw("Nombre")) = "Primero Básico" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 2 And CStr(rw("Nombre")) = "Segundo Básico" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 3 And CStr(rw("Nombre")) = "Tercero Básico" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 4 And CStr(rw("Nombre")) = "Cuarto Básico" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 5 And CStr(rw("Nombre")) = "Quinto Básico" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 6 And CStr(rw("Nombre")) = "Sexto Básico" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 7 And CStr(rw("Nombre")) = "Séptimo Básico" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 8 And CStr(rw("Nombre")) = "Octavo Básico" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 9 And CStr(rw("Nombre")) = "Primero Medio" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 10 And CStr(rw("Nombre")) = "Segundo Medio" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 11 And CStr(rw("Nombre")) = "Tercero Medio" Then
                contador += 1
            End If

            If CInt(rw("IdGrado")) = 12 And CStr(rw("Nombre")) = "Cuarto Medio" Then
                contador += 1
            End If

            If contador = 12 Then Exit For

        Next

        If contador = 12 Then
            Return True
        Else
            Return False

        End If
    End Function
    ''' <summary>
    ''' Builds a comma-separated list of this ensayo's IdRel values, each followed by the previous
    ''' grade's IdRel when one exists. Rows 21 and 34, where 21 leads to 15, give "21, 15, 34". No
    ''' rows give an empty string.
    ''' </summary>
    Public Shared Function idrel_ensayo(ByVal idensayo As Integer, rutacn As String) As String
        'esta funcion retorna las relaciones que se utilizan en el simce
        Dim idrel1 As String = ""


        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim tb As New DataTable
        cmd.CommandText = "SELECT IdRel FROM DistEnsayosSIMCE WHERE IdEnsayo=@id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idensayo)
        Try
            cn.Open()
            ' Load reads every row before the connection closes, so the idrel_anterior calls below
            ' can overwrite the shared command without losing data.
            tb.Load(cmd.ExecuteReader)
            cn.Close()
            For i As Integer = 0 To tb.Rows.Count - 1
                If i = 0 Then
                    idrel1 = tb.Rows(i)(0).ToString
                Else
                    idrel1 &= ", " & tb.Rows(i)(0).ToString
                End If

                Try
                    Dim idrel2 As Integer = idrel_anterior(idensayo, CInt(tb.Rows(i)(0).ToString), rutacn)
                    ' A result of zero or less means no previous relation, and nothing is
                    ' appended.
                    If idrel2 > 0 Then
                        idrel1 &= ", " & idrel2
                    End If
                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception
            MsgBox("Se produjo un error al  buscar cursos del SIMCE. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try


        Return idrel1
    End Function

    ''' <summary>
    ''' Reads the subject and grade of idrel, lowers the grade by one and passes both to loadIdrel.
    ''' A relation of grade 4 is looked up as grade 3. On a query error it returns 0.
    ''' </summary>
    Public Shared Function idrel_anterior(ByVal idensayo As Integer, ByVal idrel As Integer, rutacn As String) As Integer
        'con esta funcion se consigue el idrel del ensayo del año anterior
        Dim idrel_previo As Integer = 0
        Dim idGrado As Integer = 0
        Dim idAsig As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT IdAsignatura FROM RelAsigGrad WHERE IdRel=@id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idrel)
        Try
            cn.Open()
            ' A missing IdRel makes ExecuteScalar return Nothing, which converts to 0 here.
            idAsig = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al  buscar cursos del SIMCE. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return idrel_previo

        End Try

        cmd.CommandText = "SELECT IdGrado FROM RelAsigGrad WHERE IdRel=@id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idrel)
        Try
            cn.Open()
            idGrado = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al  buscar cursos del SIMCE. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return idrel_previo

        End Try

        ' Grade 1 becomes 0, and a missing relation becomes -1; both are passed on unchanged.
        idGrado = idGrado - 1

        idrel_previo = loadIdrel(rutacn, idAsig, idGrado)

        Return idrel_previo
    End Function
    Public Shared Function loadGradosSIMCE(ByVal rutacn As String, ByVal Idrel1 As String) As DataTable
        Dim tb As New DataTable

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.Parameters.Clear()
        Dim rels As New List(Of String)
        If Idrel1 IsNot Nothing Then
            Dim partes() As String = Idrel1.Split(","c)
            For k As Integer = 0 To partes.Length - 1
                rels.Add("@rel" & k.ToString)
                cmd.Parameters.AddWithValue("@rel" & k.ToString, partes(k).Trim)
            Next
        End If
        cmd.CommandText = "SELECT CONCAT(G.Nombre, ' ', A.Nombre) as Nombre ,G.IdGrado, R.IdRel FROM Grados G INNER JOIN RelAsigGrad R ON G.IdGrado = R.IdGrado inner join Asignaturas as A on A.IdAsignatura = R.IdAsignatura WHERE R.IdRel IN (" & String.Join(", ", rels) & ") ORDER BY G.IdGrado ASC"
        da.SelectCommand = cmd
        Try
            ' Spins until the connection reports Closed, so Open is not called on a connection
            ' that is still in use.
            Do While cn.State <> ConnectionState.Closed

            Loop

            cn.Open()
            da.Fill(tb)
            cn.Close()


        Catch ex As Exception
            MsgBox("Se produjo un error al cargar grados disponibles para el ensayo en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try


        Return tb
    End Function
    ''' <summary>
    ''' The result is set through the function name. Any non-zero numeric value read converts to
    ''' True.
    ''' </summary>
    Public Shared Function aplicableWeb(ByVal idprueba As Integer, ByVal tipo As String, rutacn As String) As Boolean
        Dim admin As Integer = 0


        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        ' tipo becomes part of the table name; the Mini variants are read from the PSU and PTU
        ' tables. A missing row converts Nothing to False.
        tipo = tipo.Replace("Mini", "")
        cmd.CommandText = "SELECT AplicableWeb FROM Pruebas" & tipo & " WHERE IdPrueba=@id "
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idprueba)
        Try
            cn.Open()
            aplicableWeb = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al verificar si la prueba es aplicable como web. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            aplicableWeb = False
            ' Leaves with the False set just above.
            Exit Function

        End Try
    End Function
    ''' <summary>
    ''' Reads the BasePreg flag of the test. On an error, Exit Function returns the function's
    ''' default of False, and a missing row also gives False.
    ''' </summary>
    Public Shared Function desdeBanco(ByVal idprueba As Integer, ByVal tipo As String, rutacn As String) As Boolean
        Dim dbba As Boolean = False
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        tipo = tipo.Replace("Mini", "")
        cmd.CommandText = "SELECT BasePreg FROM Pruebas" & tipo & " WHERE IdPrueba=@id "
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idprueba)
        Try
            cn.Open()
            dbba = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al verificar si la prueba es del banco de preguntas Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Function

        End Try
        Return dbba
    End Function
    ''' <summary>
    ''' Reads whether column PDF plus numero, such as PDF2 for numero 2, holds a value for the test.
    ''' Only exactly "PSUMini" and "PTUMini" are mapped to their base tables here.
    ''' </summary>
    Public Shared Function pdf_null(ByVal idprueba As Integer, ByVal tipo As String, ByVal numero As Integer, ByVal rutacn As String) As Boolean
        Dim pdf As Boolean = False
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        If tipo = "PSUMini" Then
            tipo = "PSU"
        End If
        If tipo = "PTUMini" Then
            tipo = "PTU"
        End If
        ' ISNULL gives 0 for a present value, which yields 'TRUE'. A NULL column gives 1, which
        ' yields 'FALSE'. So the result is True when a file is stored.
        cmd.CommandText = "SELECT CASE ISNULL(PDF" & numero.ToString & ") WHEN 0 THEN 'TRUE' ELSE 'FALSE' END FROM Pruebas" & tipo & " WHERE IdPrueba=@id"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idprueba)

        Try
            cn.Open()
            ' The text 'TRUE' or 'FALSE' converts to Boolean. A missing row gives Nothing, which
            ' converts to False.
            pdf = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al verificar si el PDF " & numero.ToString & " tiene archivo válido Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Exit Function

        End Try
        Return pdf

    End Function

End Class
