' Imports curriculum rows from an Excel workbook into a MySQL database and writes each row's
' outcome back into the same workbook. importar1 opens the workbook through Excel interop and
' checks the header cells. It then sends each data row through a chain of lookup-or-insert helpers
' (comp_eje, com_EjesEnRel, comp_area, comp_unidad, comp_oae, com_OAEEnRel, ver_ind,
' insert_indicador), and each result decides whether the next step runs. ver_OAA, insert_OAA and
' insert_Conocimiento open and close their own connection from the string they receive.
' Insert_Resumen reuses the shared cn and cmd, which importar1 also configures. rehacerHoja works
' on the shared OleDb command and needs cn_ole already open.
Imports MySql.Data.MySqlClient
Imports System.Math


Imports Microsoft.Office.Interop

Partial Public Class CargaBase

    ''' <summary>
    ''' Shared by importar1 and Insert_Resumen. Each of them overwrites its ConnectionString and
    ''' binds cmd to it, so the last caller's connection string is the one in effect.
    ''' </summary>
    Dim Shared cn As New MySqlConnection
    Dim Shared cn_main As New MySqlConnection("Server=dbhost.example;Database=central_db;Uid=app_user;Pwd='PASSWORD_PLACEHOLDER';")
    Dim Shared cmd As New MySqlCommand
    Dim Shared cmd_main As New MySqlCommand

    Dim Shared da As New MySqlDataAdapter
    Dim Shared da2 As New MySqlDataAdapter
    Dim Shared da3 As New MySqlDataAdapter
    Dim Shared da4 As New MySqlDataAdapter
    Dim Shared da5 As New MySqlDataAdapter
    Dim Shared da_main As New MySqlDataAdapter
    Dim Shared da2_main As New MySqlDataAdapter

    ''' <summary>
    ''' OleDb objects for working with a workbook as tables. rehacerHoja expects cmd_ole to hold a
    ''' CREATE TABLE statement and cn_ole to be open.
    ''' </summary>
    Dim Shared cn_ole As New OleDb.OleDbConnection
    Dim Shared cmd_ole As New OleDb.OleDbCommand
    Dim Shared da_ole As New OleDb.OleDbDataAdapter
    Dim Shared da2_ole As New OleDb.OleDbDataAdapter
    Dim Shared da3_ole As New OleDb.OleDbDataAdapter
    Dim Shared data As New DataTable
    Dim Shared data2 As New DataTable
    Dim Shared data3 As New DataTable
    Dim Shared data4 As New DataTable
    Dim Shared data5 As New DataTable
    Dim Shared data_main As New DataTable
    Dim Shared data2_main As New DataTable
    Dim Shared data_ole As New DataTable
    Dim Shared data2_ole As New DataTable
    Dim Shared data3_ole As New DataTable

    Dim Shared exapp As Excel.Application
    Dim Shared exbook As Excel.Workbook
    Dim Shared exsheet As Excel.Worksheet

    Dim Shared seg As Integer

    Dim Shared seed As Long
    Dim Shared seed_main As Long

    Dim Shared label As Label
    ''' <summary>
    ''' rutacn is passed unchanged to every helper, idrel scopes the axis, unit and objective
    ''' lookups, and barracarga advances once per data row.
    ''' </summary>
    Public Shared Sub importar1(ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar, ByVal idrel As Integer, ByVal asig As Integer)
        Dim id As Integer = 0
        Dim idEje As Integer
        Dim idArea As Integer
        Dim idUnidad As Integer
        Dim idOAE As Integer


        Dim Eje As String
        Dim Area As String
        Dim Sem As Integer
        Dim Unidad As String
        Dim Clave_OE As String
        Dim Detalle_OE As String
        Dim Clave_Indicador As String
        Dim Relacionado_Indicador As String

        ' Outcome counters: primer counts red failures, segundo counts yellow rows (already
        ' existing or failed checks), and correcto counts green successes. A row whose area fails
        ' can add to primer and also to another counter.
        Dim primer As Integer = 0
        Dim segundo As Integer = 0
        Dim correcto As Integer = 0

        ' A fresh Excel instance is started, so Workbooks(1) is the file just opened and only its
        ' first sheet is read.
        exapp = New Excel.Application
        exapp.Workbooks.Open(rutaexcel)
        exbook = exapp.Workbooks(1)
        exsheet = exbook.Worksheets(1)

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' The loop starts at row 3, so it makes UsedRange.Rows.Count minus 2 steps. For example,
        ' 10 used rows gives Maximum 9 and 8 increments.
        barracarga.Maximum = exsheet.UsedRange.Rows.Count - 1
        barracarga.Value = 0

        With exsheet.Cells
            ' Headers must be EJE and ÁREA TEMÁTICA in H1 and I1, and N°, NOMBRE, SEMESTRE, CLAVE,
            ' DESCRIPCIÓN, CLAVE, DESCRIPCIÓN in A2 to G2, compared after UCase. Any mismatch
            ' stops the import before any database call, and the workbook is closed unsaved.
            If Not UCase(.Range("H1").Value) = "EJE" Or
                Not UCase(.Range("I1").Value) = "ÁREA TEMÁTICA" Or
                Not UCase(.Range("A2").Value) = "N°" Or
                Not UCase(.Range("B2").Value) = "NOMBRE" Or
                Not UCase(.Range("C2").Value) = "SEMESTRE" Or
                Not UCase(.Range("D2").Value) = "CLAVE" Or
                Not UCase(.Range("E2").Value) = "DESCRIPCIÓN" Or
                Not UCase(.Range("F2").Value) = "CLAVE" Or
                Not UCase(.Range("G2").Value) = "DESCRIPCIÓN" Then

                MsgBox("El libro no tiene las columnas correctas." & vbNewLine &
                       "No se importará.", vbExclamation + vbOKOnly, "ERROR DE FORMATO")
                exapp.Quit()
                Funciones.cerrarExcel()
                Exit Sub
            End If
            Try
                Dim longitud As Integer = exsheet.UsedRange.Rows.Count

