' Writes curriculum records to a MySQL database through the shared cn connection and cmd command,
' which every method here reuses: each one sets the connection string it is given, clears the
' parameters, opens, runs one statement and closes again before the next. comp_hab and comp_habnew
' look a skill up by a normalized name and fall back to insert_hab, which adds the Habilidades row
' and then its HabsEnRel and RelHabsOAH links; insert_oae does the same for an OAE row and its
' four link tables. The com_ methods count first and insert a link row only when none exists, and
' the remaining methods look up, update or delete a single row. Errors are shown with MsgBox and
' turned into a 0 or False return rather than thrown, so callers must check what comes back.
' Because cn and cmd are shared, calls into these methods must not overlap.
Imports MySql.Data.MySqlClient

Partial Public Class CargaBase
    ''' <summary>
    ''' Inserts an OAE row and then links its id to the given unit, eje and area and to indicator 1.
    ''' Each link insert has its own Try, so one failing link shows a message and the others still
    ''' run. The return is 0 when the OAE insert fails before the id is read. If only the confirming
    ''' SELECT fails, the id from LastInsertedId is still returned, although no links were written.
    ''' </summary>
    Private Shared Function insert_oae(ByVal nombre As String, ByVal detalle As String, ByVal idunidad As Integer, ByVal ideje As Integer, ByVal idarea As Integer, ByVal con As String) As Integer
        Dim resultado As Integer = 0
        Dim id_oae As Integer = 0
        Try
            ' The private-use character U+F0B7 is replaced with an asterisk before the detail is
            ' stored; a Nothing detalle throws here, lands in the outer Catch and makes the
            ' function return 0.
            detalle = detalle.Replace(ChrW(&HF0B7), "*")
            ' Setting the connection string on every call lets con choose the database per call;
            ' cn has to be closed at this point, because an open connection rejects a new
            ' connection string.
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO OAE(Nombre,Detalle,Mineduc) VALUES(@nombre,@detalle,@mineduc)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            cmd.Parameters.AddWithValue("@detalle", detalle)
            ' Every OAE inserted here gets Mineduc 1, unlike insert_hab, which takes that value as
            ' a parameter.
            cmd.Parameters.AddWithValue("@mineduc", "1")
            cn.Open()
            resultado = cmd.ExecuteNonQuery()
            ' LastInsertedId is the auto-increment value MySQL reports for this insert, so it is
            ' read right after the insert and before cmd runs any other statement.
            id_oae = CInt(cmd.LastInsertedId)
            cn.Close()
            ' ExecuteNonQuery returns the affected row count; a count of 0 skips the lookup and
            ' all links, and the id read above is returned unchanged.
            If resultado > 0 Then
                Try
                    ' The id of the row just inserted comes from the insert and is read back here.
                    ' The leftover insert parameters are cleared first.
                    cmd.CommandText = "SELECT IdOAE FROM OAE WHERE IdOAE = @nuevo"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nuevo", id_oae)
                    cn.Open()
                    ' ExecuteScalar yields Nothing when no row matches, which converts to 0 here
                    ' and skips all four link inserts.
                    id_oae = cmd.ExecuteScalar
                    cn.Close()
                    If id_oae > 0 Then
                        Try
                            cmd.CommandText = "INSERT INTO RelUnidadOAE(IdUnidad ,IdOAE) VALUES(@idunidad,@idoae)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@idunidad", idunidad)
                            cmd.Parameters.AddWithValue("@idoae", id_oae)
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación Unidad y OAE. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                        Try
                            cmd.CommandText = "INSERT INTO RelOAEIndicador(IdOAE,IdIndicador) VALUES(@idoae,@ind)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@idoae", id_oae)
                            ' Every new OAE is linked to IdIndicador 1 as its default indicator,
                            ' sent as the string "1".
                            cmd.Parameters.AddWithValue("@ind", "1")
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación OAE e Indicador defecto. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                        Try
                            cmd.CommandText = "INSERT INTO RelEjesOAE(IdEje,IdOAE) VALUES(@eje,@oae)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@eje", ideje)
                            cmd.Parameters.AddWithValue("@oae", id_oae)
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación Eje y OAE. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                        Try
                            cmd.CommandText = "INSERT INTO RelAreasOAE(IdArea,IdOAE) VALUES(@area,@oae)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@area", idarea)
                            cmd.Parameters.AddWithValue("@oae", id_oae)
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación Área y OAE. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al buscar Max Id OAE. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try
            End If
        Catch ex As Exception
            MsgBox("Error al Ingresar OAE." + Chr(13) + Chr(10) + "Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            ' Only this handler wraps Close in its own Try, so a failing Close here cannot escape
            ' the function.
            Try
                cn.Close()
            Catch ex2 As Exception
            End Try
        End Try
        Return id_oae
    End Function

    ''' <summary>
    ''' Returns the IdHabilidad of a skill whose name matches hab_excel after normalization, or
    ''' inserts it through insert_hab with Mineduc 1 and returns the new id. The search covers
    ''' skills of every Mineduc value, unlike comp_habnew. On a lookup error it shows a message and
    ''' returns 0.
    ''' </summary>
    Public Shared Function comp_hab(ByVal hab_excel As String, ByVal idrel As Integer, ByVal con As String) As Integer
        Dim result As Integer = 0
        Dim hab_S_txt As String
        Dim hab_c_anum As String
        Dim hab_id As Integer = 0
        ' Removes the private-use character U+F0A7, then passes the text through quitarSaltosLinea
        ' with a space and trims it; this cleaned but still accented text is what gets stored if
        ' no match is found.
        hab_excel = hab_excel.Replace(ChrW(&HF0A7), "")
        hab_excel = quitarSaltosLinea(hab_excel, " ")
        hab_excel = hab_excel.Trim()
        ' The search key is the text after sinAcentos and then sinSimbolos2, compared with the
        ' SQL-normalized column, so these helpers and the REPLACE chain must end in the same form
        ' for a match to be found.
        hab_S_txt = sinAcentos(hab_excel)
        hab_c_anum = sinSimbolos2(hab_S_txt)
        ' On the database side Nombre has the lowercase vowels á é í ó ú replaced by plain vowels
        ' and its commas and periods removed; for example a stored "Comunicar, ideas." is compared
        ' as "Comunicar ideas". Uppercase accented vowels and other punctuation are left as they
        ' are.
        Dim cond_hab As String = " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Nombre, 'á', 'a'), 'é','e'), 'í', 'i'), 'ó', 'o'), 'ú','u'),',',''),'.','') = @habnombre "
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT IdHabilidad FROM Habilidades WHERE " + cond_hab
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@habnombre", hab_c_anum)
            cn.Open()
            ' Gives the first matching IdHabilidad, or Nothing when none matches; Nothing converts
            ' to 0, which triggers the insert below.
            result = cmd.ExecuteScalar
            cn.Close()
            If result = 0 Then
                ' insertar habilidad
                result = insert_hab(hab_excel, idrel, con, 1)
            End If
        Catch ex As Exception
            MsgBox("Error Buscando Habilidad. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Does the same lookup or insert as comp_hab, but searches only rows with the given Mineduc
    ''' value and passes that value on to insert_hab. It does not remove U+F0A7 first. The same name
    ''' can therefore be stored once for each Mineduc value.
    ''' </summary>
    Public Shared Function comp_habnew(ByVal hab_excel As String, ByVal idrel As Integer, ByVal con As String, Optional ByVal mineduc As Integer = 1) As Integer
        Dim result As Integer = 0
        Dim hab_S_txt As String
        Dim hab_c_anum As String
        Dim hab_id As Integer = 0
        hab_excel = quitarSaltosLinea(hab_excel, " ")
        hab_excel = hab_excel.Trim()
        hab_S_txt = sinAcentos(hab_excel)
        hab_c_anum = sinSimbolos2(hab_S_txt)
        Dim cond_hab As String = " REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Nombre, 'á', 'a'), 'é','e'), 'í', 'i'), 'ó', 'o'), 'ú','u'),',',''),'.','') = @habnombre "
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            ' mineduc is an Integer, so joining it into the SQL text adds only digits, plus a
            ' minus sign for negative values.
            cmd.CommandText = "SELECT IdHabilidad FROM Habilidades WHERE Mineduc=" & mineduc & " and " + cond_hab
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@habnombre", hab_c_anum)
            cn.Open()
            result = cmd.ExecuteScalar
            cn.Close()
            If result = 0 Then
                ' insertar habilidad
                result = insert_hab(hab_excel, idrel, con, mineduc)
            End If
        Catch ex As Exception
            MsgBox("Error Buscando Habilidad. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Inserts a Habilidades row and returns its id, then links it to idrel in HabsEnRel and to
    ''' IdOAH 1 in RelHabsOAH, each link in its own Try so one failure does not stop the other. It
    ''' does not look for an existing skill of the same name; comp_hab and comp_habnew do that
    ''' before calling it. Returns 0 when the insert fails before the id is read.
    ''' </summary>
    Private Shared Function insert_hab(ByVal hab As String, ByVal idrel As Integer, ByVal con As String, Optional ByVal mineduc As Integer = 1) As Integer
        Dim result As Integer = 0
        Dim id_hab As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO Habilidades(Nombre, Mineduc) VALUES(@hab, @min)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", hab)
            cmd.Parameters.AddWithValue("@min", mineduc)
            cn.Open()
            result = cmd.ExecuteNonQuery()
            ' Read right after the insert, before cmd runs the confirming SELECT.
            id_hab = CInt(cmd.LastInsertedId)
            cn.Close()
            If result > 0 Then
                Try
                    ' The id of the skill just inserted comes from the insert and is read back here.
                    cmd.CommandText = "SELECT IdHabilidad FROM Habilidades WHERE IdHabilidad = @nuevo"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nuevo", id_hab)
                    cn.Open()
                    id_hab = cmd.ExecuteScalar
                    cn.Close()
                    If id_hab > 0 Then
                        Try
                            cmd.CommandText = "INSERT INTO HabsEnRel(IdHabilidad ,IdRel) VALUES(@hab,@rel)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@hab", id_hab)
                            cmd.Parameters.AddWithValue("@rel", idrel)
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Habilidad en Relación al Grado y Asignatura. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                        Try
                            cmd.CommandText = "INSERT INTO RelHabsOAH(IdHabilidad ,IdOAH) VALUES(@hab,@oah)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@hab", id_hab)
                            ' Every new skill is linked to IdOAH 1, sent as the string "1".
                            cmd.Parameters.AddWithValue("@oah", "1")
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Habilidad en Relación al Objetivo de Aprendizaje. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al buscar Max Id Habilidad. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try
            End If
        Catch ex As Exception
            MsgBox("Error al Ingresar Habilidad." + Chr(13) + Chr(10) + "Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return id_hab
    End Function
    ''' <summary>
    ''' Makes sure a HabsEnRel row exists for the rel and skill pair by counting matches and
    ''' inserting only on 0. Returns True when the row already existed or was added, and False after
    ''' a message if either statement fails. The count and the insert are separate statements, so
    ''' only calls that do not overlap are kept from adding the pair twice.
    ''' </summary>
    Public Shared Function com_HabsEnRel(ByVal idrel As Integer, ByVal idhab As Integer, ByVal con As String) As Boolean
        Dim result As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT COUNT(*) FROM HabsEnRel WHERE IdRel=@idrel AND IdHabilidad=@idhab "
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cmd.Parameters.AddWithValue("@idhab", idhab)
            cn.Open()
            ' COUNT(*) always yields a number, so result is 0 or more here, never Nothing.
            result = cmd.ExecuteScalar
            cn.Close()
            If result = 0 Then
                Try
                    cmd.CommandText = "INSERT INTO HabsEnRel(IdHabilidad ,IdRel) VALUES(@hab,@rel)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@hab", idhab)
                    cmd.Parameters.AddWithValue("@rel", idrel)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    Return True
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Habilidad en Relación al Grado y Asignatura. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            MsgBox("Error al buscar Habilidades en Rel." + Chr(13) + Chr(10) + "Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the IdUnidad of the active unit (Activo=1) with the given Numero under idrel, or 0
    ''' when none matches or the query fails; with several active matches the first row returned is
    ''' used.
    ''' </summary>
    Private Shared Function buscar_unidad(ByVal idrel As Integer, ByVal num_unidad As Integer, ByVal con As String) As Integer
        Dim result As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT IdUnidad FROM Unidades WHERE IdRel=@idrel AND Numero=@num and Activo=1"
            ' Opening before the parameters are set works because the parameters only need to be
            ' in place when ExecuteScalar runs.
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cmd.Parameters.AddWithValue("@num", num_unidad)
            result = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Error Buscando Unidad. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Renames one skill with the name exactly as given, without the cleanup comp_hab applies; an
    ''' id that matches no row changes nothing and shows no message.
    ''' </summary>
    Public Shared Sub actualizarHabilidad(ByVal con As String, ByVal nombre As String, ByVal idHabilidad As Integer)
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "UPDATE Habilidades SET Nombre=@nombre WHERE IdHabilidad=@IdHabilidad"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            cmd.Parameters.AddWithValue("@IdHabilidad", idHabilidad)
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al actualizar habilidad en la base de datos. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Sets Horas for one unit; an IdUnidad that matches no row updates nothing and is not
    ''' reported.
    ''' </summary>
    Public Shared Sub actualizarHorasUnidad(ByVal con As String, ByVal IdUnidad As Integer, ByVal Horas As Integer)
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "UPDATE Unidades SET Horas=@Horas WHERE IdUnidad=@IdUnidad"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Horas", Horas)
            cmd.Parameters.AddWithValue("@IdUnidad", IdUnidad)
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MsgBox("Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Removes the RelUnidadHabs link between the unit and the skill. It returns True whenever the
    ''' DELETE runs without error, even when no row matched. On failure it shows a message, and Exit
    ''' Function returns the function's default value, which is False.
    ''' </summary>
    Public Shared Function DELETEcom_HabsEnRelUnidad(ByVal idhab As Integer, ByVal idunidad As Integer, ByVal con As String) As Boolean
        Dim result As Integer = 0
        Dim resultado As Boolean = False
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "DELETE FROM RelUnidadHabs WHERE IdUnidad = @IdUnidad AND IdHabilidad = @IdHabilidad"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IdUnidad", idunidad)
            cmd.Parameters.AddWithValue("@IdHabilidad", idhab)
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
            resultado = True
        Catch ex As Exception
            MsgBox("Error al eliminar relación de habilidad." + Chr(13) + Chr(10) + "Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            resultado = False
            Exit Function
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Makes sure a RelUnidadHabs link exists by inserting only when the count is 0; True means the
    ''' link exists afterwards, and False means a statement failed. The skill id comes first and the
    ''' unit id second, while com_HabsEnRel takes the rel id first.
    ''' </summary>
    Public Shared Function com_HabsEnRelUnidad(ByVal idhab As Integer, ByVal idunidad As Integer, ByVal con As String) As Boolean
        Dim result As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT COUNT(*) FROM RelUnidadHabs WHERE IdUnidad=@idunidad AND IdHabilidad=@idhab"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idunidad", idunidad)
            cmd.Parameters.AddWithValue("@idhab", idhab)
            cn.Open()
            result = cmd.ExecuteScalar
            cn.Close()
            If result = 0 Then
                Try
                    cmd.CommandText = "INSERT INTO RelUnidadHabs(IdUnidad ,IdHabilidad) VALUES(@idunidad,@idhab)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@idunidad", idunidad)
                    cmd.Parameters.AddWithValue("@idhab", idhab)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    Return True
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Habilidad en Relación a Unidad. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            MsgBox("Error al buscar Habilidades en Rel." + Chr(13) + Chr(10) + "Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Does the same count-then-insert as com_HabsEnRel for the EjesEnRel link between idrel and
    ''' ideje, with the same True and False meanings.
    ''' </summary>
    Private Shared Function com_EjesEnRel(ByVal idrel As Integer, ByVal ideje As Integer, ByVal con As String) As Boolean
        Dim resultado As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT COUNT(*) FROM EjesEnRel WHERE IdRel=@idrel AND IdEje=@ideje"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cmd.Parameters.AddWithValue("@ideje", ideje)
            cn.Open()
            resultado = cmd.ExecuteScalar
            cn.Close()
            If resultado = 0 Then
                Try
                    cmd.CommandText = "INSERT INTO EjesEnRel(IdEje,IdRel) VALUES(@eje,@rel)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@eje", ideje)
                    cmd.Parameters.AddWithValue("@rel", idrel)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    Return True
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Eje en Relación al Grado y Asignatura. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            MsgBox("Error al Buscar Ejes en Rel." + Chr(13) + Chr(10) + "Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Does the count-then-insert for the RelEjesAreas link between ideje and idarea; returns True
    ''' when the link existed or was added, and False after a message on failure.
    ''' </summary>
    Private Shared Function com_EjesAreas(ByVal ideje As Integer, ByVal idarea As Integer, ByVal con As String) As Boolean
        Dim resultado As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            ' The count checks the axis and area pair and counts only links whose area row exists.
            cmd.CommandText = "SELECT COUNT(*) FROM RelEjesAreas R,Areas A WHERE R.IdEje=@ideje AND R.IdArea=@idarea AND A.IdArea=R.IdArea"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ideje", ideje)
            cmd.Parameters.AddWithValue("@idarea", idarea)
            cn.Open()
            resultado = cmd.ExecuteScalar
            cn.Close()
            ' A link whose IdArea has no Areas row counts as 0 in the join, so the insert also
            ' runs in that case.
            If resultado = 0 Then
                Try
                    cmd.CommandText = "INSERT INTO RelEjesAreas(IdEje,IdArea) VALUES(@eje,@area) "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@eje", ideje)
                    cmd.Parameters.AddWithValue("@area", idarea)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    Return True
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Eje en Relación al Área. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            MsgBox("Error al Buscar Ejes en relación a Área." + Chr(13) + Chr(10) + "Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Does the count-then-insert for the RelUnidadOAE link; the OAE id comes first and the unit id
    ''' second. insert_oae writes this same link directly, without this check.
    ''' </summary>
    Private Shared Function com_OAEEnRel(ByVal idoae As Integer, ByVal idunidad As Integer, ByVal con As String) As Boolean
        Dim resultado As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT COUNT(*) FROM RelUnidadOAE WHERE IdUnidad=@unidad AND IdOAE=@oae"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@unidad", idunidad)
            cmd.Parameters.AddWithValue("@oae", idoae)
            cn.Open()
            resultado = cmd.ExecuteScalar
            cn.Close()
            If resultado = 0 Then
                Try
                    cmd.CommandText = "INSERT INTO RelUnidadOAE(IdUnidad,IdOAE) VALUES(@unidad,@oae)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@unidad", idunidad)
                    cmd.Parameters.AddWithValue("@oae", idoae)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    Return True
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Eje en Relación Unidad y OAE. Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            MsgBox("Error al Buscar OAE en Rel." + Chr(13) + Chr(10) + "Error: " + ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
    End Function

End Class
