' Reads and updates test records in tables whose names are built by appending the test type to a
' fixed prefix, using the class's shared connection and command. multiAsig reports whether a test
' draws on more than one distinct subject. updateParam rewrites a test's parameters, with the
' columns set depending on its type. Each call sets the connection string, clears the command's
' parameters, opens the connection, runs one statement and closes it. On error it shows a message
' box.
Imports System.Data.OleDb
Imports System.Management
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.Math
Imports System.Windows.Forms
Imports System.Linq
Partial Public Class ConexionDB

    Public Shared Function multiAsig(rutacn As String, ensayo As Long, tipo As String) As Boolean
        Dim valor As Boolean = False
        ' For these six types no query runs and False is returned, so "Curr" always yields False.
        If tipo = "Curr" Or tipo = "Diag" Or tipo = "Universitario" Or tipo = "Libre" Or tipo = "Test" Or tipo = "PME" Then
        Else
            cn.ConnectionString = rutacn
            cmd.Connection = cn
            cmd.CommandTimeout = 999999

            ' With tipo "SIMCE" the source table becomes DistEnsayosSIMCE. The inner DISTINCT
            ' keeps each subject once, so the outer COUNT counts subjects rather than linked rows.
            Dim sql As String = "SELECT COUNT(U.Conteo) FROM (SELECT DISTINCT A.IdAsignatura AS Conteo FROM DistEnsayos" & tipo & " D INNER JOIN RelAsigGrad R ON D.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE D.IdEnsayo = @ensayo) U"
            cmd.CommandText = sql
            ' The command is shared between calls, so parameters left from an earlier call must be
            ' removed first.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", ensayo)

            Try
                cn.Open()
                Dim res = CInt(cmd.ExecuteScalar())

                ' True when more than one distinct subject is linked to the test; a count of zero or
                ' one gives False.
                If res < 2 Then
                    valor = False
                Else
                    valor = True
                End If
                cn.Close()
            Catch ex As Exception
                ' After an error valor is still False, so the function reports a single subject.
                MsgBox("A Se produjo un error al contabilizar las asignaturas asociadas a la prueba analizada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        End If
        Return valor
    End Function

    Public Shared Sub updateParam(rutacn As String, tipo As String, id As Integer, año As Integer, nombre As String, desc As Integer, notamin As Integer, p4 As Integer, p7 As Integer, priv As Boolean)
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' SIMCE sets neither year nor Des. PSU and PTU also set Anno. Every other type sets Des
        ' instead.
        Select Case tipo
            Case "SIMCE"
                cmd.CommandText = "UPDATE Pruebas" & tipo & " SET Nombre = @nombre, NotaMin = @notamin, P4 = @p4, P7 = @p7, Priv = @priv WHERE IdPrueba = @id"
            Case "PSU"
                cmd.CommandText = "UPDATE Pruebas" & tipo & " SET Nombre = @nombre, NotaMin = @notamin, P4 = @p4, P7 = @p7, Anno = @año, Priv = @priv WHERE IdPrueba = @id"
            Case "PTU"
                cmd.CommandText = "UPDATE Pruebas" & tipo & " SET Nombre = @nombre, NotaMin = @notamin, P4 = @p4, P7 = @p7, Anno = @año, Priv = @priv WHERE IdPrueba = @id"
            Case Else
                cmd.CommandText = "UPDATE Pruebas" & tipo & " SET Nombre = @nombre, NotaMin = @notamin, P4 = @p4, P7 = @p7, Des = @desc, Priv = @priv WHERE IdPrueba = @id"
        End Select
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nombre", nombre)
        cmd.Parameters.AddWithValue("@notamin", notamin)
        cmd.Parameters.AddWithValue("@p4", p4)
        cmd.Parameters.AddWithValue("@p7", p7)
        ' All eight parameters are added for every type, even those the chosen statement does not
        ' reference.
        cmd.Parameters.AddWithValue("@desc", desc)
        cmd.Parameters.AddWithValue("@priv", priv)
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@año", año)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar los parametros de la prueba. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            ' Closing here too keeps the shared connection from staying open for the next call
            ' after a failure.
            cn.Close()
        End Try
    End Sub
End Class