#Region "ciclo"

                ' Rows 1 and 2 are headers, so data begins at row 3 and runs to the last used row.
                For index As Integer = 3 To longitud

                    ' A blank A cell converts to 0, and that row is marked "No se ha podido
                    ' comprobar unidad." Text that cannot convert to Integer throws, which the
                    ' outer Catch handles. That ends the whole loop, not just this row.
                    idUnidad = .Range("A" & index.ToString()).Value
                    Unidad = .Range("B" & index.ToString()).Value
                    Sem = .Range("C" & index.ToString()).Value
                    Clave_OE = .Range("D" & index.ToString()).Value
                    Detalle_OE = .Range("E" & index.ToString()).Value
                    Clave_Indicador = .Range("F" & index.ToString()).Value
                    Relacionado_Indicador = .Range("G" & index.ToString()).Value
                    Eje = .Range("H" & index.ToString()).Value
                    Area = .Range("I" & index.ToString()).Value

#Region "Comprobaciones"

                    ' The bar advances before any check, so every row counts whatever its outcome.
                    barracarga.Value += 1

                    ' A blank H cell comes back as Nothing and gets idEje 1. Only a cell holding
                    ' an empty string gets 0, which fails the axis check. Any other text is
                    ' resolved by comp_eje within idrel.
                    If IsNothing(Eje) Then
                        idEje = 1
                    Else
                        If Eje = "" Then
                            idEje = 0
                        Else
                            idEje = comp_eje(Eje, idrel, rutacn)
                        End If
                    End If

                    ' Each failing step writes its message to column J of this row and stops that
                    ' row's chain. The only exception is the area failure, which writes to K and
                    ' lets the row continue.
                    If idUnidad > 0 Then

                        If idEje > 0 Then
                            If com_EjesEnRel(idrel, idEje, rutacn) = True Then
                                If Not Area = "" Then
                                    idArea = comp_area(Area, idEje, rutacn)
                                    If idArea > 0 Then
                                        If com_EjesAreas(idEje, idArea, rutacn) = True Then
                                        End If
                                    Else
                                        ' After an area failure, processing still goes on to the
                                        ' unit and objective steps, using the idArea value that
                                        ' comp_area returned.
                                        Dim range4 As Excel.Range = .Range("K" & index.ToString(), "K" & index.ToString())
                                        range4.Interior.ColorIndex = 3
                                        range4.Value = "No se ha podido comprobar o ingresar el área."
                                        primer += 1
                                    End If
                                Else
                                    idArea = 1
                                End If

                                'busco, y en caso de no erstar lo ingreso a la unidad de esa Rel...
                                idUnidad = comp_unidad(idrel, idUnidad, Unidad, Sem, rutacn)
                                ' comp_unidad's return value replaces the number read from column
                                ' A, so later steps use the database id for the unit.
                                If idUnidad > 0 Then

                                    idOAE = comp_oae(Clave_OE, Detalle_OE, idUnidad, idEje, idArea, idrel, rutacn)

                                    ' comp_oae returns the objective id. A value of zero or less
                                    ' marks the row yellow and skips the indicator.
                                    If idOAE > 0 Then
                                        If com_OAEEnRel(idOAE, idUnidad, rutacn) = True Then
                                            ' A blank F cell means there is no indicator, and the
                                            ' row still counts as correct.
                                            If Not IsNothing(Clave_Indicador) Then
                                                ' ver_ind returning False means the indicator was
                                                ' not found, so only then is it inserted. An
                                                ' existing indicator is marked yellow and not
                                                ' inserted again.
                                                If ver_ind(Clave_Indicador, idOAE, rutacn) = False Then
                                                    If insert_indicador(idOAE, Clave_Indicador, Relacionado_Indicador, rutacn) = True Then
                                                        Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                                                        ' ColorIndex 4, 3 and 6 are green, red and yellow in
                                                        ' Excel's default palette, and they separate
                                                        ' success, failure and already-existing or
                                                        ' check-error rows.
                                                        range4.Interior.ColorIndex = 4
                                                        range4.Value = "Ingresado Correctamente."
                                                        correcto += 1
                                                    Else
                                                        Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                                                        range4.Interior.ColorIndex = 3
                                                        range4.Value = "No se ha podido ingresar el Indicador."
                                                        primer += 1
                                                    End If
                                                Else
                                                    Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                                                    range4.Interior.ColorIndex = 6
                                                    range4.Value = "El Indicador ya existe."
                                                    segundo += 1
                                                End If
                                            Else
                                                Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                                                range4.Interior.ColorIndex = 4
                                                range4.Value = "Ingresado Correctamente, sin indicador."
                                                correcto += 1
                                            End If
                                        Else
                                            Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                                            range4.Interior.ColorIndex = 6
                                            range4.Value = "Error comprobando Objetivo de Aprendizaje en relación a Unidad."
                                            segundo += 1
                                        End If
                                    Else
                                        Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                                        range4.Interior.ColorIndex = 6
                                        range4.Value = "Error comprobando Objetivo de Aprendizaje."
                                        segundo += 1
                                    End If
                                Else
                                    Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                                    range4.Interior.ColorIndex = 3
                                    range4.Value = "No se ha podido comprobar o ingresar la Unidad."
                                    primer += 1
                                End If

                            Else
                                Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                                range4.Interior.ColorIndex = 3
                                range4.Value = "No se ha podido comprobar o ingresar Ejes en Relación (Grado y Asignatura)."
                                primer += 1
                            End If
                        Else
                            Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                            range4.Interior.ColorIndex = 3
                            range4.Value = "No se ha podido comprobar o ingresar el Eje."
                            primer += 1
                        End If
                    Else
                        Dim range4 As Excel.Range = .Range("J" & index.ToString(), "J" & index.ToString())
                        range4.Interior.ColorIndex = 3
                        range4.Value = "No se ha podido comprobar unidad."
                        primer += 1
                    End If
