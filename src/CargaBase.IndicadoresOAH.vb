Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html

Partial Public Class CargaBase
    ''' <summary>
    ''' Makes sure the skill idhab is linked to objective idoah. Returns True whether the link
    ''' was added or already existed, and False on any error after showing a message.
    ''' </summary>
    Private Shared Function com_OAHEnRel(ByVal idoah As Integer, ByVal idhab As Integer, ByVal con As String) As Boolean
        Dim cont As Integer = 0                 ' inicializamos contador en 0 (cero)
        Try
            cn.ConnectionString = con           ' asignamos cadena de conexion
            cmd.Connection = cn                 ' asignamos conexion a comando cmd
            cmd.CommandText = "SELECT COUNT(*) FROM RelHabsOAH WHERE IdHabilidad=@hab AND IdOAH=@oah"
            cmd.Parameters.Clear()              ' limpiamos parametros de comando cmd
            cmd.Parameters.AddWithValue("@hab", idhab)     ' agregamos parametro idhab
            cmd.Parameters.AddWithValue("@oah", idoah)           ' agregamos parametro idoah
            cn.Open()                           ' abrimos conexion
            ' COUNT(*) comes back as a long and is narrowed to Integer here.
            cont = cmd.ExecuteScalar            ' ejecutamos comando cmd y capturamos en cont
            cn.Close()                          ' cerramos conexion
            ' Checking before inserting keeps RelHabsOAH free of repeated pairs when the same
            ' curriculum is loaded again.
            If cont = 0 Then                     ' si cont es 0 (cero), es que no existe
                Try
                    cmd.CommandText = "INSERT INTO RelHabsOAH(IdHabilidad,IdOAH) VALUES(@hab,@oah)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@hab", idhab)
                    cmd.Parameters.AddWithValue("@oah", idoah)
                    cn.Open()
                    cmd.ExecuteNonQuery()           ' ejecutamos comando cmd para insertar
                    cn.Close()                      ' cerramos conexion
                    Return True
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Habilidad en Relación a OAH. Error: " + ErrorToString, vbCritical, "Error")
                    cn.Close()                  ' cerramos conexion
                    Return False
                End Try
            End If
            Return True     ' la relación existe en la base de datos
        Catch ex As Exception               ' error!!!
            MsgBox("Error al Buscar OAH en Rel." + vbCrLf + "Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same rule as com_OAHEnRel, for teaching units and RelUnidadOAH.
    ''' </summary>
    Private Shared Function com_OAHUnidad(ByVal idoah As Integer, ByVal idunidad As Integer, ByVal con As String) As Boolean
        Dim cont As Integer = 0                 ' inicializamos contador en 0 (cero)
        Try
            cn.ConnectionString = con           ' asignamos cadena de conexion
            cmd.Connection = cn                 ' asignamos conexion a comando cmd
            cmd.CommandText = "SELECT COUNT(*) FROM RelUnidadOAH WHERE IdUnidad=@unidad AND IdOAH=@oah"
            cmd.Parameters.Clear()              ' limpiamos parametros de comando cmd
            cmd.Parameters.AddWithValue("@unidad", idunidad)     ' agregamos parametro idunidad
            cmd.Parameters.AddWithValue("@oah", idoah)           ' agregamos parametro idoah
            cn.Open()                           ' abrimos conexion
            cont = cmd.ExecuteScalar            ' ejecutamos comando cmd y capturamos en cont
            cn.Close()                          ' cerramos conexion
            If cont = 0 Then                     ' si cont es 0 (cero), es que no existe
                Try
                    cmd.CommandText = "INSERT INTO RelUnidadOAH(IdUnidad,IdOAH) VALUES(@unidad,@oah)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@unidad", idunidad)
                    cmd.Parameters.AddWithValue("@oah", idoah)
                    cn.Open()
                    cmd.ExecuteNonQuery()           ' ejecutamos comando cmd para insertar
                    cn.Close()                      ' cerramos conexion
                    Return True
                Catch ex As Exception
                    cn.Close()                  ' cerramos conexion
                    Return False
                End Try
            End If
            Return True     ' la relación existe en la base de datos
        Catch ex As Exception               ' error!!!
            MsgBox("Error al Buscar OAH en Rel." + vbCrLf + "Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only if an indicator with this name is already linked to idoah. A name
    ''' linked to a different objective does not count.
    ''' </summary>
    Private Shared Function ver_ind_oah(ByVal ind_excel As String, ByVal idoah As Integer, ByVal con As String) As Boolean
        ' verificamos que exista el indicador en el OAH
        Dim existepunt As Integer = 0
        Try
            ' primero vemos si existe indicador
            Dim existeind As Integer = 0
            ' Line breaks become spaces and the ends are trimmed so spreadsheet text can match
            ' the stored name; insert_indicador_oah stores nombre_excel as given, so the
            ' caller must pass it in the same form.
            ind_excel = quitarSaltosLinea(ind_excel, " ")
            ind_excel = ind_excel.Trim
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT I.IdIndicador FROM IndicadorOAH I,RelOAHIndicador R WHERE I.Nombre=@nombre AND R.IdOAH=@oah AND I.IdIndicador=R.IdIndicador"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", ind_excel)
            cmd.Parameters.AddWithValue("@oah", idoah)
            cn.Open()
            ' When no row matches, ExecuteScalar returns Nothing, which converts to 0 here, so
            ' the function returns False.
            existepunt = cmd.ExecuteScalar
            cn.Close()
            If existepunt > 0 Then
                Return True
            End If
            Return False            ' no existe
        Catch ex As Exception
            MsgBox("Error Indicador de Evaluación. Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the indicator, then links it to idoah. Returns True only if both inserts
    ''' succeed; an indicator row stays in place if the link insert fails.
    ''' </summary>
    Private Shared Function insert_indicador_oah(ByVal idoah As Integer, ByVal nombre_excel As String, ByVal desc_excel As String, ByVal con As String) As Boolean
        Dim cont As Integer = 0                 ' inicializamos contador en 0 (cero)
        Dim idindicador As Integer = 0
        Try
            ' This method never sets the connection string or cmd.Connection; it relies on an
            ' earlier call such as ver_ind_oah having set them.
            cmd.CommandText = "INSERT INTO IndicadorOAH(Nombre, Detalle,Mineduc) VALUES(@nombre,@detalle,@mineduc)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre_excel)
            cmd.Parameters.AddWithValue("@detalle", desc_excel)
            ' Every indicator added by this loader is stored with Mineduc set to 1.
            cmd.Parameters.AddWithValue("@mineduc", "1")
            cn.Open()
            cont = cmd.ExecuteNonQuery           ' ejecutamos comando cmd y capturamos en cont
            idindicador = CInt(cmd.LastInsertedId)
            cn.Close()                      ' cerramos conexion
        Catch ex As Exception
            MsgBox("Se produjo un error al ingresar Indicador " + nombre_excel + vbCrLf + ". Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()                  ' cerramos conexion
            Return False
        End Try
        ' cont is the number of rows inserted; 0 means nothing was added and no link is
        ' attempted.
        If cont > 0 Then
            ' se ingresó el Indicador de Evaluación
            ' Buscamos el indicador ingresado
            Try
                ' The id of the row just inserted comes from the insert and is read back here.
                cmd.CommandText = "SELECT IdIndicador FROM IndicadorOAH WHERE IdIndicador = @nuevo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nuevo", idindicador)
                cn.Open()
                idindicador = cmd.ExecuteScalar
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al buscar Indicador ingresado. Error: " + ErrorToString, vbCritical, "Error")
                cn.Close()
                Return False
            End Try
            ' Si existe idindicador, es porque lo ingresó
            If idindicador > 0 Then
                ' entonces ingresamos relacion
                Try
                    cmd.CommandText = "INSERT INTO RelOAHIndicador(IdOAH,IdIndicador) VALUES (@oah,@ind)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@oah", idoah)
                    cmd.Parameters.AddWithValue("@ind", idindicador)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    Return True
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Relación Indicador y Objetivo de Aprendizaje. Error: " + ErrorToString, vbCritical, "Error")
                    cn.Close()                  ' cerramos conexion
                    Return False
                End Try
            Else
                ' en este caso, no se ingresó bien la relación
                Return False
            End If
        Else
            ' en este caso, este indicador no fue ingresado
            Return False
        End If
    End Function
End Class
