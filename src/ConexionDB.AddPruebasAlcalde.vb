' Inserts one test record into the MySQL table picked by the tipo string and returns the new row's
' IdPrueba, or 0 if the insert or the id lookup fails. It works through the shared cn and cmd
' objects: it sets the SQL text, binds only the parameters that text needs, runs the insert, then
' reads the id back on the same open connection. Errors are shown to the user in a message box and
' are not thrown.
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Management
Imports System.Security.Cryptography
Imports System.Net.Mail


Partial Public Class ConexionDB

    Public Shared Function addPruebasAlcalde(ByVal BasePreg As Boolean, ByVal institucional As Long, ByVal nalt As Integer, ByVal tipo As String, ByVal rutacn As String, ByVal nombre As String, ByVal rel As Integer, ByVal prof As Integer, ByVal fecha As Date, ByVal pregc As Integer, ByVal prega As Integer, ByVal rtfbytes As Byte()(), ByVal maximos As Integer(), saltos As Decimal(), ByVal formas As Integer, ByVal notamin As Decimal, ByVal p4 As Integer, ByVal p7 As Integer, ByVal des As Integer, ByVal matriz As DataTable(), ByVal año As Integer, ByVal acceso As Boolean, Optional ByVal dt_unidad As DataTable = Nothing, Optional ByVal AplicableWeb As Integer = 0, Optional Medicion As Integer = 1, Optional ensayopme As String = "") As Long
        Dim resultado As Long = 0
        ' cn and cmd are shared members, so each call repoints them at rutacn, and every caller
        ' works through the same connection and command objects.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Select Case tipo
            Case "Curr"
                cmd.CommandText = "INSERT INTO PruebasCurr(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb, BasePreg) VALUES (@Institucional, @nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web, @BasePreg)"
            Case "Diag"
                cmd.CommandText = "INSERT INTO PruebasDiag(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb, BasePreg) VALUES (@Institucional, @nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web, @BasePreg)"
            Case "PME"
                cmd.CommandText = "INSERT INTO PruebasPME(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb, BasePreg, Medicion, IdEnsayo) VALUES (@Institucional, @nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web, @BasePreg, @Medicion, @IdEnsayo)"
            Case "Test"
                cmd.CommandText = "INSERT INTO PruebasTest(Institucional, Nombre, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv) VALUES (@Institucional, @nombre, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv)"
            Case "Libre"
                cmd.CommandText = "INSERT INTO PruebasLibre(Institucional, Nombre, IdRel, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Des, Priv, NAlt, AplicableWeb, BasePreg) VALUES (@Institucional, @nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @des, @priv, @nalt,@web, @BasePreg)"
            Case "SIMCE"
                ' For SIMCE the IdEnsayo column is filled from @rel, the rel argument, and the
                ' table has no Des column.
                cmd.CommandText = "INSERT INTO PruebasSIMCE(Institucional, Nombre, IdEnsayo, IdProfesor, Fecha, PregC, PregA, Formas, NotaMin, P4, P7, Priv, NAlt,AplicableWeb, BasePreg) VALUES (@Institucional, @nombre, @rel, @prof, @fecha, @pregc, @prega, @formas, @notamin, @p4, @p7, @priv,@nalt,@web, @BasePreg)"
            Case "PSU"
                ' PSU, PSUMini and PTUMini store the question count in PregME, bound from pregc,
                ' plus the year in Anno, and they have no NAlt, PregC, PregA or Des columns.
                cmd.CommandText = "INSERT INTO PruebasPSU(Institucional, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, AplicableWeb, BasePreg) VALUES (@Institucional, @nombre, @rel, @prof, @fecha, @formas, @notamin, @p4, @p7, @año, @pregme, @priv,@web, @BasePreg)"
            Case "PSUMini"
                cmd.CommandText = "INSERT INTO PruebasPSU(Institucional, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, AplicableWeb, BasePreg) VALUES (@Institucional, @nombre, @rel, @prof, @fecha, @formas, @notamin, @p4, @p7, @año, @pregme, @priv,@web, @BasePreg)"
            Case "PTUMini"
                cmd.CommandText = "INSERT INTO PruebasPTU(Institucional, Nombre, IdEnsayo, IdProfesor, Fecha, Formas, NotaMin, P4, P7, Anno, PregME, Priv, AplicableWeb, BasePreg) VALUES (@Institucional, @nombre, @rel, @prof, @fecha, @formas, @notamin, @p4, @p7, @año, @pregme, @priv,@web, @BasePreg)"
        End Select

        ' Parameters are cleared because the shared cmd still holds those of any earlier command.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@rel", rel)
        cmd.Parameters.AddWithValue("@prof", prof)
        cmd.Parameters.AddWithValue("@fecha", fecha)
        cmd.Parameters.AddWithValue("@formas", formas)
        cmd.Parameters.AddWithValue("@notamin", notamin)
        cmd.Parameters.AddWithValue("@p4", p4)
        cmd.Parameters.AddWithValue("@p7", p7)
        ' @pregme takes pregc, so only the PSU and PTU texts read the pregc value under this name.
        cmd.Parameters.AddWithValue("@pregme", pregc)
        cmd.Parameters.AddWithValue("@priv", acceso)
        cmd.Parameters.AddWithValue("@Institucional", institucional)

        ' This block and the Else at the next If cover disjoint sets of tipo values, so @web and
        ' @BasePreg are added at most once. Test gets neither, and its insert uses neither.
        If tipo = "Curr" Or tipo = "Diag" Or tipo = "SIMCE" Or tipo = "PME" Or tipo = "Libre" Then
            cmd.Parameters.AddWithValue("@nalt", nalt)
            cmd.Parameters.AddWithValue("@web", AplicableWeb)
            If BasePreg = True Then
                cmd.Parameters.AddWithValue("@BasePreg", 1)
            Else
                cmd.Parameters.AddWithValue("@BasePreg", 0)
            End If
        End If

        If tipo = "Curr" Or tipo = "Diag" Or tipo = "Test" Or tipo = "Libre" Or tipo = "SIMCE" Or tipo = "PME" Then
            cmd.Parameters.AddWithValue("@pregc", pregc)
            cmd.Parameters.AddWithValue("@prega", prega)
            ' SIMCE is left out because its insert has no Des column.
            If tipo = "Diag" Or tipo = "Curr" Or tipo = "Libre" Or tipo = "Test" Or tipo = "PME" Then
                cmd.Parameters.AddWithValue("@des", des)
            End If
        Else
            cmd.Parameters.AddWithValue("@web", AplicableWeb)
            cmd.Parameters.AddWithValue("@año", año)
            If BasePreg = True Then
                cmd.Parameters.AddWithValue("@BasePreg", 1)
            Else
                cmd.Parameters.AddWithValue("@BasePreg", 0)
            End If
        End If

        ' Only the PME insert has Medicion and IdEnsayo. Here IdEnsayo is bound from the ensayopme
        ' string, not from rel.
        If tipo = "PME" Then
            cmd.Parameters.AddWithValue("@Medicion", Medicion)
            cmd.Parameters.AddWithValue("@IdEnsayo", ensayopme)
        End If

        ' On failure the connection is closed and 0 is returned, so callers must treat 0 as "not
        ' created".
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox("Se produjo un error al crear la prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return resultado
        End Try

        Dim idp As Integer = 0

        ' The Mini types write to the PSU and PTU tables, so the name is mapped before the lookup.
        ' For example, PTUMini builds "SELECT IdPrueba FROM PruebasPTU WHERE IdPrueba =
        ' LAST_INSERT_ID()".
        If tipo = "PSUMini" Then tipo = "PSU"
        If tipo = "PTUMini" Then tipo = "PTU"
        ' LAST_INSERT_ID() is kept per connection in MySQL. The connection therefore stays open
        ' from the insert until this query runs, and closing it in between would lose the id.
        cmd.CommandText = "SELECT IdPrueba FROM Pruebas" & tipo & " WHERE IdPrueba = LAST_INSERT_ID()"

        Try
            ' If no row matches, ExecuteScalar gives Nothing, and CInt turns that into 0, so
            ' resultado stays 0.
            idp = CInt(cmd.ExecuteScalar())
            resultado = idp
            cn.Close()
        Catch ex As Exception
            ' When this lookup fails, the row has already been inserted, but the function still
            ' returns 0.
            MsgBox("Se produjo un error al obtener el id para la nueba prueba en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return resultado
    End Function

End Class
