' Looks up client databases and test records for a manager that spans several client institutions.
' It reads relation and credential rows from the master database (`rutamaster`) and builds
' per-client connection strings. Other methods run against a client connection string passed in as
' `rutacn`. Most methods repoint the shared `cn` and `cmd` before use, so none relies on settings
' an earlier call left behind. Failures mostly end in a message box and a fallback value (0, "",
' an empty table or Nothing), not an exception.
Imports System.Data.SqlClient
Imports System.Windows.Forms.DataVisualization.Charting
Imports Talnevio.ConexionDB
Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.Security.Cryptography

Partial Public Class ConexionDB

    ''' <summary>
    ''' Quotes a MySQL identifier by wrapping it in backticks and doubling any backtick inside, so
    ''' `a`b` becomes `` `a``b` ``; Nothing is treated as an empty name.
    ''' </summary>
    Private Shared Function Identificador(nombre As String) As String
        Return "`" & If(nombre, "").Replace("`", "``") & "`"
    End Function

    ''------ Clientes SINCRONIZACION ------''

    Public Shared Function ObtenerConexionBDCliente(IDBD As Long) As String
        ' Client 1 gets a fixed local connection string without touching the master database.
        If IDBD = 1 Then
            Return "Server=localhost;Database=TalnevioDB8;Uid=client;Pwd='<password>';"
        End If
        Dim conx As String = ""
        ' The password lookup always goes to the master database, whatever the shared connection
        ' pointed at before.
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Pass FROM galrilor_main.Clientes where IdCliente=" & IDBD

        cmd.Parameters.Clear()
        Try
            cn.Open()
            Dim sdr As MySqlDataReader
            sdr = cmd.ExecuteReader()
            sdr.Read()
            ' If no client row matches, `Read` returns False and `GetString` throws, so control
            ' goes to the Catch and the method returns an empty string.
            Dim Pwd As String = sdr.GetString(0)
            ' Database and user names come from the id, so IDBD 7 gives galrilor_db7 and
            ' galrilor_user7.
            conx = "Server=dbserver.example;Database=galrilor_db" & IDBD & ";Uid=galrilor_user" & IDBD & ";Pwd='" & Pwd & "'; "
        Catch ex As Exception
            MsgBox("Se produjo un error al Obtenr la conexión para el cliente" & IDBD & ". Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        Finally
            cn.Close()
        End Try
        ' Callers receive "" on any failure, so they should check for it before opening a
        ' connection with the result.
        Return conx
    End Function

    Public Shared Function InstitucionesDeAlcalde(IdManager As Integer) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Returns one row per sub-client linked to the manager, with its name, client id and
        ' password. The adapter opens and closes `cn` itself, and a failed query leaves the table
        ' empty.
        cmd.CommandText = "SELECT nombre, R.IdCliente, C.Pass FROM RelManSubCliente R, Clientes C where R.IdCliente= C.idCliente and IdManager=" & IdManager
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox("Se produjo un cargar instituciones del alcalde: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return tabla
    End Function
    Public Shared Function InstitucionesDeAlcalde2(IdManager As Integer) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Same query as `InstitucionesDeAlcalde`, but the client id column is aliased `cliente`
        ' for callers that read it by that name.
        cmd.CommandText = "SELECT nombre, R.IdCliente as 'cliente', C.Pass FROM RelManSubCliente R, Clientes C where R.IdCliente= C.idCliente and IdManager=" & IdManager
        cmd.Parameters.Clear()
        da.SelectCommand = cmd
        Try
            da.Fill(tabla)
        Catch ex As Exception
            MsgBox("Se produjo un cargar instituciones del alcalde2: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return tabla
    End Function
    Public Shared Function getInstitucional(prueba As Estructuras.Prueba, rutacn As String) As String
        ' The integer 0 is converted to the string "0", which is the result when the query fails.
        Dim Institucional As String = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The table name is built from the test type, so type `X` reads `PruebasX`, quoted through
        ' `Identificador`.
        cmd.CommandText = "SELECT Institucional FROM " & Identificador("Pruebas" & prueba.Tipo) & " where IdPrueba=" & prueba.Id
        cmd.Parameters.Clear()
        Try
            cn.Open()
            Dim sdr As MySqlDataReader
            sdr = cmd.ExecuteReader()
            sdr.Read()
            Institucional = sdr.GetString(0)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al Obtener Institucional de la prueba. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return Institucional

    End Function
    Public Shared Function PruebaEnCliente(IdPruebaManager As Integer, tipo As String, rutacn As String) As Long
        Dim Prueba As Long = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Reverse of `getInstitucional`: finds the client-side test whose `Institucional` column
        ' holds the manager's test id.
        cmd.CommandText = "SELECT IdPrueba FROM " & Identificador("Pruebas" & tipo) & " where Institucional=" & IdPruebaManager
        cmd.Parameters.Clear()
        Try
            cn.Open()
            Dim sdr As MySqlDataReader
            sdr = cmd.ExecuteReader()
            ' No matching row or a NULL id leaves the result at 0, which callers can treat as "not
            ' present in this client".
            If sdr.Read() Then
                If Not sdr.IsDBNull(0) Then
                    Prueba = sdr.GetInt32(0)
                End If
            End If

            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al Obtener Prueba desde el cliente. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return Prueba

    End Function
    Public Shared Function getIdBDAlcalde(ByVal idCliente As Long) As Long
        Dim idAlcalde As Long = 0
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Goes from a sub-client to its manager, then to the client id registered for that
        ' manager. That client id is the manager's own database id.
        cmd.CommandText = "SELECT C.IdCliente FROM RelManSubCliente S, RelManagerCliente C where S.IdManager=C.IdManager and S.IdCliente=" & idCliente
        cmd.Parameters.Clear()
        Try
            cn.Open()
            Dim sdr As MySqlDataReader
            sdr = cmd.ExecuteReader()
            sdr.Read()
            idAlcalde = sdr.GetInt64(0)
            cn.Close()
        Catch ex As Exception
            ' Failures return 0 silently, unlike `getIdBDAlcaldeAL`, which also shows a message.
            idAlcalde = 0
            cn.Close()
        End Try
        Return idAlcalde
    End Function
    Public Shared Function getIdmanager(ByVal idCliente As Long) As Long
        Dim idAlcalde As Long = 0
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Maps a client id to its manager id through `RelManagerCliente`, returning 0 when nothing
        ' is found.
        cmd.CommandText = "SELECT C.IdManager FROM RelManagerCliente C where C.IdCliente=" & idCliente
        cmd.Parameters.Clear()
        Try
            cn.Open()
            Dim sdr As MySqlDataReader
            sdr = cmd.ExecuteReader()
            sdr.Read()
            idAlcalde = sdr.GetInt64(0)
            cn.Close()
        Catch ex As Exception
            idAlcalde = 0
            cn.Close()
        End Try
        Return idAlcalde
    End Function
    Public Shared Function getIdBDAlcaldeAL(ByVal idAlcalde As Long) As Long
        Dim alcalde As Long = 0
        cn.ConnectionString = rutamaster
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Inverse of `getIdmanager`: maps a manager id to the client id linked to it.
        cmd.CommandText = "SELECT IdCliente FROM RelManagerCliente where IdManager=" & idAlcalde
        cmd.Parameters.Clear()
        Try
            cn.Open()
            Dim sdr As MySqlDataReader
            sdr = cmd.ExecuteReader()
            sdr.Read()
            alcalde = sdr.GetInt64(0)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al Cargar RelManagerCliente. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            alcalde = 0
            cn.Close()
        End Try
        Return alcalde
    End Function

    Public Shared Function getPDF(ByVal idprueba As Long, Tipo As String, cual As String, rutacn As String) As Byte()
        Dim imagen2 As Byte()
        Dim cn1 As New MySqlConnection(rutacn)
        ' Uses its own connection and adapter rather than the shared ones. The column to read is
        ' chosen by `cual` and quoted like the table name.
        Dim da1 As New MySqlDataAdapter("SELECT " & Identificador(cual) & " FROM " & Identificador("Pruebas" & Tipo) & " WHERE IdPrueba = @IdPrueba", cn1)
        da1.SelectCommand.Parameters.AddWithValue("@IdPrueba", idprueba.ToString())
        Dim dt1 As New DataTable
        Try
            da1.Fill(dt1)
            ' Reads the first row's chosen column as a byte array. With no row, indexing throws,
            ' the message shows and Nothing is returned.
            imagen2 = dt1(0)(cual)
        Catch ex As Exception
            MsgBox("Se produjo un error al Cargar PDF. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")

        End Try
        Return imagen2
    End Function
    Public Shared Function GetIDPruebaBase(rutacn As String, idprueba As Long, ByVal Tipo As String) As Integer
        Dim cn1 As New MySqlConnection(rutacn)
        ' Note the singular prefix: type `X` reads table `PruebaXDesdeBase`, not `PruebasX`.
        Dim da1 As New MySqlDataAdapter("SELECT IdPruebaBase FROM " & Identificador("Prueba" & Tipo & "DesdeBase") & " where IdPrueba=" & idprueba, cn1)
        Dim dt1 As New DataTable
        Dim Prueba As Integer
        Try
            da1.Fill(dt1)
            ' A missing row or a NULL value throws here, which turns into a message and a result
            ' of 0.
            Prueba = dt1(0)("IdPruebaBase")
        Catch ex As Exception
            Prueba = 0
            MsgBox("Se produjo un error al Obtener el id de la PRueba desde Base. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return Prueba
    End Function
    Public Shared Function DelPruebaInstitucional(id As Integer, tipo As String, rutacn As String) As Boolean
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "DELETE FROM " & Identificador("Pruebas" & tipo) & " where IdPrueba=" & id
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
            ' True means the statement ran without error, even if no row had that id.
            Return True
        Catch ex As Exception
            MsgBox("Se produjo un error al borrar los cursos existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
    End Function
    Public Shared Function NombreCliente(IDCLIENTE As String) As String
        Dim conex As New MySqlConnection

        conex.ConnectionString = rutamaster
        cmd.Connection = conex
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre FROM Clientes WHERE IdCliente=@IdCliente"
        cmd.Parameters.Clear()
        ' The client id is bound as a parameter here rather than concatenated into the query text.
        cmd.Parameters.AddWithValue("@IdCliente", IDCLIENTE)
        da.SelectCommand = cmd
        Try
            conex.Open()
            Dim sdr As MySqlDataReader
            sdr = cmd.ExecuteReader()
            sdr.Read()
            ' Returning inside the Try still runs the Finally, so the local connection is closed
            ' on success as well as on error.
            Return (sdr.GetString(0))
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar Nombre de Cliente. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            Return ""
        Finally
            conex.Close()
        End Try
    End Function

End Class
