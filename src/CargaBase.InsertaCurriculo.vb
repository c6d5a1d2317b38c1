' Finds or creates curriculum records (grade-subject pairs, axes, areas, units, OAE, OAH and
' indicators) and writes the link rows that tie each new record to its parent. Every method works
' through the shared cn connection and cmd command: it sets CommandText, clears and refills
' Parameters, opens cn for one statement and closes it again, in each Catch as well. The comp_
' methods search by name and call the matching insert_ method only when the search yields 0. The
' insert_ methods take the new key from LastInsertedId, read it back with a SELECT and then add
' link rows. The keys returned (idrel, ideje, idarea, idunidad, idoae, idhab) are what the other
' methods take as parameters, and errors end in a MsgBox and a 0 or False result rather than an
' exception.
Imports MySql.Data.MySqlClient

Partial Public Class CargaBase

#Region "Ingresar Registro"
    ''' <summary>
    ''' Inserts an indicator with Mineduc 1 and links it to idoae in RelOAEIndicador. It returns
    ''' True only when the insert, the read-back and the link all succeed, and False after any
    ''' failure. A failure after the first insert leaves the indicator row in place without a link.
    ''' It never sets cn.ConnectionString or cmd.Connection, so it relies on an earlier call having
    ''' pointed them at the database.
    ''' </summary>
    Private Shared Function insert_indicador(ByVal idoae As Integer, _
                          ByVal nombre_excel As String, _
                          ByVal desc_excel As String, _
                          ByVal con As String) As Boolean
        Dim regsIndicador As Integer = 0
        Dim IdIndicador As Integer = 0
        Try
            cmd.CommandText = "INSERT INTO IndicadoresEvaluacion(Nombre, Detalle,Mineduc) VALUES(@nombre,@detalle,@mineduc)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre_excel)
            cmd.Parameters.AddWithValue("@detalle", desc_excel)
            cmd.Parameters.AddWithValue("@mineduc", "1")
            ' The connection is opened for this one statement and closed right after, because the
            ' next method opens the same shared cn and Open on an already open connection throws.
            cn.Open()
            regsIndicador = cmd.ExecuteNonQuery()
            ' LastInsertedId is the auto-increment key generated by this insert; CInt throws
            ' OverflowException for a key above Integer.MaxValue, which lands in the Catch below
            ' and returns False.
            IdIndicador = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al ingresar Indicador " & nombre_excel & ControlChars.NewLine & _
                   ". Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            ' Closing here leaves the shared connection closed for later calls even though the
            ' statement failed.
            cn.Close()
            Return False
        End Try
        ' ExecuteNonQuery reports affected rows; 0 means nothing was inserted, so neither the
        ' read-back nor the link is attempted.
        If regsIndicador > 0 Then
            Try
                cmd.CommandText = "SELECT IdIndicador FROM IndicadoresEvaluacion WHERE IdIndicador = @nuevo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nuevo", IdIndicador)
                cn.Open()
                ' The id comes from the insert above; ExecuteScalar reads that row back.
                IdIndicador = cmd.ExecuteScalar()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al buscar Indicador ingresado. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Return False
            End Try
            ' A zero id means the read-back found nothing, so no link is written.
            If IdIndicador > 0 Then
                Try
                    cmd.CommandText = _
                                "INSERT INTO RelOAEIndicador(IdOAE,IdIndicador) VALUES (@oae,@ind)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@oae", idoae)
                    cmd.Parameters.AddWithValue("@ind", IdIndicador)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    ' True is returned only after the link row is written.
                    Return True
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Relación Indicador y Objetivo de Aprendizaje. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return False
                End Try
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Inserts an OAH with Mineduc 1, confirms the new key by reading it back and links it to skill
    ''' idhab in RelHabsOAH. It returns the new IdOAH only when all three steps succeed and 0
    ''' otherwise. Like insert_indicador, it uses cn and cmd as an earlier call configured them.
    ''' </summary>
    Private Shared Function insert_oah(ByVal idhab As Integer, _
                              ByVal nombre_excel As String, _
                              ByVal desc_excel As String, _
                              ByVal con As String) As Integer
        Dim regsOAH As Integer = 0
        Dim IdOAH As Integer = 0
        Try
            cmd.CommandText = "INSERT INTO OAH(Nombre, Detalle,Mineduc) VALUES(@nombre,@detalle,@mineduc)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre_excel)
            cmd.Parameters.AddWithValue("@detalle", desc_excel)
            cmd.Parameters.AddWithValue("@mineduc", "1")
            cn.Open()
            regsOAH = cmd.ExecuteNonQuery()
            ' The generated key is kept so the SELECT below can confirm the row and the link can
            ' use it.
            IdOAH = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al ingresar Objetivo de Aprendizaje " & nombre_excel & ControlChars.NewLine & _
                   ". Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return 0
        End Try
        If regsOAH > 0 Then
            Try
                cmd.CommandText = "SELECT IdOAH FROM OAH WHERE IdOAH = @nuevo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nuevo", IdOAH)
                cn.Open()
                ' If the SELECT finds no row, ExecuteScalar gives Nothing, which becomes 0 when
                ' assigned to this Integer.
                IdOAH = cmd.ExecuteScalar()
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al buscar Objetivo de Aprendizaje ingresado. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                Return 0
            End Try
            If IdOAH > 0 Then
                Try
                    cmd.CommandText = _
                                "INSERT INTO RelHabsOAH (IdHabilidad , IdOAH ) VALUES (@hab,@oah)"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@hab", idhab)
                    cmd.Parameters.AddWithValue("@oah", IdOAH)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                    ' A non-zero result therefore means both the OAH row and its skill link exist.
                    Return IdOAH
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Relación Habilidad y Objetivo de Aprendizaje. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    ' In this Integer function False converts to 0, the same value the other
                    ' failure paths return.
                    Return False
                End Try
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function
#End Region
#Region "Identificar Lugares"
    ''' <summary>
    ''' Returns the RelAsigGrad key for the grade-subject pair and creates the row when it is
    ''' missing. For example, grado 5 with asig 2 and no row: the SELECT yields 0, the INSERT adds
    ''' the pair, and the read-back returns its new key. A result of 0 means the pair could not be
    ''' found or created. It relies on cn and cmd already being configured.
    ''' </summary>
    Private Shared Function rel_asig_grado(ByVal asig As Integer, _
                            ByVal grado As Integer, _
                            ByVal con As String) As Integer
        Dim idrel As Integer = 0
        Try
            cmd.CommandText = "SELECT IdRel FROM RelAsigGrad WHERE IdGrado =@grado and IdAsignatura = @asig"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", asig)
            cmd.Parameters.AddWithValue("@grado", grado)
            cn.Open()
            ' An empty result arrives as Nothing and converts to 0, which is the signal to create
            ' the pair.
            idrel = cmd.ExecuteScalar()
            cn.Close()
            If idrel = 0 Then
                cmd.CommandText = "INSERT INTO RelAsigGrad (IdGrado,IdAsignatura) VALUES (@grado,@asig)"
                Try
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@grado", grado)
                    cmd.Parameters.AddWithValue("@asig", asig)
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    ' The key is taken before closing; if the read-back below throws, this value
                    ' is what the Catch returns.
                    idrel = CInt(cmd.LastInsertedId)
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear relacion Grado Asignatura." & ControlChars.NewLine & _
                           ". Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return idrel
                End Try
                ' The @grado and @asig parameters added below are not referenced by this query. The
                ' new IdRel comes from the insert and is read back.
                cmd.CommandText = "SELECT Idrel FROM RelAsigGrad WHERE Idrel = @nuevo"
                Try
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@grado", grado)
                    cmd.Parameters.AddWithValue("@asig", asig)
                    cmd.Parameters.AddWithValue("@nuevo", idrel)
                    cn.Open()
                    ' The confirmed key replaces the inserted one. A 0 here returns at once;
                    ' otherwise control falls through to the final Return.
                    idrel = cmd.ExecuteScalar()
                    cn.Close()
                    If idrel = 0 Then
                        Return idrel
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al crear relacion Grado Asignatura." & ControlChars.NewLine & _
                           ". Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return idrel
                End Try

            End If
        Catch ex As Exception
            ' This outer handler only sees failures of the first SELECT, because the insert and
            ' the read-back have their own handlers and returns.
            MsgBox("Se produjo un error al buscar Id Relación Curso y Asignatura." & ControlChars.NewLine & _
                   ". Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return idrel
        End Try
        Return idrel
    End Function
    ''' <summary>
    ''' Cleans the area name, looks it up in Areas by name alone and calls insert_area only when
    ''' nothing matches. An existing area is returned as found, and no RelEjesAreas link to ideje is
    ''' added for it. The search is not limited by axis or Mineduc, so an area of the same name is
    ''' reused whichever axis it was created under.
    ''' </summary>
    Private Shared Function comp_area(ByVal area_excel As String, ByVal ideje As Integer, ByVal con As String) As Integer
        Dim idarea As Integer = 0
        ' The name goes through quitarSaltosLinea with a space and then Trim before both the
        ' search and any insert, so "  Números  " is searched and stored as "Números".
        area_excel = quitarSaltosLinea(area_excel, " ") : area_excel = area_excel.Trim()
        Dim idRelEjeArea As Integer = 0
        ' LIKE with no added wildcards matches the whole value, but any % or _ in the cell text
        ' still acts as a pattern character.
        Dim nom_buscar As String = " Nombre like @nombre "
        Try
            ' Setting the connection string and binding cmd to cn here is what the methods that
            ' skip these lines depend on.
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT IdArea FROM Areas WHERE " & nom_buscar
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", area_excel)
            cn.Open()
            idarea = cmd.ExecuteScalar
            cn.Close()
            ' 0 means no area matched. insert_area shows its own errors and returns its own key,
            ' which becomes this method's result.
            If idarea = 0 Then
                idarea = insert_area(area_excel, ideje, con)
            End If
        Catch ex As Exception
            MsgBox("Error Buscando Área. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return idarea
        End Try
        Return idarea
    End Function
    ''' <summary>
    ''' Inserts an area with Mineduc 1, confirms its key by reading it back, and then links it to
    ''' ideje in RelEjesAreas. The result is 0 if the insert fails before its key is read, and the
    ''' area key otherwise, even when the link fails.
    ''' </summary>
    Private Shared Function insert_area(ByVal area As String, ByVal ideje As Integer, ByVal con As String) As Integer
        Dim regsAreas As Integer = 0
        Dim idarea As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO Areas(Nombre,Mineduc) VALUES(@area,@mineduc)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@area", area)
            cmd.Parameters.AddWithValue("@mineduc", "1")
            cn.Open()
            regsAreas = cmd.ExecuteNonQuery()
            ' If the read-back below throws, this LastInsertedId value is what its Catch returns.
            idarea = CInt(cmd.LastInsertedId)
            cn.Close()
            If regsAreas > 0 Then
                Try
                    cmd.CommandText = "SELECT IdArea FROM Areas WHERE IdArea = @nuevo"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nuevo", idarea)
                    cn.Open()
                    idarea = cmd.ExecuteScalar
                    cn.Close()
                    ' A 0 from the read-back means the row was not found, so no link is written
                    ' and 0 is returned.
                    If idarea > 0 Then
                        Try
                            cmd.CommandText = "INSERT INTO RelEjesAreas(IdEje ,IdArea) VALUES(@eje,@area)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@eje", ideje)
                            cmd.Parameters.AddWithValue("@area", idarea)
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Eje y Área. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                            ' The area key is returned even though the link failed, so the result
                            ' alone doesn't show whether the link exists.
                            Return idarea
                        End Try
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al buscar Max Id Área. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    Return idarea
                End Try
            End If
        Catch ex As Exception
            MsgBox("Error al Ingresar Área. " & ControlChars.NewLine & "Error: " & _
                   ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return idarea
        End Try
        Return idarea
    End Function
    ''' <summary>
    ''' Same find-or-create flow as comp_area, but the search only considers axes with Mineduc=1.
    ''' idrel is used only when a new axis is created. The Catch has no Return, so a failed search
    ''' reaches the final Return with 0.
    ''' </summary>
    Private Shared Function comp_eje(ByVal eje_excel As String, ByVal idrel As Integer, ByVal con As String) As Integer
        Dim ideje As Integer = 0
        eje_excel = quitarSaltosLinea(eje_excel, " ") : eje_excel = eje_excel.Trim()
        Dim nom_buscar As String = " Nombre like @nombre"
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT IdEje FROM Ejes WHERE Mineduc=1 and " & nom_buscar
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", eje_excel)
            cn.Open()
            ideje = cmd.ExecuteScalar
            cn.Close()
            If ideje = 0 Then
                ' insert_eje handles its own errors, so a failure there still reaches the final
                ' Return with whatever key it produced.
                ideje = insert_eje(eje_excel, idrel, con)
            End If
        Catch ex As Exception
            MsgBox("Error Buscando Eje. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return ideje
    End Function
    ''' <summary>
    ''' Inserts an axis with Mineduc 1, confirms its key and then tries three links: to idrel in
    ''' EjesEnRel, to area 1 in RelEjesAreas and to OAE 1 in RelEjesOAE. Each link has its own Try,
    ''' so one failing only shows a message and the others still run. The result is 0 if the insert
    ''' fails before LastInsertedId is read, the generated key if the read-back throws, and
    ''' otherwise the key that was read back.
    ''' </summary>
    Private Shared Function insert_eje(ByVal eje As String, ByVal idrel As Integer, ByVal con As String) As Integer
        Dim regsEjes As Integer = 0
        Dim ideje As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO Ejes(Nombre,Mineduc) VALUES(@eje,@mineduc)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", eje)
            cmd.Parameters.AddWithValue("@mineduc", "1")
            cn.Open()
            regsEjes = cmd.ExecuteNonQuery()
            ideje = CInt(cmd.LastInsertedId)
            cn.Close()
            If regsEjes > 0 Then
                Try
                    cmd.CommandText = "SELECT IdEje FROM Ejes WHERE IdEje = @nuevo"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nuevo", ideje)
                    cn.Open()
                    ideje = cmd.ExecuteScalar
                    cn.Close()
                    ' Links are written only for a key the SELECT found; a 0 skips all three.
                    If ideje > 0 Then
                        Try
                            cmd.CommandText = _
                        "INSERT INTO EjesEnRel(IdEje ,IdRel) VALUES(@eje,@rel)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@eje", ideje)
                            cmd.Parameters.AddWithValue("@rel", idrel)
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Eje en Relación al Grado y Asignatura. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                        ' This link and the next use fixed key 1 and run whether or not the
                        ' EjesEnRel link succeeded.
                        Try
                            cmd.CommandText = "INSERT INTO RelEjesAreas(IdEje ,IdArea) VALUES(@eje,@area)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@eje", ideje)
                            cmd.Parameters.AddWithValue("@area", 1) 'Área por defecto'
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Eje en Relación a Área por defecto. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                        Try
                            cmd.CommandText = "INSERT INTO RelEjesOAE(IdEje ,IdOAE) VALUES(@eje,@oae)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@eje", ideje)
                            cmd.Parameters.AddWithValue("@oae", 1) 'OAE por defecto'
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Eje en Relación a OAE por defecto. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al buscar Max Id Eje. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try
            End If
        Catch ex As Exception
            MsgBox("Error al Ingresar Eje." & ControlChars.NewLine & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return ideje
    End Function
    ''' <summary>
    ''' Returns the unit that matches idrel, number and cleaned name, and creates one through
    ''' insert_unidad when none does. semestre is not part of the search, so an existing unit with
    ''' another semester is returned unchanged, and the search does not filter on Activo.
    ''' </summary>
    Private Shared Function comp_unidad(ByVal idrel As Integer, ByVal num_unidad As Integer, _
                                        ByVal nombre_unidad As String, _
                                        ByVal semestre As Integer, _
                                        ByVal con As String) As Integer
        Dim idunidad As Integer = 0
        ' With num_unidad 3, an empty name becomes "Unidad 3". In Visual Basic a Nothing string
        ' also compares equal to "", so it gets the same default, which is then cleaned and
        ' searched like any other name.
        If nombre_unidad = "" Then : nombre_unidad = "Unidad " & num_unidad : End If
        nombre_unidad = quitarSaltosLinea(nombre_unidad, " ") : nombre_unidad = nombre_unidad.Trim()
        Dim tbl As String = ""
        Dim nom_buscar As String = " Nombre like @nombre "
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT IdUnidad FROM Unidades WHERE IdRel=@idrel AND Numero=@num AND " & nom_buscar
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cmd.Parameters.AddWithValue("@num", num_unidad)
            cmd.Parameters.AddWithValue("@nombre", nombre_unidad)
            ' Nothing from an empty result converts to 0, which is the condition for inserting.
            idunidad = cmd.ExecuteScalar()
            cn.Close()
            If idunidad = 0 Then
                idunidad = insert_unidad(nombre_unidad, num_unidad, idrel, semestre, con)
            End If
        Catch ex As Exception
            MsgBox("Error Buscando Eje. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return idunidad
    End Function
    ''' <summary>
    ''' Looks up a unit by idrel and number among rows with Activo=1 only and never inserts. It
    ''' returns 0 when nothing matches or the query fails. If several units match, ExecuteScalar
    ''' returns the first column of the first row.
    ''' </summary>
    Private Shared Function Busca_unidad(ByVal idrel As Integer, ByVal num_unidad As Integer, ByVal con As String) As Integer
        Dim idunidad As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT IdUnidad FROM Unidades WHERE IdRel=@idrel AND Numero=@num and Activo=1"
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cmd.Parameters.AddWithValue("@num", num_unidad)
            idunidad = cmd.ExecuteScalar()
            cn.Close()

        Catch ex As Exception
            MsgBox("Error Buscando Eje. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return idunidad
    End Function
    ''' <summary>
    ''' A new unit is always given default links to OAE 1, skill 1 and OAH 1. Each link is attempted
    ''' even if a previous one failed. The returned id is 0 only if the insert or the read-back
    ''' fails.
    ''' </summary>
    Private Shared Function insert_unidad(ByVal nombre As String, _
                                          ByVal numero As Integer, _
                                          ByVal idrel As Integer, _
                                          ByVal semestre As Integer, _
                                          ByVal con As String) As Integer
        Dim regsUnidades As Integer = 0
        Dim idunidad As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO Unidades(Nombre,Numero,Semestre,IdRel,Mineduc) VALUES(@nombre,@numero,@semestre,@idrel,@mineduc)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            cmd.Parameters.AddWithValue("@numero", numero)
            cmd.Parameters.AddWithValue("@semestre", semestre)
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cmd.Parameters.AddWithValue("@mineduc", "1")
            cn.Open()
            regsUnidades = cmd.ExecuteNonQuery()
            ' If the read-back below throws, this generated key is what the method returns, as its
            ' Catch does not reset it.
            idunidad = CInt(cmd.LastInsertedId)
            cn.Close()
            If regsUnidades > 0 Then
                Try
                    cmd.CommandText = "SELECT IdUnidad FROM Unidades WHERE IdUnidad = @nuevo"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nuevo", idunidad)
                    cn.Open()
                    idunidad = cmd.ExecuteScalar
                    cn.Close()
                    ' The three default links are tried only for a confirmed key. Each has its own
                    ' Try, so they are attempted independently.
                    If idunidad > 0 Then
                        Try
                            cmd.CommandText = "INSERT INTO RelUnidadOAE(IdUnidad ,IdOAE) VALUES(@idunidad,@idoae)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@idunidad", idunidad)
                            ' The default key is passed as the string "1", and the database
                            ' converts it to the column's type.
                            cmd.Parameters.AddWithValue("@idoae", "1") 'OAE por defecto'
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación Unidad y OAE. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                        Try
                            cmd.CommandText = "INSERT INTO RelUnidadHabs(IdUnidad ,IdHabilidad) VALUES(@idunidad,@idhab)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@idunidad", idunidad)
                            cmd.Parameters.AddWithValue("@idhab", "1") 'Habilidad por defecto'
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación Unidad y Habilidad. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                        Try
                            cmd.CommandText = "INSERT INTO RelUnidadOAH(IdUnidad ,IdOAH) VALUES(@idunidad,@idoah)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@idunidad", idunidad)
                            cmd.Parameters.AddWithValue("@idoah", "1") 'Objetivo de Aprendizaje por defecto'
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación Unidad y OAH. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al buscar Max Id Unidad. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try
            End If
        Catch ex As Exception
            MsgBox("Error al Ingresar Unidad." & ControlChars.NewLine & "Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return idunidad
    End Function
#End Region
#Region "Relaciones OAE"
    ''' <summary>
    ''' Looks for an OAE with this trimmed name that is already linked, through RelUnidadOAE, to
    ''' some unit of grade-subject IdRel, and calls insert_oae only when none is found. The same
    ''' name under another grade-subject therefore counts as new. idunidad, ideje and idarea are not
    ''' used by the search and go only to insert_oae, so an OAE that is found is not linked to
    ''' idunidad here.
    ''' </summary>
    Private Shared Function comp_oae(ByVal oae_excel As String, _
                        ByVal oae_det_excel As String, _
                        ByVal idunidad As Integer, _
                        ByVal ideje As Integer, _
                        ByVal idarea As Integer, _
                        ByVal IdRel As Integer, _
                        ByVal con As String) As Integer
        Dim idoae As Integer = 0
        Dim regsOAE As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            ' DISTINCT removes repeats from the joins, since one OAE can be linked to several
            ' units of the same IdRel; if different OAE share the name, ExecuteScalar yields the
            ' first one returned.
            cmd.CommandText = "SELECT distinct OAE.IdOAE FROM OAE inner join RelUnidadOAE R on OAE.IdOAE=R.IdOAE inner join Unidades U on U.IdUnidad=R.IdUnidad WHERE OAE.Nombre like @nombre AND U.IdRel=@IdRel"
            cmd.Parameters.Clear()
            ' Only Trim is applied here, not quitarSaltosLinea as in the other lookups; the
            ' trimmed name is also what insert_oae receives.
            cmd.Parameters.AddWithValue("@nombre", oae_excel.Trim)
            cmd.Parameters.AddWithValue("@IdRel", IdRel)
            cn.Open()
            idoae = cmd.ExecuteScalar
            cn.Close()
            ' 0 comes from a Nothing result, meaning no linked OAE with this name exists for the
            ' grade-subject.
            If idoae = 0 Then
                idoae = insert_oae(oae_excel.Trim, oae_det_excel, idunidad, ideje, idarea, con)
            End If
        Catch ex As Exception
            MsgBox("Error Buscando OAE. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return idoae
    End Function
#End Region
End Class
