' Imports student rows from the first worksheet of an Excel workbook into the course database and
' marks the result of each row in the workbook itself. The header row is scanned for the needed
' columns first, and the import stops at once if a required one is missing. Each row is then
' checked for a retirement date. When the web flag is set, it is linked to the client through the
' cn_main connection. It is then placed in a course on the cn connection, and both connections are
' used through the shared cmd object. Every outcome gets a cell colour in columns A to Y and often
' a note in column Z. The workbook is saved at the end with a summary of the counts.
Imports MySql.Data.MySqlClient

Partial Public Class CargaBase

    ''' <summary>
    ''' rutacn becomes cn's connection string, and rutaexcel is the workbook to open. barracarga is
    ''' advanced once per finished row, and aaa is only refreshed so the form repaints during the
    ''' long loop. cliente is the client id written to RelAlumClien, and web switches the cn_main
    ''' steps on or off. The method relies on exapp, exbook, exsheet, cn, cn_main and cmd, which are
    ''' declared outside it and reassigned here.
    ''' </summary>
    Shared Sub importarAlumnosSIGE(ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar, ByVal aaa As Form, ByVal cliente As Long, web As Boolean)
        ' Set for each row from the course lookup; 0 means no course was found and triggers course
        ' creation.
        Dim Idcurso As Integer = 0

        ' Local database id of the current row's student, filled after the insert or in the
        ' MySqlException branch and used by every later statement for the row.
        Dim IdAlum As Integer = 0

        Dim ColGrado As String = ""
        Dim ColCurso As String = ""
        Dim ColLetra As String = ""
        Dim ColRun As String = ""
        Dim ColDv As String = ""
        Dim ColNom As String = ""
        Dim ColPa As String = ""
        Dim ColMa As String = ""
        Dim ColEmail As String = ""
        Dim ColRetiro As String = ""

        Dim ColEnse As String = ""

        ' Starts as the sheet's grade code and is remapped by the teaching-type Select Case into
        ' the IdGrado given to a newly created course.
        Dim flagorden As Integer = 0

        data = New DataTable
        data2 = New DataTable
        data3 = New DataTable
        data_ole = New DataTable
        data2_ole = New DataTable
        data3_ole = New DataTable
        ' Counts rows that fail the RUT check (marked with index 3); the final message shows it as
        ' "Otros Problemas".
        Dim alumretirado As Integer = 0
        ' Counts every row marked with index 6: retired, unknown grade code, course not found,
        ' mail already used or student already in the course. The final message labels it
        ' "Retirados".
        Dim noenconti As Integer = 0
        ' Counts rows that reach the final colour index 4, meaning the student was given a fresh
        ' course assignment.
        Dim alumnuevo As Integer = 0

        ' A new Excel instance has no other workbooks, so Item(1) right after Open is the file
        ' just opened. Only its first worksheet is read.
        exapp = New Microsoft.Office.Interop.Excel.Application
        exapp.Workbooks.Open(rutaexcel)
        exbook = exapp.Workbooks.Item(1)
        exsheet = CType(exbook.Worksheets.Item(1), Microsoft.Office.Interop.Excel.Worksheet)

        'Determinamos en qué columna de excel carga cada columna necesaria
        'Asignamos la conexión a nuestro objeto connection
        cn.ConnectionString = rutacn
        ' cmd is reused for every statement on both connections, so each block sets Connection,
        ' CommandText and Parameters itself before executing. The web block switches cmd to
        ' cn_main, and the course lookup switches it back to cn.
        cmd.Connection = cn

        'Editamos el progress bar
        'Primero damos el máximo, basado en la cantidad de fila que tiene el excel
        barracarga.Maximum = exsheet.UsedRange.Rows.Count - 1
        'Luego damos un valor inicial a 0
        barracarga.Value = 0

        'Verificamos las columnas existentes, tomando los datos de fecha salida, es decir, todos los alumnos retirados
        'Tomamos rut, desc grado y curso
        'Debido a que este excel no esta planificado para DBF, lo haremos solo con reconocimiento de columnas en letras
        Dim letras() As String = {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z"}

        ' Only row 1 of columns A to Z is read. Headers beyond Z are never found, and if a header
        ' text appears twice the later column wins. For example, "Run" in C3's column gives ColRun
        ' = "C".
        For cont = 0 To 25
            'Tomamos el valor de la celda con la letra seleccionada y el valor constante
            'Evaluamos ese valor, en caso de ser igual al que buscamos guardamos en la variables letra
            If Not exsheet.Cells.Range(letras(cont) & "1").Value Is Nothing Then
                ' The match is exact text, including case, accents and the trailing dot of "Dígito
                ' Ver.". A numeric header or one with extra spaces never matches.
                Select Case exsheet.Cells.Range(letras(cont) & "1").Value
                    Case "Cod Grado"
                        ColGrado = letras(cont)
                        Exit Select
                    Case "Desc Grado"
                        ColCurso = letras(cont)
                        Exit Select
                    Case "Letra Curso"
                        ColLetra = letras(cont)
                        Exit Select
                    Case "Run"
                        ColRun = letras(cont)
                        Exit Select
                    Case "Dígito Ver."
                        ColDv = letras(cont)
                        Exit Select
                    Case "Nombres"
                        ColNom = letras(cont)
                        Exit Select
                    Case "Apellido Paterno"
                        ColPa = letras(cont)
                        Exit Select
                    Case "Apellido Materno"
                        ColMa = letras(cont)
                        Exit Select
                    Case "Email"
                        ColEmail = letras(cont)
                        Exit Select
                    Case "Fecha Retiro"
                        ColRetiro = letras(cont)
                        Exit Select
                    Case "Cod Tipo Enseñanza"
                        ColEnse = letras(cont)
                        Exit Select
                End Select
            End If
        Next

        'Verificamos si no tenemos alguna de las variables columnas en null, en ese caso mandamos un error, asociado a la columna y no podemos continuar
        If (ColGrado = "" Or ColCurso = "" Or ColLetra = "" Or ColRun = "" Or ColDv = "" Or ColNom = "" Or ColPa = "" Or ColMa = "" Or ColEnse = "") Then
            Dim mensaje As String = ""
            If ColGrado = "" Then
                mensaje = "'Cod Grado'"
            End If
            If ColCurso = "" Then
                If Not mensaje = "" Then
                    mensaje = mensaje & ", "
                End If
                mensaje = mensaje & "'Desc Grado'"
            End If
            If ColLetra = "" Then
                If Not mensaje = "" Then
                    mensaje = mensaje & ", "
                End If
                mensaje = mensaje & "'Letra Curso'"
            End If
            If ColRun = "" Then
                If Not mensaje = "" Then
                    mensaje = mensaje & ", "
                End If
                mensaje = mensaje & "'Run'"
            End If
            If ColDv = "" Then
                If Not mensaje = "" Then
                    mensaje = mensaje & ", "
                End If
                mensaje = mensaje & "'Dígito Ver.'"
            End If
            If ColNom = "" Then
                If Not mensaje = "" Then
                    mensaje = mensaje & ", "
                End If
                mensaje = mensaje & "'Nombres'"
            End If
            If ColPa = "" Then
                If Not mensaje = "" Then
                    mensaje = mensaje & ", "
                End If
                mensaje = mensaje & "'Apellido Paterno'"
            End If
            If ColMa = "" Then
                If Not mensaje = "" Then
                    mensaje = mensaje & ", "
                End If
                mensaje = mensaje & "'Apellido Materno'"
            End If
            If ColEnse = "" Then
                If Not mensaje = "" Then
                    mensaje = mensaje & ", "
                End If
                mensaje = mensaje & "'Cod Tipo Enseñanza'"
            End If
            ' Email is joined with " y " instead of a comma, so missing Run and Email give "'Run'
            ' y 'Email'". Email alone never reaches this block, because it is not part of the
            ' outer condition.
            If ColEmail = "" Then
                If Not mensaje = "" Then
                    mensaje = mensaje & " y "
                End If
                mensaje = mensaje & "'Email'"
            End If
            MsgBox("No se encontraron las Columnas " & mensaje & ", No se puede continuar.", MsgBoxStyle.Critical, "Error")

            ' Leaves before any row is touched, so the workbook is neither saved nor marked.
            Exit Sub
        Else
            ' Only a warning; with no Email column every row later gets an address built from RUN,
            ' check digit and the fixed domain suffix.
            If ColEmail = "" Then
                MsgBox("No se encontro la Columna 'Email', los alumnos se incorporaran igualmente", MsgBoxStyle.Critical, "Error")
            End If
            'Sino se entrega una columna email, se crean por formato los correos, dejandolos al momento del ingreso del alumno
        End If

        'sino hay problema, iniciamos la inserción de datos,

        'Debemos verificar que aluno tiene un RUT y ver si corresponde a un retiro
        'ademas debemos ver si el email del alumno se encuentra presente como un email, ya que puede ser un error
        Dim exrowsCli As Microsoft.Office.Interop.Excel.Range
        ' All cell addresses below are built as column letter plus row number, so ColRun "C" on
        ' row 7 reads "C7".
        exrowsCli = exsheet.Cells
        Dim numerorow1 As Integer
        ' Row 1 is the header, so the data rows are 2 through the used row count, which matches
        ' the progress bar maximum set to that count minus one. Each path that finishes a row adds
        ' one to the bar.
        For numerorow1 = 2 To exsheet.UsedRange.Rows.Count
            ' Repaints the calling form between rows, because the whole import runs on the UI
            ' thread.
            aaa.Refresh()
            'Dentro del for, establecemos las variables de las celdas a trabajar
            'Primero evaluamos la fecha de retiro para no ingresar a quien ya se retiro
            Dim fecharet As Date = Now
            'Probamos si existe el campo fecha y no salta la excepción, ya que esto impide que no se tome alguna fecha previa al ingreso del alumno en el sistema
            Try
                ' A cell that cannot be converted throws, and the fallback of 1999-01-01 then
                ' counts as "not retired". An empty cell converts to the minimum date, which also
                ' passes the check below.
                fecharet = CDate(exrowsCli.Range(ColRetiro & (numerorow1).ToString).Value)
            Catch ex As Exception
                fecharet = New Date(1999, 1, 1)
            End Try

            ' Only a retirement date after 2000-01-01 diverts the row to the "Alumno retirado"
            ' branch. For example, 15/03/2021 is marked retired, while a blank or bad cell imports
            ' normally.
            If fecharet <= New Date(2000, 1, 1) Or ColRetiro = "" Then
                ' The cn_main steps run only when web is True. A row stopped here by the
                ' duplicate-mail check never reaches the local import below.
                If web = True Then
                    'Verificamos primero si el alumno existe, ya que no estamos buscando la correlación alumno-cliente en esta importación, sino uno a muchos
                    cmd.Connection = cn_main
                    ' The RUT key is the Text of the Run cell followed by the Text of the check
                    ' digit cell, with no separator. For example, "1234567" and "K" give
                    ' "1234567K".
                    cmd.CommandText = "SELECT IdAlumno FROM Alumnos R WHERE Rut = @Rut"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Rut", exrowsCli.Range(ColRun & (numerorow1).ToString).Text.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Text.ToString) 'RUT
                    'Creamos una variable que tomara el Id del alumno en caso de existir
                    Dim IdAlumno As Integer = 0
                    Try
                        cn_main.Open()
                        ' When no row matches, ExecuteScalar returns Nothing, which becomes 0 in
                        ' the Integer. So IdAlumno below 1 means the student is not yet in
                        ' Alumnos.
                        IdAlumno = cmd.ExecuteScalar
                        cn_main.Close()
                    Catch ex As Exception
                        ' A failed lookup aborts the whole import. The workbook is saved with the
                        ' marks made so far, and Excel is closed.
                        MsgBox("Se produjo un error al importar los datos main. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                        exbook.Save()
                        cn_main.Close()
                        exapp.Quit()
                        cerrarExcel()
                        Exit Sub
                    End Try
                    ' New student: insert with a mail and a generated password, then read back the
                    ' id so that the Finally block can link it to the client.
                    If IdAlumno < 1 Then
                        cmd.Connection = cn_main
                        ' CommandTimeout stays set on cmd for every later statement, on both
                        ' connections.
                        cmd.CommandTimeout = 999999
                        cmd.CommandText = "INSERT INTO Alumnos(Rut,Correo,Pass) VALUES (@Rut,@Correo,@Pass)"
                        'Limpiamos el comand con parametros anteriores
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@Rut", exrowsCli.Range(ColRun & (numerorow1).ToString).Text.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Text.ToString) 'RUT
                        'Flag mail
                        If ColEmail = "" Then
                            cmd.Parameters.AddWithValue("@Correo", exrowsCli.Range(ColRun & (numerorow1).ToString).Text.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Text.ToString & "@alumnos.example")
                        Else
                            If exrowsCli.Range(ColEmail & (numerorow1).ToString).Text.ToString = "" Then
                                cmd.Parameters.AddWithValue("@Correo", exrowsCli.Range(ColRun & (numerorow1).ToString).Value.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Value.ToString & "@alumnos.example")
                                exrowsCli.Range(ColEmail & (numerorow1).ToString, ColEmail & (numerorow1).ToString).Value = exrowsCli.Range(ColRun & (numerorow1).ToString).Value.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Value.ToString & "@alumnos.example"
                            Else
                                cmd.Parameters.AddWithValue("@Correo", exrowsCli.Range(ColEmail & (numerorow1).ToString).Value.ToString) 'Correo
                            End If
                        End If
                        ' The password is whatever generaClave returns for a length of 10.
                        cmd.Parameters.AddWithValue("@Pass", generaClave(10))
                        Try
                            cn_main.Open()
                            cmd.ExecuteNonQuery()
                            cn_main.Close()
                            'Segundo proceso
                            cmd.CommandText = "SELECT IdAlumno FROM Alumnos WHERE Rut = @Rut"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@Rut", exrowsCli.Range(ColRun & (numerorow1).ToString).Text.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Text.ToString) 'RUT
                            cn_main.Open()
                            IdAlumno = CLng(cmd.ExecuteScalar)
                            cn_main.Close()
                        Catch ex As Exception
                            cn_main.Close()
                            cmd.CommandText = "SELECT COUNT(*) FROM Alumnos WHERE Correo = @Correo"
                            cn_main.Open()
                            ' The mail already belongs to some student. The row is marked with
                            ' index 6 and the address, and Continue For skips the rest of the row.
                            ' The Finally block below still runs first.
                            If CInt(cmd.ExecuteScalar) > 0 Then
                                cn_main.Close()
                                barracarga.Value += 1

                                'Flag booleano para evaluar si el campo email esta en el excel

                                Dim mailbusqueda As String = ""
                                ' Rebuilds the same address chosen for @Correo so the note in
                                ' column Z shows which mail collided.
                                If ColEmail = "" Then
                                    mailbusqueda = exrowsCli.Range(ColRun & (numerorow1).ToString).Text.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Text.ToString & "@alumnos.example"
                                Else
                                    If exrowsCli.Range(ColEmail & (numerorow1).ToString).Text.ToString = "" Then
                                        mailbusqueda = exrowsCli.Range(ColRun & (numerorow1).ToString).Value.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Value.ToString & "@alumnos.example"
                                        mailbusqueda = exrowsCli.Range(ColRun & (numerorow1).ToString).Value.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Value.ToString & "@alumnos.example"
                                    Else
                                        mailbusqueda = exrowsCli.Range(ColEmail & (numerorow1).ToString).Value.ToString
                                    End If
                                End If

                                exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Correo ya utilizado en base de datos. (" & mailbusqueda & ")"
                                noenconti = noenconti + 1
                                Continue For
                            Else
                                cn_main.Close()
                            End If
                        Finally
                            'Luego de eso verificamos si el alumno se existe en la relación con cliente
                            If IdAlumno > 0 Then
                                cmd.CommandText = "SELECT COUNT(*) FROM RelAlumClien WHERE IdAlumno = @IdAlumno AND IdCliente = @IdCliente"
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("@IdAlumno", IdAlumno)
                                cmd.Parameters.AddWithValue("@IdCliente", cliente)
                                cn_main.Open()
                                ' Inserts the student-client pair only when the count is 0, so a
                                ' re-imported sheet does not duplicate RelAlumClien rows.
                                If CInt(cmd.ExecuteScalar) < 1 Then
                                    cn_main.Close()
                                    cmd.CommandText = "INSERT INTO RelAlumClien(IdAlumno,IdCliente) VALUES (@IdAlumno,@IdCliente)"
                                    cn_main.Open()
                                    cmd.ExecuteNonQuery()
                                    cn_main.Close()
                                Else
                                    cn_main.Close()
                                End If
                            End If
                        End Try
                    Else
                        ' The student already exists on cn_main; the same check-then-insert keeps
                        ' one RelAlumClien row per student and client.
                        cmd.CommandText = "SELECT COUNT(*) FROM RelAlumClien WHERE IdAlumno = @IdAlumno AND IdCliente = @IdCliente"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@IdAlumno", IdAlumno)
                        cmd.Parameters.AddWithValue("@IdCliente", cliente)
                        cn_main.Open()
                        'Verificamos si la relación ya existe y si es necesario o no el ingreso del alumno
                        If CInt(cmd.ExecuteScalar) < 1 Then
                            cn_main.Close()
                            cmd.CommandText = "INSERT INTO RelAlumClien(IdAlumno,IdCliente) VALUES (@IdAlumno,@IdCliente)"
                            cn_main.Open()
                            cmd.ExecuteNonQuery()
                            cn_main.Close()
                        Else
                            cn_main.Close()
                        End If
                    End If
                End If
                ' Suffix placed between the grade description and the letter in the course name,
                ' set by some teaching codes to " TP" or " HC".
                Dim letr As String = ""

                'Ingreso de alumno, lo primero que hacemos es buscar el curso en la BD, usando la mezcla de grado y curso
                'Si no lo encuentra crea el curso, tomando la id del grado que tiene en el program
                If exrowsCli.Range(ColGrado & (numerorow1).ToString).Value Is Nothing Or exrowsCli.Range(ColEnse & (numerorow1).ToString).Value Is Nothing Then
                    Exit For
                End If
                ' The grade cell's value is converted to Integer here. The Select Case below
                ' decides, by teaching code, how that grade maps to IdGrado.
                flagorden = exrowsCli.Range(ColGrado & (numerorow1).ToString).Value.ToString

                ' The cell Value is compared with numbers, so a numeric teaching code matches its
                ' Case. Any path that falls through to "Codigo de grado no reconocido." marks the
                ' row with index 6 and skips it.
                Select Case exrowsCli.Range(ColEnse & (numerorow1).ToString).Value
                    ' Codes 165 and 167 map grades 1, 2 and 3 to 4, 6 and 8; every other grade is
                    ' rejected.
                    Case 165
                        If flagorden = 1 Then
                            flagorden = 4
                        Else
                            If flagorden = 2 Then
                                flagorden = 6
                            Else
                                If flagorden = 3 Then
                                    flagorden = 8
                                Else
                                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                    barracarga.Value += 1
                                    noenconti = noenconti + 1
                                    Continue For
                                End If
                            End If
                        End If
                    Case 167
                        If flagorden = 1 Then
                            flagorden = 4
                        Else
                            If flagorden = 2 Then
                                flagorden = 6
                            Else
                                If flagorden = 3 Then
                                    flagorden = 8
                                Else
                                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                    barracarga.Value += 1
                                    noenconti = noenconti + 1
                                    Continue For
                                End If
                            End If
                        End If
                    ' Grade used as is: teaching code 110 with grade 5 gives IdGrado 5 and no
                    ' suffix.
                    Case 110
                        flagorden = flagorden
                    ' Offset codes add 8 to the grade. For example, 610 with grade 3 gives IdGrado
                    ' 11 and the suffix " TP".
                    Case 610
                        letr = " TP"
                        flagorden = flagorden + 8
                    ' Codes 663, 763, 563, 463, 863 and 963 share this mapping: grade 1 to 10, 3
                    ' to 11 and 4 to 12. Grade 2 is rejected. The suffix differs, with " HC" for
                    ' 563 and " TP" for the rest.
                    Case 663
                        letr = " TP"
                        If flagorden = 1 Then
                            flagorden = 10
                        Else
                            If flagorden = 3 Then
                                flagorden = 11
                            Else
                                If flagorden = 4 Then
                                    flagorden = 12
                                Else
                                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                    barracarga.Value += 1
                                    noenconti = noenconti + 1
                                    Continue For
                                End If
                            End If
                        End If
                    Case 710
                        letr = " TP"
                        flagorden = flagorden + 8
                    Case 763
                        letr = " TP"
                        If flagorden = 1 Then
                            flagorden = 10
                        Else
                            If flagorden = 3 Then
                                flagorden = 11
                            Else
                                If flagorden = 4 Then
                                    flagorden = 12
                                Else
                                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                    barracarga.Value += 1
                                    noenconti = noenconti + 1
                                    Continue For
                                End If
                            End If
                        End If
                    Case 510
                        letr = " HC"
                        flagorden = flagorden + 8
                    Case 563
                        letr = " HC"
                        If flagorden = 1 Then
                            flagorden = 10
                        Else
                            If flagorden = 3 Then
                                flagorden = 11
                            Else
                                If flagorden = 4 Then
                                    flagorden = 12
                                Else
                                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                    barracarga.Value += 1
                                    noenconti = noenconti + 1
                                    Continue For
                                End If
                            End If
                        End If
                    ' Codes 360 and 310 use the +8 offset with " HC"; 410 uses it with " TP".
                    Case 360
                        letr = " HC"
                        flagorden = flagorden + 8
                    Case 310
                        letr = " HC"
                        flagorden = flagorden + 8
                    Case 410
                        letr = " TP"
                        flagorden = flagorden + 8
                    ' Code 363 maps grade 1 to 10 and 3 to 12 and sets no suffix, so its course
                    ' names have only the description and the letter.
                    Case 363
                        If flagorden = 1 Then
                            flagorden = 10
                        Else
                            If flagorden = 3 Then
                                flagorden = 12
                            Else
                                exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                barracarga.Value += 1
                                noenconti = noenconti + 1
                                Continue For
                            End If
                        End If
                    Case 463
                        letr = " TP"
                        If flagorden = 1 Then
                            flagorden = 10
                        Else
                            If flagorden = 3 Then
                                flagorden = 11
                            Else
                                If flagorden = 4 Then
                                    flagorden = 12
                                Else
                                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                    barracarga.Value += 1
                                    noenconti = noenconti + 1
                                    Continue For
                                End If
                            End If
                        End If
                    ' Code 10 accepts only grades 4 and 5, mapping them to 20 and 21.
                    Case 10
                        If flagorden = 4 Then
                            flagorden = 20
                        Else
                            If flagorden = 5 Then
                                flagorden = 21
                            Else
                                exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                barracarga.Value += 1
                                noenconti = noenconti + 1
                                Continue For
                            End If
                        End If
                    Case 810
                        letr = " TP"
                        flagorden = flagorden + 8
                    Case 863
                        letr = " TP"
                        If flagorden = 1 Then
                            flagorden = 10
                        Else
                            If flagorden = 3 Then
                                flagorden = 11
                            Else
                                If flagorden = 4 Then
                                    flagorden = 12
                                Else
                                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                    barracarga.Value += 1
                                    noenconti = noenconti + 1
                                    Continue For
                                End If
                            End If
                        End If
                    Case 910
                        letr = " TP"
                        flagorden = flagorden + 8
                    Case 963
                        letr = " TP"
                        If flagorden = 1 Then
                            flagorden = 10
                        Else
                            If flagorden = 3 Then
                                flagorden = 11
                            Else
                                If flagorden = 4 Then
                                    flagorden = 12
                                Else
                                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                                    barracarga.Value += 1
                                    noenconti = noenconti + 1
                                    Continue For
                                End If
                            End If
                        End If
                    ' Any teaching code not listed above, including a text value, rejects the row.
                    Case Else
                        exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                        exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Codigo de grado no reconocido."
                        barracarga.Value += 1
                        noenconti = noenconti + 1
                        Continue For
                End Select

                ' From here on every statement runs on cn, the local database given by rutacn.
                cmd.Connection = cn
                cmd.CommandText = "Select C.IdCurso FROM Cursos C WHERE C.Nombre = @Nombre"
                'Limpiamos los parametros en el comand para hacer una nueva consulta
                cmd.Parameters.Clear()

                ' The course name is the grade description, the suffix, a space and the letter.
                ' For example, description "D", code 510 and letter "B" give "D HC B". Lookup,
                ' insert and re-select must build this string the same way.
                cmd.Parameters.AddWithValue("@Nombre", exrowsCli.Range(ColCurso & (numerorow1).ToString).Value.ToString & letr & " " & exrowsCli.Range(ColLetra & (numerorow1).ToString).Value.ToString)
                Try
                    cn.Open()
                    ' No matching course gives Nothing, which becomes 0 and leads to course
                    ' creation.
                    Idcurso = cmd.ExecuteScalar
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un Error al importar los datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Idcurso = 0
                End Try

                ' Unknown course names are created on the fly under the IdGrado computed from
                ' flagorden.
                If Idcurso <= 0 Then
                    cmd.CommandText = "INSERT INTO Cursos(Nombre,IdGrado) VALUES (@Nombre,@IdGrado)"
                    'Limpiamos los parametros en el comand para hacer una nueva consulta
                    cmd.Parameters.Clear()

                    cmd.Parameters.AddWithValue("@Nombre", exrowsCli.Range(ColCurso & (numerorow1).ToString).Value.ToString & letr & " " & exrowsCli.Range(ColLetra & (numerorow1).ToString).Value.ToString)

                    'Le damos el grado que le corresponde segun el flag de orden.
                    cmd.Parameters.AddWithValue("@IdGrado", flagorden.ToString)

                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()

                        'Cerramos la conexión
                        cn.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un Error al guardar curso. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                        cn.Close()
                    End Try

                    'Creamos comand para obtener el id del curso generado
                    cmd.CommandText = "Select C.IdCurso FROM Cursos C WHERE C.Nombre = @Nombre"
                    'Limpiamos los parametros en el comand para hacer una nueva consulta
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Nombre", exrowsCli.Range(ColCurso & (numerorow1).ToString).Value.ToString & letr & " " & exrowsCli.Range(ColLetra & (numerorow1).ToString).Value.ToString)

                    Try
                        cn.Open()
                        Idcurso = cmd.ExecuteScalar
                        cn.Close()

                    Catch ex As Exception
                        MsgBox("Se produjo un Error al importar los datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                        cn.Close()
                    End Try

                    ' Still no id after creation, so the row is marked and skipped without a
                    ' student insert.
                    If Idcurso <= 0 Then
                        exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                        exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Curso mal escrito o no ingresado a la Base."
                        barracarga.Value += 1
                        noenconti = noenconti + 1
                        Continue For
                    End If
                End If
                'Luego de permitir el ingreso del curso, verificamos si el alumno ya fue importado o no
                'para ello verificaremos primeramente si el Rut existe en la base de datos y si no lo ingresamos
                'para luego buscar su id para el ingreso de notas
                Try
                    ' Unlike the key used elsewhere, verRut gets the cell Values. A false result
                    ' or an exception, such as an empty cell whose Value is Nothing, marks the row
                    ' with index 3 and counts it in alumretirado.
                    If Not verRut(exrowsCli.Range(ColRun & (numerorow1).ToString).Value.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Value.ToString) Then
                        barracarga.Value += 1
                        exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 3
                        exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "RUT no válido."
                        alumretirado = alumretirado + 1
                        Continue For
                    End If
                Catch ex As Exception
                    barracarga.Value += 1
                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 3
                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "RUT no válido."
                    alumretirado = alumretirado + 1
                    Continue For
                End Try

                ' Local insert of the student with a single Nombre field. A failure of type
                ' MySqlException sends the row to the update branch below.
                cmd.CommandText = "INSERT INTO Alumnos(Rut, Nombre, Mail) VALUES (@Rut, @Nombre, @Mail)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Rut", exrowsCli.Range(ColRun & (numerorow1).ToString).Text.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Text.ToString)
                ' Nombre is paternal surname, maternal surname, then given names, separated by
                ' single spaces.
                cmd.Parameters.AddWithValue("@Nombre", exrowsCli.Range(ColPa & (numerorow1).ToString).Text.ToString & " " & exrowsCli.Range(ColMa & (numerorow1).ToString).Text.ToString & " " & exrowsCli.Range(ColNom & (numerorow1).ToString).Text.ToString)
                ' The mail follows the same three-way rule as the web insert, including the
                ' write-back of a built address into a blank Email cell.
                If ColEmail = "" Then
                    cmd.Parameters.AddWithValue("@Mail", exrowsCli.Range(ColRun & (numerorow1).ToString).Text.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Text.ToString & "@alumnos.example")
                Else
                    If exrowsCli.Range(ColEmail & (numerorow1).ToString).Text.ToString = "" Then
                        cmd.Parameters.AddWithValue("@Mail", exrowsCli.Range(ColRun & (numerorow1).ToString).Value.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Value.ToString & "@alumnos.example")
                        exrowsCli.Range(ColEmail & (numerorow1).ToString, ColEmail & (numerorow1).ToString).Value = exrowsCli.Range(ColRun & (numerorow1).ToString).Value.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Value.ToString & "@alumnos.example"
                    Else
                        cmd.Parameters.AddWithValue("@Mail", exrowsCli.Range(ColEmail & (numerorow1).ToString).Value.ToString)
                    End If
                End If
                ' The id query runs with the insert's parameters still attached, so @Rut is
                ' available to it.
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    cmd.CommandText = "SELECT (A.IdAlumno) FROM Alumnos A WHERE Rut = @Rut"
                    cn.Open()
                    IdAlum = cmd.ExecuteScalar
                    cn.Close()
                Catch ex As MySqlException
                    'Si el alumno ya existe, tomamos su id y actualizamos sus datos
                    cn.Close()
                    cmd.CommandText = "SELECT A.IdAlumno FROM Alumnos A WHERE Rut = @Rut"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Rut", exrowsCli.Range(ColRun & (numerorow1).ToString).Text.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Text.ToString)
                    cn.Open()
                    IdAlum = cmd.ExecuteScalar
                    cn.Close()
                    ' The update uses lower-case parameter names that match its own SQL text.
                    cmd.CommandTimeout = 999999
                    cmd.CommandText = "UPDATE Alumnos SET Nombre = @nombre, Mail = @mail WHERE IdAlumno = @alumno"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nombre", exrowsCli.Range(ColPa & (numerorow1).ToString).Text.ToString & " " & exrowsCli.Range(ColMa & (numerorow1).ToString).Text.ToString & " " & exrowsCli.Range(ColNom & (numerorow1).ToString).Text.ToString)
                    cmd.Parameters.AddWithValue("@alumno", IdAlum)
                    If ColEmail = "" Then
                        cmd.Parameters.AddWithValue("@mail", exrowsCli.Range(ColRun & (numerorow1).ToString).Text.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Text.ToString & "@alumnos.example")
                    Else
                        If exrowsCli.Range(ColEmail & (numerorow1).ToString).Text.ToString = "" Then
                            cmd.Parameters.AddWithValue("@mail", exrowsCli.Range(ColRun & (numerorow1).ToString).Value.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Value.ToString & "@alumnos.example")
                            exrowsCli.Range(ColEmail & (numerorow1).ToString, ColEmail & (numerorow1).ToString).Value = exrowsCli.Range(ColRun & (numerorow1).ToString).Value.ToString & exrowsCli.Range(ColDv & (numerorow1).ToString).Value.ToString & "@alumnos.example"
                        Else
                            cmd.Parameters.AddWithValue("@mail", exrowsCli.Range(ColEmail & (numerorow1).ToString).Value.ToString)
                        End If
                    End If
                    ' A failed update is reported in a message box but the row continues, using
                    ' the IdAlum just read.
                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch ex2 As Exception
                        MsgBox("Se produjo un error al editar el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                        cn.Close()
                    End Try
                End Try

                ' Also stores the name parts in their own columns for both new and existing
                ' students. The outer Try has an empty Catch, so an error while building the
                ' parameters is ignored and the row goes on.
                Try
                    cmd.CommandTimeout = 999999
                    cmd.CommandText = "UPDATE Alumnos SET Nombres = @Nombres, ApellidoP = @ApellidoP, ApellidoM = @ApellidoM WHERE IdAlumno = @IdAlumno"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Nombres", exrowsCli.Range(ColNom & (numerorow1).ToString).Text.ToString)
                    cmd.Parameters.AddWithValue("@ApellidoP", exrowsCli.Range(ColPa & (numerorow1).ToString).Text.ToString)
                    cmd.Parameters.AddWithValue("@ApellidoM", exrowsCli.Range(ColMa & (numerorow1).ToString).Text.ToString)
                    cmd.Parameters.AddWithValue("@IdAlumno", IdAlum)
                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al editar el alumno en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                        cn.Close()
                    End Try
                Catch ex As Exception
                End Try

                'Verificamos si el alumno ya tiene un curso asignado
                ' -1 means the student is already in this course.
                cmd.CommandText = "SELECT CASE WHEN SUM(R.IdCurso = @Curso) > 0 THEN -1 ELSE COUNT(*) END FROM RelAlumCur R WHERE R.IdAlumno = @Alumno"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Alumno", IdAlum)
                cmd.Parameters.AddWithValue("@Curso", Idcurso)
                Dim existe As Integer = 0
                Try
                    cn.Open()
                    ' In MySQL the comparison yields 1 or 0, so SUM counts this student's rows for
                    ' this course. Any match gives -1. With no rows at all SUM is NULL, the WHEN
                    ' fails and COUNT(*) gives 0, and rows only for other courses give their
                    ' count. For example, 3 rows elsewhere return 3.
                    existe = cmd.ExecuteScalar
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar los datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    ' A failure here aborts the import without saving the workbook.
                    exapp.Quit()
                    cerrarExcel()
                    Exit Sub
                End Try

                ' An assignment to other courses is deleted with its levels, and existe is reset
                ' to 0. The student is therefore reassigned to the course from this row, and the
                ' note in column Z records it.
                If existe > 0 Then
                    ' Course rows go first, then NivelAlumno. If either delete fails, the method
                    ' saves the workbook and exits without a message.
                    cmd.CommandText = "DELETE FROM RelAlumCur WHERE IdAlumno =  @alumno"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@alumno", IdAlum)
                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                        cmd.CommandText = "DELETE FROM NivelAlumno WHERE IdAlumno = @alumno"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@alumno", IdAlum)
                        Try
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                            existe = 0
                            exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Se hizo re-ingreso del alumno, por lo que se reasigno el curso."
                        Catch ex As Exception
                            cn.Close()
                            exbook.Save()
                            exapp.Quit()
                            cerrarExcel()
                            Exit Sub
                        End Try
                    Catch ex As Exception
                        cn.Close()
                        exbook.Save()
                        exapp.Quit()
                        cerrarExcel()
                        Exit Sub
                    End Try
                End If

                ' Reached for students with no assignment and for those just cleared above; -1
                ' skips to "Alumno previamente ingresado".
                If existe = 0 Then
                    ' Fetches every IdRel of RelAsigGrad for the grade of the chosen course.
                    cmd.CommandText = "SELECT R.IdRel FROM RelAsigGrad R INNER JOIN Cursos C ON R.IdGrado = C.IdGrado WHERE C.IdCurso = @Curso"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Curso", Idcurso)
                    Dim asignaturas As New DataTable
                    Try
                        cn.Open()
                        asignaturas.Load(cmd.ExecuteReader)
                        cn.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al importar los datos. Error en selección de asignatura: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                        cn.Close()
                    End Try

                    ' One RelAlumCur row per IdRel, all with IdNivel '1'. A grade with no IdRel
                    ' inserts nothing, yet the row is still counted as new.
                    For Each fila As DataRow In asignaturas.Rows
                        cmd.CommandText = "INSERT INTO RelAlumCur(IdAlumno, IdCurso, IdRel, IdNivel) VALUES (@Alumno, @Curso, @Rel, '1')"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@Alumno", IdAlum)
                        cmd.Parameters.AddWithValue("@Curso", Idcurso)
                        cmd.Parameters.AddWithValue("@Rel", fila(0))
                        Try
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al importar los datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                            cn.Close()
                            exapp.Quit()
                            cerrarExcel()
                            Exit Sub
                        End Try
                    Next

                    Dim grados As New DataTable
                    ' The parameters are not cleared or set here, so this query depends on @Curso
                    ' still being attached from the statements above. Clearing cmd before this
                    ' line would break it.
                    cmd.CommandText = "SELECT R.IdRel FROM RelAsigGrad R INNER JOIN Grados G ON R.IdGrado = G.IdGrado INNER JOIN Cursos C ON G.IdGrado = C.IdGrado WHERE C.IdCurso = @Curso"
                    Try
                        cn.Open()
                        grados.Load(cmd.ExecuteReader)
                        cn.Close()
                    Catch ex As Exception
                        MsgBox("Se produjo un error al importar los datos. Error en relacionar grados y asignaturas: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                        cn.Close()
                    End Try

                    For Each filaGrado As DataRow In grados.Rows
                        ' One NivelAlumno row per IdRel at level 1, dated today, with average 0. A
                        ' failed insert is reported and the loop goes on with the next IdRel.
                        cmd.CommandText = "INSERT INTO NivelAlumno(IdAlumno, IdRel, Niv, Fecha, Prom) VALUES (@alumno, @rel, @niv, @fecha, @prom)"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@alumno", IdAlum)
                        cmd.Parameters.AddWithValue("@rel", filaGrado(0))
                        cmd.Parameters.AddWithValue("@niv", 1)
                        cmd.Parameters.AddWithValue("@fecha", Today)
                        cmd.Parameters.AddWithValue("@prom", 0)
                        Try
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            cn.Close()
                            MsgBox("Se produjo un error al importar los datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                        End Try
                    Next

                    ' Success: the row gets colour index 4 and is counted in alumnuevo.
                    barracarga.Value += 1
                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 4
                    alumnuevo = alumnuevo + 1
                Else
                    ' existe was -1: the student is already in this course, so nothing is changed
                    ' and the row is marked with index 6.
                    barracarga.Value += 1
                    exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                    exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Alumno previamente ingresado"
                    noenconti = noenconti + 1
                End If

            Else
                ' Retired row: only marked, with the retirement date in column Z; no database
                ' statement runs for it.
                exrowsCli.Range("A" & (numerorow1).ToString, "Y" & (numerorow1).ToString).Interior.ColorIndex = 6
                exrowsCli.Range("Z" & (numerorow1).ToString, "Z" & (numerorow1).ToString).Value = "Alumno retirado. (" & fecharet.ToShortDateString & ")"
                barracarga.Value += 1
                noenconti = noenconti + 1
            End If
        Next

        'cerramos el objeto hoja de calculo
        exrowsCli = Nothing
        'guardamos el libro con la información y resultados del servidor.
        exbook.Save()
        ' The workbook was saved just before, so quitting keeps all marks and notes. cerrarExcel
        ' runs afterwards.
        exapp.Quit()
        cerrarExcel()
        ' Summary of the three counters, in the order alumnuevo, noenconti and alumretirado,
        ' separated by line feeds.
        MsgBox("Alumnos ingresados correctamente: " & alumnuevo.ToString & Chr(10) & "Retirados : " & noenconti.ToString & Chr(10) & "Otros Problemas: " & alumretirado.ToString, MsgBoxStyle.OkOnly, "")

    End Sub
End Class
