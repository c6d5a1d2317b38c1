Imports System.IO
Imports MySql.Data.MySqlClient

''' <summary>
''' Fresh databases for a test, made from the shipped db/*.sql through the admin account that db/setup.sh creates.
''' </summary>
Public Class BaseDatos
    ''' <summary>
    ''' Server-level connection string with no database; callers append "Database=&lt;name&gt;;" to
    ''' it, so it has to keep its trailing semicolon.
    ''' </summary>
    Public Const Sys As String = "Server=127.0.0.1;Uid=admin;Pwd=admin;"

    ''' <summary>
    ''' Walks up from the test binary's folder until one of them holds db/&lt;nombre&gt;, so the
    ''' schema files are found at any build-output depth; the file has to exist in some ancestor
    ''' folder.
    ''' </summary>
    Public Shared Function Archivo(nombre As String) As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(dir.FullName, "db", nombre))
            dir = dir.Parent
        End While
        Return Path.Combine(dir.FullName, "db", nombre)
    End Function

    ''' <summary>Drops and creates the database from db/&lt;esquema&gt;; returns its connection string.</summary>
    Public Shared Function Nueva(nombre As String, Optional esquema As String = "school.sql") As String
        ' Dropping first means every call starts from an empty database, whatever an earlier run
        ' left behind.
        Ejecutar(Sys, "DROP DATABASE IF EXISTS `" & nombre & "`; CREATE DATABASE `" & nombre & "`")
        Dim rutacn = Sys & "Database=" & nombre & ";"
        Using cn As New MySqlConnection(rutacn)
            ' Runs the whole schema file against the new database, which the connection string now
            ' names.
            Call New MySqlScript(cn, File.ReadAllText(Archivo(esquema))).Execute()
        End Using
        Return rutacn
    End Function

    Public Shared Sub Ejecutar(rutacn As String, sql As String)
        Using cn As New MySqlConnection(rutacn)
            Call New MySqlScript(cn, sql).Execute()
        End Using
    End Sub

    ''' <summary>
    ''' The adapter opens and closes its own connection, so the caller only passes the connection
    ''' string.
    ''' </summary>
    Public Shared Function Tabla(rutacn As String, sql As String) As DataTable
        Dim dt As New DataTable
        Using da As New MySqlDataAdapter(sql, rutacn)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Shared Function Valor(rutacn As String, sql As String) As Object
        Using cn As New MySqlConnection(rutacn), cmd As New MySqlCommand(sql, cn)
            cn.Open()
            ' Returns the first column of the first row; a COUNT(*) query comes back as a Long.
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Class