#End Region


                Next

#End Region

            Catch ex As Exception
                ' An exception aborts the remaining rows. The workbook is still saved below with
                ' whatever marks were written so far.
                MsgBox(ex.ToString)
            End Try
        End With

        ' Saving writes the J and K status columns back into the source file, so the sheet itself
        ' serves as the import report.
        exbook.Save()
        exapp.Quit()
        Funciones.cerrarExcel()

    End Sub

    ''' <summary>
    ''' Returns True when an OAA row exists in idrel and idUnidad whose name matches after
    ''' normalization. Both sides are normalized: the input loses line breaks, outer spaces, accents
    ''' and symbols, and the stored Nombre has lowercase accented vowels, commas and periods removed
    ''' in SQL.
    ''' </summary>
    Private Shared Function ver_OAA(ByVal nombre As String, ByVal idrel As Integer, ByVal idUnidad As String, ByVal con As String) As Boolean
        Dim res As Boolean = False
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim cont As Integer = 0
        Dim resp As String
        nombre = quitarSaltosLinea(nombre, " ")
        nombre = nombre.Trim
        resp = sinAcentos(nombre)
        resp = sinSimbolos2(resp)
        ' The SQL side replaces only lowercase á, é, í, ó, ú, so uppercase accented letters in the
        ' stored name stay as they are when compared.
        Dim re As String = " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Nombre, 'á', 'a'), 'é','e'), 'í', 'i'), 'ó', 'o'), 'ú','u'),',',''),'.','') = @Nombre "
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT IdOAA FROM OAA WHERE " & re & " and IdRel=@IdRel and IdUnidad=@IdUnidad"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Nombre", resp)
            cmd.Parameters.AddWithValue("@IdRel", idrel)
            cmd.Parameters.AddWithValue("@IdUnidad", idUnidad)
            cn.Open()
            ' ExecuteScalar returns the first matching IdOAA. When no row matches it returns
            ' Nothing, which converts to 0, so the function returns False.
            cont = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            ' On a database error the user sees a message and the function returns False, the same
            ' result as "not found".
            MsgBox("Error Buscando OAA. Error: " & ErrorToString(), vbCritical + vbOKOnly, "Error")
            cn.Close()
            res = False
            Exit Function
        End Try

        If cont > 0 Then
            res = True
        Else
            res = False
        End If
        res = res
        Return res
    End Function

    ''' <summary>
    ''' Inserts one OAA row and returns True only when ExecuteNonQuery reports at least one affected
    ''' row. Any exception shows a message and returns False.
    ''' </summary>
    Private Shared Function insert_OAA(ByVal id_unidad As String, ByVal Clave_OAA As String, ByVal idrel As String, ByVal Detalle_OAA As String, ByVal rutacn As String) As Boolean
        insert_OAA = False
        Dim cont As Integer = 0

        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Try
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO OAA(Nombre, Detalle, IdUnidad, IdRel) VALUES(@Nombre, @Detalle, @IdUnidad, @IdRel)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Nombre", Clave_OAA)
            cmd.Parameters.AddWithValue("@Detalle", Detalle_OAA)
            cmd.Parameters.AddWithValue("@IdUnidad", id_unidad)
            cmd.Parameters.AddWithValue("@IdRel", idrel)

            cn.Open()
            cont = cmd.ExecuteNonQuery
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al ingresar Indicador " & Clave_OAA & vbNewLine & ". Error: " & ErrorToString(), vbCritical + vbOKOnly, "Error")
            cn.Close()
            insert_OAA = False
            Exit Function
        End Try

        If cont > 0 Then
            insert_OAA = True
        End If
    End Function

    ''' <summary>
    ''' tabla is appended to the table name, so tabla "X" targets PLAN_ConocimientosX. The function
    ''' returns True when the insert affects a row, and False after showing a message on error.
    ''' </summary>
    Private Shared Function insert_Conocimiento(ByVal tabla As String, ByVal IdResummen As Long, ByVal texto As String, ByVal rutacn As String) As Boolean
        insert_Conocimiento = False
        Dim cont As Integer = 0

        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        Try
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            ' Only IdResumen and Conocimiento are parameters. The table name is built by
            ' concatenation because parameters cannot stand for identifiers.
            cmd.CommandText = "INSERT INTO PLAN_Conocimientos" & tabla & " (IdResumen, Conocimiento) VALUES(@IdResumen, @Conocimiento)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdResumen", IdResummen)
            cmd.Parameters.AddWithValue("@Conocimiento", texto)

            cn.Open()
            cont = cmd.ExecuteNonQuery
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al ingresar PLAN_Conocimientos" & tabla & ". Error: " & ErrorToString(), vbCritical + vbOKOnly, "Error")
            cn.Close()
            insert_Conocimiento = False
            Exit Function
        End Try

        If cont > 0 Then
            insert_Conocimiento = True
        End If
    End Function

    ''' <summary>
    ''' Inserts a summary row and returns its new IdResumen. It returns 0 on any failure, without a
    ''' message, because both Catch blocks only close the shared connection.
    ''' </summary>
    Private Shared Function Insert_Resumen(ByVal IdRel As String, ByVal IdUnidad As String, ByVal Proposito As String, ByVal Palabras_Clave As String, ByVal con As String) As Integer
        Dim ac_resp As Integer = 0
        Insert_Resumen = 0

        Try
            ' This uses the shared cn and cmd rather than locals, so it changes state that
            ' importar1 also uses.
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO PLAN_Resumen(IdUnidad,IdRel,Proposito,PalabraClave) VALUES(@IdUnidad,@IdRel,@Proposito,@PalabraClave)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdUnidad", IdUnidad)
            cmd.Parameters.AddWithValue("@IdRel", IdRel)
            cmd.Parameters.AddWithValue("@Proposito", Proposito)
            cmd.Parameters.AddWithValue("@PalabraClave", Palabras_Clave)

            cn.Open()
            ac_resp = cmd.ExecuteNonQuery
            ' LastInsertedId is read from the same command right after the insert and before the
            ' connection closes, while the generated id is still available.
            Dim id_nuevo As Long = cmd.LastInsertedId
            cn.Close()

            If ac_resp > 0 Then
                Try
                    ' The IdResumen generated by this insert is read back and returned as the
                    ' id of the new summary.
                    cmd.CommandText = "SELECT IdResumen FROM PLAN_Resumen WHERE IdResumen = @IdResumen"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@IdResumen", id_nuevo)
                    cn.Open()
                    ' The scalar is converted to Integer. If the id does not fit, the conversion
                    ' throws before the assignment, the inner Catch runs, and 0 is returned.
                    Insert_Resumen = cmd.ExecuteScalar
                    cn.Close()
                Catch ex As Exception
                    cn.Close()
                End Try
            End If
        Catch ex As Exception
            cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Drops a sheet left by an earlier run and makes it again with the CREATE TABLE in cmd_ole,
    ''' since the Excel provider deletes no rows. cn_ole must be open and stays open.
    ''' </summary>
    Private Shared Sub rehacerHoja(ByVal hoja As String)
        ' crear saves the CREATE TABLE text the caller left in cmd_ole, so the same command can
        ' first run the DROP.
        Dim crear As String = cmd_ole.CommandText
        cmd_ole.CommandText = "DROP TABLE [" & hoja & "]"
        cmd_ole.ExecuteNonQuery()
        ' Restoring the text rebuilds the sheet empty and leaves cmd_ole holding the caller's
        ' CREATE statement.
        cmd_ole.CommandText = crear
        cmd_ole.ExecuteNonQuery()
    End Sub

End Class
