Imports System.Data.SqlClient
Imports System.Management
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class ConexionDB


    ''' <summary>
    ''' Converts rend, a percentage, into a grade from 1 to 7 with one decimal. A p4 of 60 or 65
    ''' selects a fixed lookup table, where notamin and p7 are ignored; any other p4 uses formulas.
    ''' nota starts at 0, since Nothing is 0 for a Decimal, and the table branches leave it at 0
    ''' when rend is above 100 because no band matches.
    ''' </summary>
    Public Shared Function NotaEdu(ByVal rend As Decimal, ByVal p4 As Integer, ByVal p7 As Integer, ByVal notamin As Integer) As Decimal
        Dim nota As Decimal = Nothing
        ' Each ElseIf is an inclusive upper bound tested in ascending order, so the first band at
        ' or above rend wins. A fractional rend such as 15.5 falls in the "<= 17" band and gets
        ' 1.1, and any rend of 15 or less, negatives included, gets 1.0. Here rend 60 gives
        ' exactly 4.0.
        If p4 = 60 Then
            If rend <= 15 Then
                nota = 1
            ElseIf rend <= 17 Then
                nota = 1.1
            ElseIf rend <= 18 Then
                nota = 1.2
            ElseIf rend <= 20 Then
                nota = 1.3
            ElseIf rend <= 22 Then
                nota = 1.4
            ElseIf rend <= 23 Then
                nota = 1.5
            ElseIf rend <= 25 Then
                nota = 1.6
            ElseIf rend <= 27 Then
                nota = 1.7
            ElseIf rend <= 28 Then
                nota = 1.8
            ElseIf rend <= 30 Then
                nota = 1.9
            ElseIf rend <= 31 Then
                nota = 2
            ElseIf rend <= 32 Then
                nota = 2.1
            ElseIf rend <= 34 Then
                nota = 2.2
            ElseIf rend <= 36 Then
                nota = 2.3
            ElseIf rend <= 37 Then
                nota = 2.4
            ElseIf rend <= 38 Then
                nota = 2.5
            ElseIf rend <= 40 Then
                nota = 2.6
            ElseIf rend <= 41 Then
                nota = 2.7
            ElseIf rend <= 43 Then
                nota = 2.8
            ElseIf rend <= 45 Then
                nota = 2.9
            ElseIf rend <= 46 Then
                nota = 3
            ElseIf rend <= 47 Then
                nota = 3.1
            ElseIf rend <= 48 Then
                nota = 3.2
            ElseIf rend <= 50 Then
                nota = 3.3
            ElseIf rend <= 52 Then
                nota = 3.4
            ElseIf rend <= 53 Then
                nota = 3.5
            ElseIf rend <= 55 Then
                nota = 3.6
            ElseIf rend <= 56 Then
                nota = 3.7
            ElseIf rend <= 57 Then
                nota = 3.8
            ElseIf rend <= 59 Then
                nota = 3.9
            ElseIf rend <= 60 Then
                nota = 4
            ElseIf rend <= 61 Then
                nota = 4.1
            ElseIf rend <= 62 Then
                nota = 4.2
            ElseIf rend <= 64 Then
                nota = 4.3
            ElseIf rend <= 66 Then
                nota = 4.4
            ElseIf rend <= 67 Then
                nota = 4.5
            ElseIf rend <= 68 Then
                nota = 4.6
            ElseIf rend <= 69 Then
                nota = 4.7
            ElseIf rend <= 70 Then
                nota = 4.8
            ElseIf rend <= 72 Then
                nota = 4.9
            ElseIf rend <= 73 Then
                nota = 5
            ElseIf rend <= 74 Then
                nota = 5.1
            ElseIf rend <= 75 Then
                nota = 5.2
            ElseIf rend <= 77 Then
                nota = 5.3
            ElseIf rend <= 79 Then
                nota = 5.4
            ElseIf rend <= 80 Then
                nota = 5.5
            ElseIf rend <= 81 Then
                nota = 5.6
            ElseIf rend <= 82 Then
                nota = 5.7
            ElseIf rend <= 84 Then
                nota = 5.8
            ElseIf rend <= 86 Then
                nota = 5.9
            ElseIf rend <= 87 Then
                nota = 6
            ElseIf rend <= 88 Then
                nota = 6.1
            ElseIf rend <= 89 Then
                nota = 6.2
            ElseIf rend <= 91 Then
                nota = 6.3
            ElseIf rend <= 92 Then
                nota = 6.4
            ElseIf rend <= 93 Then
                nota = 6.5
            ElseIf rend <= 95 Then
                nota = 6.6
            ElseIf rend <= 96 Then
                nota = 6.7
            ElseIf rend <= 98 Then
                nota = 6.8
            ElseIf rend <= 99 Then
                nota = 6.9
            ElseIf rend <= 100 Then
                nota = 7
            End If
        ElseIf p4 = 65 Then
            ' Same scheme for p4 65. The 4.0 band is rend above 63 up to 65, and 1.0 covers
            ' everything up to 17; for example, rend 50 gives 3.0.
            If rend <= 17 Then
                nota = 1
            ElseIf rend <= 19 Then
                nota = 1.1
            ElseIf rend <= 20 Then
                nota = 1.2
            ElseIf rend <= 22 Then
                nota = 1.3
            ElseIf rend <= 24 Then
                nota = 1.4
            ElseIf rend <= 25 Then
                nota = 1.5
            ElseIf rend <= 27 Then
                nota = 1.6
            ElseIf rend <= 29 Then
                nota = 1.7
            ElseIf rend <= 31 Then
                nota = 1.8
            ElseIf rend <= 33 Then
                nota = 1.9
            ElseIf rend <= 34 Then
                nota = 2
            ElseIf rend <= 36 Then
                nota = 2.1
            ElseIf rend <= 37 Then
                nota = 2.2
            ElseIf rend <= 39 Then
                nota = 2.3
            ElseIf rend <= 41 Then
                nota = 2.4
            ElseIf rend <= 42 Then
                nota = 2.5
            ElseIf rend <= 44 Then
                nota = 2.6
            ElseIf rend <= 45 Then
                nota = 2.7
            ElseIf rend <= 47 Then
                nota = 2.8
            ElseIf rend <= 49 Then
                nota = 2.9
            ElseIf rend <= 50 Then
                nota = 3
            ElseIf rend <= 52 Then
                nota = 3.1
            ElseIf rend <= 54 Then
                nota = 3.2
            ElseIf rend <= 55 Then
                nota = 3.3
            ElseIf rend <= 57 Then
                nota = 3.4
            ElseIf rend <= 58 Then
                nota = 3.5
            ElseIf rend <= 60 Then
                nota = 3.6
            ElseIf rend <= 61 Then
                nota = 3.7
            ElseIf rend <= 62 Then
                nota = 3.8
            ElseIf rend <= 63 Then
                nota = 3.9
            ElseIf rend <= 65 Then
                nota = 4
            ElseIf rend <= 66 Then
                nota = 4.1
            ElseIf rend <= 67 Then
                nota = 4.2
            ElseIf rend <= 69 Then
                nota = 4.3
            ElseIf rend <= 70 Then
                nota = 4.4
            ElseIf rend <= 71 Then
                nota = 4.5
            ElseIf rend <= 72 Then
                nota = 4.6
            ElseIf rend <= 74 Then
                nota = 4.7
            ElseIf rend <= 75 Then
                nota = 4.8
            ElseIf rend <= 76 Then
                nota = 4.9
            ElseIf rend <= 77 Then
                nota = 5
            ElseIf rend <= 79 Then
                nota = 5.1
            ElseIf rend <= 80 Then
                nota = 5.2
            ElseIf rend <= 81 Then
                nota = 5.3
            ElseIf rend <= 82 Then
                nota = 5.4
            ElseIf rend <= 83 Then
                nota = 5.5
            ElseIf rend <= 84 Then
                nota = 5.6
            ElseIf rend <= 85 Then
                nota = 5.7
            ElseIf rend <= 86 Then
                nota = 5.8
            ElseIf rend <= 87 Then
                nota = 5.9
            ElseIf rend <= 88 Then
                nota = 6
            ElseIf rend <= 90 Then
                nota = 6.1
            ElseIf rend <= 91 Then
                nota = 6.2
            ElseIf rend <= 93 Then
                nota = 6.3
            ElseIf rend <= 94 Then
                nota = 6.4
            ElseIf rend <= 95 Then
                nota = 6.5
            ElseIf rend <= 96 Then
                nota = 6.6
            ElseIf rend <= 97 Then
                nota = 6.7
            ElseIf rend <= 98 Then
                nota = 6.8
            ElseIf rend <= 99 Then
                nota = 6.9
            ElseIf rend <= 100 Then
                nota = 7
            End If
        Else

            ' With a minimum grade above 4, the grade rises linearly from notamin at 0 % to 7 at
            ' p4, never exceeds 7, and is 7 from p7 on. Example: notamin 5, p4 80 and rend 40
            ' give 5 + 2/80 × 40 = 6.0.
            If notamin > 4 Then
                If rend < p7 Then
                    ' Rounding to one decimal goes away from zero at the midpoint, so 6.25 becomes
                    ' 6.3. Math.Min caps rend values between p4 and p7 at 7: with notamin 5, p4
                    ' 80, p7 95 and rend 90, the formula gives 7.25, which is capped to 7.
                    nota = Math.Min(Math.Round(CDec(notamin + ((7 - notamin) / p4 * (rend))), 1, MidpointRounding.AwayFromZero), 7D)
                Else
                    ' From p7 upward the grade is fixed at 7, including any rend above 100.
                    nota = 7
                End If
            Else
                ' With notamin of 4 or less the scale has three stretches. Below p4 it climbs from
                ' notamin toward 4, from p4 to p7 it climbs from 4 to 7, and from p7 on it is 7.
                ' The Case clauses are tested in order, so a rend below p4 never reaches the
                ' second formula.
                Select Case rend
                    Case Is < p4
                        ' Anything under 18 is floored at 1 whatever notamin is. This Else needs a
                        ' rend of at least 18 that is still below p4, so the formula only runs
                        ' when p4 is above 18, and p4 - 17 is then never 0.
                        If rend < 18 Then
                            nota = 1
                        Else
                            ' Interpolates from notamin at 17 up to 4 at p4, then truncates rather
                            ' than rounds to one decimal. Example: notamin 1, p4 50 and rend 30
                            ' give 1 + 3/33 × 13 ≈ 2.18, which is truncated to 2.1.
                            nota = Math.Truncate(CDec(notamin + (((4 - notamin) / (p4 - 17)) * (rend - 17))) * 10) / 10
                        End If

                    Case Is < p7
                        ' Reached only when p4 ≤ rend < p7, which implies p7 > p4, so the divisor
                        ' is positive. Example: p4 60, p7 90 and rend 75 give 4 + 3/30 × 15 = 5.5.
                        ' Unlike the truncation below p4, this result is rounded away from zero.
                        nota = Math.Round(CDec(4 + ((3 / (p7 - p4)) * (rend - p4))), 1, MidpointRounding.AwayFromZero)
                    Case Else
                        nota = 7
                End Select
            End If
        End If

        Return nota
    End Function

    ''' <summary>
    ''' Returns the active sectors (IDTP_SE, Nombre) sorted by name. It reconfigures the shared cn,
    ''' cmd and da on every call, so this method and the loaders like it must run one at a time.
    ''' </summary>
    Public Shared Function loadSectorEconomico(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = (999999)

        cmd.CommandText = "SELECT IDTP_SE, Nombre FROM TP_SectorEconomico where Activo = 1 Order By Nombre"
        da.SelectCommand = cmd
        Try
            ' Fill opens and closes the connection itself when it is closed. On failure the
            ' message box shows the error text and the table is returned as it stands, so callers
            ' get no exception and cannot tell an error from an empty result.
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los Sectores Económicos existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Active especialidades of one sector, the level below loadSectorEconomico, with IDTP_SE sent
    ''' as a parameter.
    ''' </summary>
    Public Shared Function loadEspecialidad(ByVal rutacn As String, ByVal IDTP_SE As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = (999999)
        cmd.CommandText = "SELECT IDTP_Esp, Nombre FROM TP_Especialidad WHERE IDTP_SE = @id And Activo = 1 ORDER BY Nombre"
        ' Removes parameters left on the shared command by an earlier call before this call's
        ' parameter is added.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IDTP_SE)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las Especialidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Active menciones of one especialidad, filtered by IDTP_Esp, with the same shared-command
    ''' pattern and error handling as loadEspecialidad.
    ''' </summary>
    Public Shared Function loadMencion(ByVal rutacn As String, ByVal IDTP_Esp As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = (999999)
        cmd.CommandText = "SELECT IDTP_Men, Nombre FROM TP_Mención WHERE IDTP_Esp = @id And Activo = 1 ORDER BY Nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IDTP_Esp)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las Menciones existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Active módulos that match a grade, an especialidad and a mención, sorted by name.
    ''' </summary>
    Public Shared Function loadModulo(ByVal rutacn As String, ByVal idGrado As Integer, ByVal IDTP_Esp As Integer, ByVal IDTP_Men As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn

        Dim parteconsulta As String = ""
        ' IDTP_Men is written into the SQL text instead of being passed as a parameter. As an
        ' Integer it renders as plain digits, and the clause is always appended, so a mención of 0
        ' filters on IDTP_Men=0 rather than dropping the filter.
        parteconsulta = " And IDTP_Men=" & IDTP_Men.ToString & " "

        cmd.CommandTimeout = (999999)
        ' idGrado and IDTP_Esp go in as parameters, and the mención clause sits between them and
        ' ORDER BY.
        cmd.CommandText = "SELECT IDTP_Mod, Nombre FROM TP_Modulo WHERE IdGrado = @idGrado And Activo = 1 and IDTP_Esp= @IDTP_Esp " & parteconsulta & " ORDER BY Nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idGrado", idGrado)
        cmd.Parameters.AddWithValue("@IDTP_Esp", IDTP_Esp)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las Menciones existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Lists the active tests in PruebasTP for one module, newest Fecha first. Unlike the other
    ''' loaders, it builds its own local connection, command and adapter, which hide the shared
    ''' ones, so it leaves their state untouched.
    ''' </summary>
    Public Shared Function loadPruebasTP(ByVal rutacn As String, ByVal logged As Integer, ByVal admin As Boolean, ByVal tipopr As Integer, ByVal IDTP_Mod As Integer) As DataTable
        Dim cn = New MySqlConnection
        Dim cmd = New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = (999999)
        cmd.Parameters.Clear()
        ' A logged value of 0 and an admin user get the same query: every active test of the
        ' module. Any other user sees the public tests (Priv '0') plus their own private ones.
        If logged = 0 Then
            ' Computed columns: IdBase is the constant '0', and Origen reads 'Desde Pauta' when
            ' BasePreg is 0 and 'Base Preg' otherwise. 'Aplicable Web' and 'Institucional' turn
            ' their flags into SI/NO, and IDTP_Mod is concatenated in as integer text.
            cmd.CommandText = "(SELECT DISTINCT P.Nombre, P.Fecha, P.IdPrueba, P.IDTP_Mod, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web', CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasTP P WHERE P.Activo = '1' AND P.IDTP_Mod=" & IDTP_Mod.ToString & " )  ORDER BY Fecha DESC"
        Else
            If admin Then
                cmd.CommandText = "(SELECT DISTINCT P.Nombre, P.Fecha, P.IdPrueba, P.IDTP_Mod, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web', CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasTP P WHERE P.Activo = '1' AND P.IDTP_Mod=" & IDTP_Mod.ToString & " )  ORDER BY Fecha DESC"
            Else
                cmd.CommandText = "(SELECT DISTINCT P.Nombre, P.Fecha, P.IdPrueba, P.IDTP_Mod, P.Formas, P.NotaMin, P.P4, P.P7, P.IdProfesor, P.Des, P.Priv, P.PregC,P.NAlt,P.BasePreg,P.AplicableWeb, '0' As 'IdBase', CASE BasePreg WHEN 0 THEN 'Desde Pauta' ELSE 'Base Preg' END AS 'Origen',CASE AplicableWeb WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Aplicable Web', CASE Institucional WHEN 0 THEN 'NO' ELSE 'SI' END AS 'Institucional' FROM PruebasTP P WHERE ((P.IdProfesor = @logged AND P.Priv = '1') OR (P.Priv = '0')) and P.Activo = '1' AND P.IDTP_Mod=" & IDTP_Mod.ToString & " )  ORDER BY Fecha DESC"
                cmd.Parameters.Clear()
                ' The logged id is the only parameter; the other branches run with the cleared,
                ' empty parameter list.
                cmd.Parameters.AddWithValue("@logged", logged)
            End If
        End If

        Try
            cn.Open()
            ' The connection is opened explicitly because DataTable.Load reads from a DataReader
            ' and does not manage the connection. The Catch closes it again so that a failed read
            ' does not leave it open.
            dt.Load(cmd.ExecuteReader())
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las pruebas existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return dt

    End Function

    ''' <summary>
    ''' Same as loadSectorEconomico but without the Activo filter, so inactive sectors are included
    ''' and Activo is returned as a column.
    ''' </summary>
    Public Shared Function loadSectorEconomicoTodos(ByVal rutacn As String) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = (999999)
        cmd.CommandText = "SELECT IDTP_SE, Nombre, Activo FROM TP_SectorEconomico Order By Nombre"
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los Sectores Económicos existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Like loadEspecialidad, but inactive rows are included and Activo is returned.
    ''' </summary>
    Public Shared Function loadEspecialidadTodas(ByVal rutacn As String, ByVal IDTP_SE As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = (999999)
        cmd.CommandText = "SELECT IDTP_Esp, Nombre, Activo FROM TP_Especialidad WHERE IDTP_SE = @id ORDER BY Nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IDTP_SE)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las Especialidades existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Like loadMencion, but inactive rows are included and Activo is returned.
    ''' </summary>
    Public Shared Function loadMencionTodas(ByVal rutacn As String, ByVal IDTP_Esp As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = (999999)
        cmd.CommandText = "SELECT IDTP_Men, Nombre, Activo FROM TP_Mención WHERE IDTP_Esp = @id ORDER BY Nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", IDTP_Esp)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las Menciones existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Like loadModulo, but inactive módulos are included and Activo is returned; IDTP_Men is again
    ''' concatenated into the text.
    ''' </summary>
    Public Shared Function loadModuloTodas(ByVal rutacn As String, ByVal idGrado As Integer, ByVal IDTP_Esp As Integer, ByVal IDTP_Men As Integer) As DataTable
        Dim dt As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn

        Dim parteconsulta As String = ""
        parteconsulta = " And IDTP_Men=" & IDTP_Men.ToString & " "

        cmd.CommandTimeout = (999999)
        cmd.CommandText = "SELECT IDTP_Mod, Nombre, Activo FROM TP_Modulo WHERE IdGrado = @idGrado and IDTP_Esp= @IDTP_Esp " & parteconsulta & " ORDER BY Nombre"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idGrado", idGrado)
        cmd.Parameters.AddWithValue("@IDTP_Esp", IDTP_Esp)
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las Menciones existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try

        Return dt

    End Function

    ''' <summary>
    ''' Inserts a sector and returns the IDTP_SE generated by this insert, read back from the
    ''' table. Errors in either step are swallowed. A failed insert, or a read-back that finds no
    ''' row, gives 0; a read-back that throws leaves the id from the insert.
    ''' </summary>
    Public Shared Function InsertaSectorEconomico(ByVal rutacn As String, ByVal texto As String) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = (999999)
        ' Only Nombre is supplied, so the table's other columns take their defaults or NULL.
        cmd.CommandText = "INSERT INTO TP_SectorEconomico(Nombre) VALUES(@texto)"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@texto", texto)
        Dim id As Integer
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            id = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            ' Returning 0 here skips the read-back entirely.
            Return 0
        End Try
        ' The new sector's id comes from the insert above and is read back by that id.
        cmd.CommandText = "SELECT IDTP_SE FROM TP_SectorEconomico WHERE IDTP_SE = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", id)
        Try
            cn.Open()
            ' ExecuteScalar returns an Object that is converted implicitly to Integer. When no row
            ' matches it returns Nothing, which converts to 0.
            id = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return id
    End Function
End Class
