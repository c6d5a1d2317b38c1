' Creates a new test and its dependent rows in a MySQL database, using the shared cn connection
' and cmd command. addPruebas first inserts a header row into the Pruebas table chosen by tipo and
' reads back its generated id. It then uses that id as IdPrueba for unit links (Curr only),
' answer-key rows, axis/skill rows and open-question rows. Each statement opens and closes cn on
' its own, so rows written before a failing step stay in the database. Every table name is built
' from tipo, so tipo must be renamed consistently between steps.
Imports MySql.Data.MySqlClient



Partial Public Class ConexionDB

    ''' <summary>
    ''' Returns the new IdPrueba, or 0 if the name check rejects the test or the header insert or id
    ''' read fails. Any failure after the id is read still returns that id. matriz holds one
    ''' DataTable per form, with one row per question and one column per alternative. prega lists
    ''' the open-question numbers, and rtfbytes, maximos and saltos are read at the same indexes.
    ''' Errors are shown with MsgBox, not thrown.
    ''' </summary>
    Public Shared Function addPruebas(ByVal alcalde As Boolean, ByVal nalt As Integer, ByVal tipo As String, ByVal rutacn As String, ByVal nombre As String, ByVal rel As Integer, ByVal prof As Integer, ByVal fecha As Date, ByVal pregc As Integer, ByVal prega() As Integer,
                    ByVal rtfbytes As Byte()(), ByVal maximos() As Integer, ByVal saltos() As Decimal, ByVal formas As Integer, ByVal notamin As Decimal, ByVal p4 As Integer, ByVal p7 As Integer, ByVal des As Integer, ByVal matriz() As DataTable, ByVal año As Integer, ByVal acceso As Boolean, Optional ByVal dt_unidad As DataTable = Nothing, Optional ByVal AplicableWeb As Integer = 0, Optional ByVal ensayo As Integer = 0, Optional ByVal medicion As Integer = 0) As Long


        Dim r As Long = 0
        ' TP tests skip the duplicate-name check. Every other type is rejected, returning 0, when
        ' valida_prueba returns True.
        If tipo = "TP" Then
        Else
            If valida_prueba(tipo, nombre, rel, rutacn) Then
                MsgBox("El nombre de la prueba ya existe. Error: ", MsgBoxStyle.Critical, "Error")
                Return r
            End If
        End If


        r = 0

        ' cn and cmd are shared, so this call repoints them at rutacn and replaces whatever
        ' command they held.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' CommandTimeout is in seconds and applies to every statement this call runs through cmd.
        cmd.CommandTimeout = 999999
        ' A PSU or PTU with other than 80 closed questions is stored as a mini version. For
        ' example, PSU with pregc 40 becomes PSUMini, which still inserts into PruebasPSU but also
        ' writes PregME. The suffix is removed again after the header insert.
        If tipo = "PSU" And Not pregc = 80 Then
            tipo = "PSUMini"
        End If
        If tipo = "PTU" And Not pregc = 80 Then
            tipo = "PTUMini"
        End If


        ' Institucional is written as -1 when alcalde is True and 0 otherwise, and it is
        ' concatenated into the SQL text rather than bound.
        Dim in_alcalde As Integer = 0
        If alcalde Then
            in_alcalde = -1
        End If
        ' Each case picks the header table and its columns. @rel feeds IdRel for most types, but
        ' IdEnsayo for SIMCE and the PSU/PTU family and IDTP_Mod for TP. Test writes neither IdRel
        ' nor IdProfesor. PME writes IdRel from @rel and IdEnsayo from @ensayo.
        Select Case tipo
            Case "Curr"
                cmd.CommandText = "INSERT INTO PruebasCurr(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web)"
            Case "PME"
                cmd.CommandText = "INSERT INTO PruebasPME(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb, IdEnsayo, Medicion) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web, @ensayo, @medicion)"
            Case "Universitario"
                cmd.CommandText = "INSERT INTO PruebasUniversitario(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web)"
            Case "Diag"
                cmd.CommandText = "INSERT INTO PruebasDiag(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web)"
            Case "Base"
                cmd.CommandText = "INSERT INTO PruebasBase(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, Priv, NAlt) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @pregc, @priv, @nalt)"
            Case "Test"
                cmd.CommandText = "INSERT INTO PruebasTest(Institucional, Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv) VALUES (" & in_alcalde & " ,@nombre, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv)"
            Case "Libre"
                cmd.CommandText = "INSERT INTO PruebasLibre(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web)"
            Case "SIMCE"
                cmd.CommandText = "INSERT INTO PruebasSIMCE(Institucional, Nombre, IdEnsayo, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Priv, NAlt,AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @priv,@nalt,@web)"
            Case "PSU"
                cmd.CommandText = "INSERT INTO PruebasPSU(Institucional, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, Priv, AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @formas, @notamin, @p4, @p7, @año, @priv,@web)"
            Case "PTU"
                cmd.CommandText = "INSERT INTO PruebasPTU(Institucional, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @formas, @notamin, @p4, @p7, @año, @pregme, @priv,@web)"
            Case "PSUMini"
                cmd.CommandText = "INSERT INTO PruebasPSU(Institucional, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @formas, @notamin, @p4, @p7, @año, @pregme, @priv,@web)"
            Case "PTUMini"
                cmd.CommandText = "INSERT INTO PruebasPTU(Institucional, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @formas, @notamin, @p4, @p7, @año, @pregme, @priv,@web)"
            Case "TP"
                cmd.CommandText = "INSERT INTO PruebasTP(Institucional, Nombre, IDTP_Mod, IdProfesor, Fecha, PregC, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb) VALUES (" & in_alcalde & " ,@nombre, @rel, @prof, @fecha, @pregc, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web)"
        End Select

        ' Parameters are bound per type group, and a group may bind names its statement does not
        ' use. For example, @pregme is always bound with pregc, but only the PTU and mini
        ' statements reference it.
        cmd.Parameters.Clear()
        If tipo = "Base" Then
            cmd.Parameters.AddWithValue("@nombre", nombre)
            cmd.Parameters.AddWithValue("@rel", rel)
            cmd.Parameters.AddWithValue("@prof", prof)
            cmd.Parameters.AddWithValue("@fecha", fecha)
            cmd.Parameters.AddWithValue("@pregc", pregc)
            cmd.Parameters.AddWithValue("@priv", acceso)
            cmd.Parameters.AddWithValue("@nalt", nalt)
        Else
            cmd.Parameters.AddWithValue("@nombre", nombre)
            cmd.Parameters.AddWithValue("@rel", rel)
            cmd.Parameters.AddWithValue("@prof", prof)
            cmd.Parameters.AddWithValue("@fecha", fecha)

            cmd.Parameters.AddWithValue("@formas", formas)
            cmd.Parameters.AddWithValue("@notamin", notamin)
            cmd.Parameters.AddWithValue("@p4", p4)
            cmd.Parameters.AddWithValue("@p7", p7)
            cmd.Parameters.AddWithValue("@pregme", pregc)
            cmd.Parameters.AddWithValue("@priv", acceso)

            ' Only these types list NAlt in their header statement, so Test and the PSU/PTU family
            ' never receive @nalt.
            If tipo = "Curr" Or tipo = "Diag" Or tipo = "Universitario" Or tipo = "SIMCE" Or tipo = "PME" Or tipo = "Libre" Or tipo = "TP" Then
                cmd.Parameters.AddWithValue("@nalt", nalt)
                cmd.Parameters.AddWithValue("@web", AplicableWeb)
            End If

            ' PregA stores only how many open questions there are (prega.Length), not their
            ' numbers. The numbers are written to PregAbtas later.
            If tipo = "Curr" Or tipo = "Diag" Or tipo = "Universitario" Or tipo = "TP" Or tipo = "Test" Or tipo = "Libre" Or tipo = "SIMCE" Or tipo = "PME" Then
                cmd.Parameters.AddWithValue("@pregc", pregc)
                cmd.Parameters.AddWithValue("@prega", prega.Length)
                If tipo = "Diag" Or tipo = "TP" Or tipo = "Universitario" Or tipo = "Curr" Or tipo = "Libre" Or tipo = "Test" Or tipo = "PME" Then
                    cmd.Parameters.AddWithValue("@des", des)
                End If
            Else
                ' Reached by PSU, PTU and their mini variants, which store the year and the web
                ' flag but no question counts.
                cmd.Parameters.AddWithValue("@web", AplicableWeb)
                cmd.Parameters.AddWithValue("@año", año)

            End If

            ' Only PME binds the ensayo and medicion optional arguments; every other type leaves
            ' them unused.
            If tipo = "PME" Then
                cmd.Parameters.AddWithValue("@ensayo", ensayo)
                cmd.Parameters.AddWithValue("@medicion", medicion)
            End If
        End If
        Dim nuevo_id As Long = 0
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            ' LastInsertedId is the auto-increment value this insert generated on cn, so it is
            ' read before cn is closed.
            nuevo_id = cmd.LastInsertedId
            cn.Close()

        Catch ex As Exception
            MsgBox("Se produjo un error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return r
        End Try


        ' obtenemos ultimo id

        Dim max_id As Integer = 0

        ' Mini types share the base tables, so the suffix is restored before any Pruebas,
        ' Respuestas or EjesHabs name is built. From here on, tipo is PSU for both full and mini
        ' PSU tests.
        If tipo = "PSUMini" Then
            tipo = "PSU"
        End If
        If tipo = "PTUMini" Then
            tipo = "PTU"
        End If


        ' The new test's id is the one generated by the insert above, read back from its table.
        cmd.CommandText = "SELECT IdPrueba FROM Pruebas" & tipo & " WHERE IdPrueba = " & nuevo_id


        Try
            cn.Open()
            ' ExecuteScalar returns the id just inserted. Copying it into r means every later
            ' failure returns this id instead of 0.
            max_id = cmd.ExecuteScalar()
            r = max_id

            cn.Close()

        Catch ex As Exception

            MsgBox("Se produjo un error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return r
        End Try

        ' Curr tests get one UnidadesPruebasCurr row per row of dt_unidad, taken from its Unidad
        ' column. Curr callers must therefore pass dt_unidad.
        If tipo = "Curr" Then


            cmd.CommandText = "INSERT INTO UnidadesPruebasCurr (IdPrueba, IdUnidad) VALUES(@id,@unidad)"
            For Each fila As DataRow In dt_unidad.Rows

                Try
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@id", max_id)
                    cmd.Parameters.AddWithValue("@unidad", fila.Item("Unidad").ToString)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()

                Catch ex As Exception
                    MsgBox("Se produjo un error al agregar unidades a prueba curricular en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return r
                End Try

            Next
        End If


        ' Base tests consist of the header row only, so the function ends here with the new id.
        If tipo = "Base" Then
            r = max_id
            Return r
        End If

        Select Case tipo

            Case "Libre"
                ' Only Libre has columns F to H. For other types, nalt values of 6 to 8 bind
                ' parameters their statement never uses. Below 6 alternatives F to H are stored as 0.
                cmd.CommandText = "INSERT INTO Respuestas" & tipo & "(IdPrueba, Forma, Pregunta, A, B, C, D, E, F, G, H) VALUES (@id, @forma, @preg, @A, @B, @C, @D, @E, @F, @G, @H)"
            Case Else

                ' Every other type, including PSU, PTU and TP, writes only alternatives A to E.
                cmd.CommandText = "INSERT INTO Respuestas" & tipo & "(IdPrueba, Forma, Pregunta, A, B, C, D, E) VALUES (@id, @forma, @preg, @A, @B, @C, @D, @E)"

        End Select

        ' Writes one answer row per form and question, both numbered from 1, and open questions
        ' are included in the count. With formas 2, pregc 3 and one open question, this writes 8
        ' rows: Pregunta 1 to 4 for Forma 1 and again for Forma 2.
        For x As Integer = 1 To formas
            For y = 1 To pregc + prega.Length

                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", max_id)
                cmd.Parameters.AddWithValue("@forma", x)
                cmd.Parameters.AddWithValue("@preg", y)
                ' nalt decides how many columns of the question's row in matriz(x - 1) are read,
                ' and unused alternatives up to E are stored as 0. matriz(x - 1) needs at least
                ' pregc + prega.Length rows and nalt columns.
                If nalt = 2 Then
                    cmd.Parameters.AddWithValue("@A", matriz(x - 1)(y - 1)(0))
                    cmd.Parameters.AddWithValue("@B", matriz(x - 1)(y - 1)(1))
                    cmd.Parameters.AddWithValue("@C", 0)
                    cmd.Parameters.AddWithValue("@D", 0)
                    cmd.Parameters.AddWithValue("@E", 0)
                ElseIf nalt = 3 Then
                    cmd.Parameters.AddWithValue("@A", matriz(x - 1)(y - 1)(0))
                    cmd.Parameters.AddWithValue("@B", matriz(x - 1)(y - 1)(1))
                    cmd.Parameters.AddWithValue("@C", matriz(x - 1)(y - 1)(2))
                    cmd.Parameters.AddWithValue("@D", 0)
                    cmd.Parameters.AddWithValue("@E", 0)
                ElseIf nalt = 4 Then
                    cmd.Parameters.AddWithValue("@A", matriz(x - 1)(y - 1)(0))
                    cmd.Parameters.AddWithValue("@B", matriz(x - 1)(y - 1)(1))
                    cmd.Parameters.AddWithValue("@C", matriz(x - 1)(y - 1)(2))
                    cmd.Parameters.AddWithValue("@D", matriz(x - 1)(y - 1)(3))
                    cmd.Parameters.AddWithValue("@E", 0)
                ElseIf nalt = 5 Then
                    cmd.Parameters.AddWithValue("@A", matriz(x - 1)(y - 1)(0))
                    cmd.Parameters.AddWithValue("@B", matriz(x - 1)(y - 1)(1))
                    cmd.Parameters.AddWithValue("@C", matriz(x - 1)(y - 1)(2))
                    cmd.Parameters.AddWithValue("@D", matriz(x - 1)(y - 1)(3))
                    cmd.Parameters.AddWithValue("@E", matriz(x - 1)(y - 1)(4))

                    ' Se agregan alternativas 6 y 7
                ElseIf nalt = 6 Then
                    cmd.Parameters.AddWithValue("@A", matriz(x - 1)(y - 1)(0))
                    cmd.Parameters.AddWithValue("@B", matriz(x - 1)(y - 1)(1))
                    cmd.Parameters.AddWithValue("@C", matriz(x - 1)(y - 1)(2))
                    cmd.Parameters.AddWithValue("@D", matriz(x - 1)(y - 1)(3))
                    cmd.Parameters.AddWithValue("@E", matriz(x - 1)(y - 1)(4))
                    cmd.Parameters.AddWithValue("@F", matriz(x - 1)(y - 1)(5))
                    cmd.Parameters.AddWithValue("@G", 0)
                    cmd.Parameters.AddWithValue("@H", 0)
                ElseIf nalt = 7 Then
                    cmd.Parameters.AddWithValue("@A", matriz(x - 1)(y - 1)(0))
                    cmd.Parameters.AddWithValue("@B", matriz(x - 1)(y - 1)(1))
                    cmd.Parameters.AddWithValue("@C", matriz(x - 1)(y - 1)(2))
                    cmd.Parameters.AddWithValue("@D", matriz(x - 1)(y - 1)(3))
                    cmd.Parameters.AddWithValue("@E", matriz(x - 1)(y - 1)(4))
                    cmd.Parameters.AddWithValue("@F", matriz(x - 1)(y - 1)(5))
                    cmd.Parameters.AddWithValue("@G", matriz(x - 1)(y - 1)(6))
                    cmd.Parameters.AddWithValue("@H", 0)
                ElseIf nalt = 8 Then
                    cmd.Parameters.AddWithValue("@A", matriz(x - 1)(y - 1)(0))
                    cmd.Parameters.AddWithValue("@B", matriz(x - 1)(y - 1)(1))
                    cmd.Parameters.AddWithValue("@C", matriz(x - 1)(y - 1)(2))
                    cmd.Parameters.AddWithValue("@D", matriz(x - 1)(y - 1)(3))
                    cmd.Parameters.AddWithValue("@E", matriz(x - 1)(y - 1)(4))
                    cmd.Parameters.AddWithValue("@F", matriz(x - 1)(y - 1)(5))
                    cmd.Parameters.AddWithValue("@G", matriz(x - 1)(y - 1)(6))
                    cmd.Parameters.AddWithValue("@H", matriz(x - 1)(y - 1)(7))
                End If
                ' F to H are bound as 0 whenever fewer than 6 alternatives are used, so the Libre
                ' statement always finds its parameters.
                If nalt < 6 Then
                    cmd.Parameters.AddWithValue("@F", 0)
                    cmd.Parameters.AddWithValue("@G", 0)
                    cmd.Parameters.AddWithValue("@H", 0)
                End If
                ' A failure on any row stops both loops and returns the id, and the answer rows
                ' already written stay in place.
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception

                    MsgBox("Se produjo un error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return r
                End Try

            Next
        Next


        ' PSU, which now covers mini PSU tests too, jumps to is_PSU. Every other type gets plain
        ' numbered EjesHabs rows and then jumps past that branch to terminar.
        If tipo = "PSU" Then
            GoTo is_PSU

        Else
            ' Writes one row per question, numbered 1 to pregc + prega.Length, with only IdPrueba
            ' and Pregunta set.
            cmd.CommandText = "INSERT INTO EjesHabs" & tipo & "(IdPrueba, Pregunta) VALUES (@id, @preg)"
            For y = 1 To prega.Length + pregc
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", max_id)
                cmd.Parameters.AddWithValue("@preg", y)
                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception

                    MsgBox("Se produjo un error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return r
                End Try

            Next

            GoTo terminar

is_PSU:
            ' Only a full PSU with 80 questions in total copies axes and areas from loadEjes. For
            ' example, pregc 40 from a PSUMini fails this test and gets the numbered rows below
            ' instead.
            If tipo = "PSU" And prega.Length + pregc = 80 Then
                cmd.CommandText = " INSERT INTO EjesHabs" & tipo & "(IdPrueba, Pregunta , IdEje , IdArea) VALUES (@id, @preg, @IdEje, @IdArea)"
                ' Each row from loadEjes(rutacn, rel) supplies the question number in column 0,
                ' IdEje in column 2 and IdArea in column 3. Column 1 is not read.
                For Each fila As DataRow In loadEjes(rutacn, rel).Rows

                    cmd.CommandText = " INSERT INTO EjesHabs" & tipo & "(IdPrueba, Pregunta , IdEje , IdArea) VALUES (@id, @preg, @IdEje, @IdArea)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@id", max_id)
                    cmd.Parameters.AddWithValue("@preg", fila.Item(0))
                    cmd.Parameters.AddWithValue("@IdEje", fila.Item(2))
                    cmd.Parameters.AddWithValue("@IdArea", fila.Item(3))

                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch ex As Exception

                        MsgBox("Se produjo un Error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn.Close()
                        Return r
                    End Try

                Next

            Else

                ' Mini PSU tests get the same plain numbered rows as the non-PSU types.
                cmd.CommandText = "INSERT INTO EjesHabs" & tipo & "(IdPrueba, Pregunta) VALUES (@id, @preg)"
                For y = 1 To prega.Length + pregc
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@id", max_id)
                    cmd.Parameters.AddWithValue("@preg", y)
                    Try
                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    Catch ex As Exception

                        MsgBox("Se produjo un error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                        cn.Close()
                        Return r
                    End Try

                Next


            End If

terminar:

        End If


        ' Only Curr, Libre, SIMCE and Diag store open-question details. Other types keep just the
        ' count in PregA.
        If tipo = "Curr" Or tipo = "Libre" Or tipo = "SIMCE" Or tipo = "Diag" Then


            cmd.CommandText = "INSERT INTO PregAbtas" & tipo & "(IdPrueba,Pregunta,Enunciado,Pmax,Salto) VALUES (@id,@preg,@enun,@max,@sal)"

            ' prega, rtfbytes, maximos and saltos are parallel arrays. Index x gives one open
            ' question's number, its statement bytes, its Pmax value and its Salto value.
            For x As Integer = 0 To prega.Length - 1


                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", max_id)
                cmd.Parameters.AddWithValue("@preg", prega(x))
                cmd.Parameters.AddWithValue("@enun", rtfbytes(x))
                cmd.Parameters.AddWithValue("@max", maximos(x))
                cmd.Parameters.AddWithValue("@sal", saltos(x))

                Try
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception

                    MsgBox("Se produjo un error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    ' Unlike the earlier steps, a failure here only leaves this loop. The function
                    ' still reaches the final return and gives back the new id.
                    Exit For
                End Try

            Next
        End If


        ' r is 0 when the name check, the header insert or the id read failed. Otherwise it is the
        ' new IdPrueba, even if a later step failed.
        Return r

    End Function


End Class
