' Stand-in for MySqlBackup.NET (its MySql.Data flavour is not served): runs an SQL dump file,
' statement by statement, through the MySqlCommand it is given.
Imports System.IO
Imports System.Text

Namespace Global.MySql.Data.MySqlClient

    Public Class MySqlBackup
        Private ReadOnly comando As MySqlCommand

        Public Sub New(cmd As MySqlCommand)
            comando = cmd
        End Sub

        ''' <summary>
        ''' Splits the dump on ; outside quotes and comments and executes each statement.
        ''' </summary>
        Public Sub ImportFromFile(path As String)
            Dim texto As String = File.ReadAllText(path)
            Dim actual As New StringBuilder
            Dim comilla As Char = Nothing
            Dim i As Integer = 0
            While i < texto.Length
                Dim c As Char = texto(i)
                Dim sig As Char = If(i + 1 < texto.Length, texto(i + 1), Nothing)
                If comilla <> Nothing Then
                    actual.Append(c)
                    If c = "\"c AndAlso comilla <> "`"c AndAlso sig <> Nothing Then
                        actual.Append(sig)
                        i += 1
                    ElseIf c = comilla Then
                        comilla = Nothing
                    End If
                ElseIf c = "'"c OrElse c = """"c OrElse c = "`"c Then
                    comilla = c
                    actual.Append(c)
                ElseIf (c = "-"c AndAlso sig = "-"c) OrElse c = "#"c Then
                    Dim fin As Integer = texto.IndexOf(vbLf, i)
                    i = If(fin < 0, texto.Length, fin)
                ElseIf c = "/"c AndAlso sig = "*"c Then
                    Dim fin As Integer = texto.IndexOf("*/", i + 2)
                    i = If(fin < 0, texto.Length, fin + 1)
                ElseIf c = ";"c Then
                    Ejecutar(actual.ToString())
                    actual.Clear()
                Else
                    actual.Append(c)
                End If
                i += 1
            End While
            Ejecutar(actual.ToString())
        End Sub

        Private Sub Ejecutar(sentencia As String)
            If sentencia.Trim() = "" Then Return
            comando.CommandText = sentencia
            comando.ExecuteNonQuery()
        End Sub
    End Class

End Namespace
