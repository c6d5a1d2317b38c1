' Imports Excel data and keeps school reference tables filled in a database. importarConvPTU opens
' a workbook and reads each sheet named with a year, inserting its rows into AnnoPTU. The helpers
' clean text by removing line breaks, accents and punctuation. They then look up asignaturas,
' habilidades and OAH records and insert them when missing, linking them through relation tables.
' Every method shares the class-level connection cn and command cmd. Each resets the connection
' string, command text and parameters, opening and closing cn around each statement. Errors are
' shown with MsgBox and end as a 0 or False return instead of being thrown.
Imports Microsoft.Office.Interop
Imports System.Globalization
Imports System.Text
Partial Public Class CargaBase
    Private Shared r As System.Random

    'Función para importar curvas para aplicar la Prueba de Transición
    Public Shared Sub importarConvPTU(rutacn As String, rutaexcel As String, ensayo As Integer)
        'Abre la Aplicación Excel
        exapp = New Excel.Application
        'Abre el libro respectivo
        exapp.Workbooks.Open(rutaexcel)
        ' exapp is a new Excel instance, so its first workbook is the file just opened from
        ' rutaexcel.
        exbook = exapp.Workbooks(1)

        'Modifica la cadena de conexión acorde al archivo ingresado
        cn.ConnectionString = rutacn
        'Crea un comando a ejectuar acorde a la conexión establecida
        cmd.Connection = cn
        ' cmd is shared by every method here, so its text and parameters are set again before each
        ' statement below; this first assignment is replaced inside the loop.
        cmd.CommandText = "INSERT INTO AnnoPTU(IdEnsayo, Anno, PC, PS, P) VALUES (@ensayo, @año, @pc, @ps, @p)"
        ' Each worksheet holds one year's table. Rows 2 onward of columns A, B and C become PC, PS
        ' and P, and row 1 is not read.
        For Each sheet As Excel.Worksheet In exbook.Worksheets
            ' exsheet is the shared field that holds the current sheet; UsedRange below is read
            ' through it.
            exsheet = sheet
            ' cell covers the whole sheet, so addresses such as "A5" passed to cell.Range refer
            ' directly to worksheet cells.
            Dim cell As Excel.Range = exsheet.Cells

            'Revisa si el nombre de la hoja viene efectivamente en año o no
            Try
                ' CInt throws on a name such as "Hoja1", and the catch skips that sheet. The
                ' converted value is discarded; the raw sheet name is what gets passed as @año.
                Dim testAnno As Integer = CInt(sheet.Name)
            Catch ex As Exception
                MsgBox("El nombre de la hoja debe ser un número (el año asociado a la tabla). La tabla " + sheet.Name + " no será ingresada.", MsgBoxStyle.Critical, "Error de formato")
                Continue For
            End Try

            'Revisa primero que el año no esté ingresado ya para este ensayo
            cmd.CommandText = "SELECT COUNT(*) FROM AnnoPTU WHERE IdEnsayo = @ensayo AND Anno = @año"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ensayo", ensayo)
            cmd.Parameters.AddWithValue("@año", sheet.Name)
            Try
                cn.Open()
                ' A count above zero means AnnoPTU already has rows for this IdEnsayo and year.
                ' The whole sheet is then skipped rather than merged, so importing the same file
                ' again adds nothing for years already loaded.
                If CInt(cmd.ExecuteScalar) > 0 Then
                    MsgBox("El año " + sheet.Name + " ya fue ingresado. La tabla " + sheet.Name + " no será ingresada.", MsgBoxStyle.Critical, "Tabla ingresada")
                    cn.Close()
                    Continue For
                Else
                    cn.Close()
                End If
            Catch ex As Exception
                ' A database failure here ends the whole import: Excel is shut down and the method
                ' returns. Sheets inserted earlier stay in the table, and later sheets are never
                ' read.
                MsgBox("Se produjo un error al importar los datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
                exapp.Quit()
                Funciones.cerrarExcel()
                Exit Sub
            End Try

            'Saca la cantidad de filas utilizadas en el archivo Excel
            Dim filas As Integer = exsheet.UsedRange.Rows.Count
            ' filas is the row count of the used range. Example: a sheet whose used range is
            ' A1:C11 gives filas = 11, so rows 2 through 11 produce ten inserts.
            For i = 2 To filas
                'Arma el comando corresondiente
                cmd.CommandText = "INSERT INTO AnnoPTU(IdEnsayo, Anno, PC, PS, P) VALUES (@ensayo, @año, @pc, @ps, @p)"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@ensayo", ensayo)
                cmd.Parameters.AddWithValue("@año", sheet.Name)
                ' Cell values are passed exactly as Excel returns them; for numeric cells that is
                ' a Double.
                cmd.Parameters.AddWithValue("@pc", cell.Range("A" + i.ToString).Value)
                cmd.Parameters.AddWithValue("@ps", cell.Range("B" + i.ToString).Value)
                cmd.Parameters.AddWithValue("@p", cell.Range("C" + i.ToString).Value)
                'Ejecuta el comando
                Try
                    ' Each row is inserted in its own open, execute and close cycle. A failure
                    ' part way through leaves the earlier rows of the sheet in AnnoPTU.
                    cn.Open()
                    cmd.ExecuteNonQuery()
                    cn.Close()
                Catch ex As Exception
                    MsgBox("Se produjo un error al importar los datos. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    exapp.Quit()
                    Funciones.cerrarExcel()
                    Exit Sub
                End Try
            Next
            ' Drops the reference to this sheet's cells before moving to the next sheet.
            cell = Nothing
        Next
        ' The same shutdown pair used on the error paths also runs after the last sheet.
        exapp.Quit()
        Funciones.cerrarExcel()
    End Sub

    'Retira los saltos de línea de un string
    Private Shared Function quitarSaltosLinea(texto As String, caracterReemplazar As String) As String
        ' LF and CR are each replaced on their own. A lone CR or LF gives one replacement, and a
        ' CR LF pair gives two.
        Return Replace(Replace(texto, vbLf, caracterReemplazar), vbCr, caracterReemplazar)
    End Function
    'Quita los acentos de un string normal
    Private Shared Function sinAcentos(ByVal stIn As String) As String
        ' FormD splits an accented letter into its base letter plus a combining mark, which the
        ' loop then drops. Example: "Educación" gives "Educacion", and "Español" gives "Espanol"
        ' because ñ splits into n and a tilde.
        Dim stFormD As String = stIn.Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder()

        For ich As Integer = 0 To stFormD.Length - 1
            Dim uc As UnicodeCategory = CharUnicodeInfo.GetUnicodeCategory(stFormD(ich))
            ' Only NonSpacingMark characters are removed. Letters, spaces and punctuation pass
            ' through unchanged.
            If uc <> UnicodeCategory.NonSpacingMark Then
                sb.Append(stFormD(ich))
            End If
        Next

        ' Recomposing to FormC turns any sequences that are still decomposed back into single
        ' characters.
        Return (sb.ToString().Normalize(NormalizationForm.FormC))
    End Function

    'Quita los símbolos de palabras separadas
    Private Shared Function sinSimbolos(palabra As String) As String
        ' Matches are on the text "y " anywhere in the string, not only as a separate word.
        ' Example: "Historia, Geografia y Ciencias" becomes "Historia Geografia Ciencias".
        palabra = Replace(palabra, ",", "")
        palabra = Replace(palabra, ".", "")
        palabra = Replace(palabra, "y ", "")
        Return palabra
    End Function
    ''' <summary>
    ''' Same as sinSimbolos but keeps "y ". ver_hab uses it because its SQL strips only commas and
    ''' periods from Nombre, so both sides of the LIKE are cleaned the same way.
    ''' </summary>
    Private Shared Function sinSimbolos2(palabra As String) As String
        palabra = Replace(palabra, ",", "")
        palabra = Replace(palabra, ".", "")
        Return palabra
    End Function

    'Verifica si una asignatura está en la base
    'Si existe devuelve el Id y si tiene que ser creada, la crea y devuelve el Id
    Public Shared Function ver_asig(asig_excel As String, con As String) As Integer
        ' res stays 0 on any failure, so a return of 0 means no asignatura was found or created.
        Dim res As Integer = 0
        Dim query, asig_limpio, operador, cond As String
        Dim i As Integer = 0
        query = ""
        Try
            ' asig_excel keeps its accents and is the text insert_asig stores. asig_limpio is used
            ' only for matching.
            asig_excel = quitarSaltosLinea(asig_excel, " ")
            asig_excel = asig_excel.Trim()
            asig_limpio = sinAcentos(asig_excel)
            asig_limpio = sinSimbolos(asig_limpio)
            ' Split drops the empty entries left by repeated spaces. A CRLF line break turns into
            ' two spaces, so "Lenguaje" CRLF "Oral" gives i = 2.
            Dim asig_palabras() As String = asig_limpio.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' i counts the non-empty words and chooses which query shape is built below.
            For Each palabra As String In asig_palabras
                i += 1
            Next
            ' Strips the five lowercase accented vowels from the Nombre column inside SQL, so
            ' stored names compare against the accent-free parameters.
            operador = "REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Nombre, 'á', 'a'), 'é','e'), 'í', 'i'), 'ó', 'o'), 'ú','u')"
            ' One word matches a name that starts with the cleaned or raw text, or equals the raw
            ' text. Example: "Matemática" gives @limpioIni = "Matematica%", which matches
            ' "Matemática I".
            If i = 1 Then
                query = operador + " LIKE @limpioIni OR " + operador + " LIKE @excelIni OR Nombre=@excel"
            ElseIf i = 2 Then
                ' AND binds tighter than OR, so this reads (word 0 AND word 1) OR exact name. Both
                ' words must appear somewhere in the name, in either order.
                query = operador + " LIKE @p0 AND " + operador + " LIKE @p1 OR Nombre=@excel"
            ElseIf i = 3 Then
                ' Any two of the three words must appear, as three AND pairs joined by OR, or the
                ' raw name must match exactly. Example: "Historia Geografia Ciencias" matches a
                ' name with "Historia" and "Ciencias" even without "Geografia".
                query = operador + " LIKE @p0 AND " + operador + " LIKE @p1 " _
                    + " OR " + operador + " LIKE @p0 " _
                    + " AND " + operador + " LIKE @p2 OR " + operador + " LIKE @p1 " _
                    + " AND " + operador + " LIKE @p2 OR Nombre=@excel"
            ElseIf i > 3 Then
                ' Four or more words use no partial matching; only the exact raw name or the exact
                ' cleaned name counts.
                query = "Nombre =@excel  OR " + operador + "= @limpio"
            End If
            ' query stays empty only when i is 0, that is when no word is left after cleaning, as
            ' with a blank cell or ".".
            If query <> "" Then
                Try
                    cn.ConnectionString = con
                    cmd.Connection = cn
                    ' Only the fixed operador text is joined into the SQL. Spreadsheet text
                    ' reaches the database only through parameters.
                    cmd.CommandText = "SELECT IdAsignatura FROM Asignaturas WHERE (" + query + ")"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@excel", asig_excel)
                    ' All four text parameters are added whatever the shape; each query refers to
                    ' only some of them.
                    cmd.Parameters.AddWithValue("@limpio", asig_limpio)
                    cmd.Parameters.AddWithValue("@excelIni", asig_excel + "%")
                    cmd.Parameters.AddWithValue("@limpioIni", asig_limpio + "%")
                    ' Math.Min caps k at the word count, so one or two words add only @p0 or @p0
                    ' and @p1. With more than three words, the first three are added but the query
                    ' uses none of them.
                    For k As Integer = 0 To Math.Min(asig_palabras.Length, 3) - 1
                        cmd.Parameters.AddWithValue("@p" + k.ToString, "%" + asig_palabras(k) + "%")
                    Next
                    cn.Open()
                    ' ExecuteScalar returns the first column of the first row, so among several
                    ' matching names the first row returned wins. With no rows it returns Nothing,
                    ' which becomes 0 in the Integer.
                    res = cmd.ExecuteScalar
                    cn.Close()
                    ' A 0 result sends the raw asig_excel to insert_asig, so the new row keeps the
                    ' spreadsheet's spelling with its accents.
                    If res <= 0 Then
                        'Si no existe, crearla y arrogar el último id creado
                        res = insert_asig(asig_excel, con)
                    End If
                    Return res
                Catch ex As Exception
                    MsgBox("Error Asignatura. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    ' res is returned as it stood when the error happened.
                    Return res
                End Try
            Else
                MsgBox("Error No se ha podido crear la consulta de comprobación de Asignatura. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                Return res
            End If
        Catch ex As Exception
            MsgBox("Error Asignatura. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            Return res
        End Try
    End Function

    'Verifica si el grado existe
    Private Shared Function ver_grado(grado_excel As Integer, con As String) As Boolean
        ' An empty result becomes 0, so True comes only from a positive IdGrado.
        Dim existe As Integer
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT IdGrado FROM Grados WHERE IdGrado = @grado"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@grado", grado_excel)
            cn.Open()
            existe = cmd.ExecuteScalar
            cn.Close()
            If existe > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox("Error de Consulta al Comprobar Asignatura." + Chr(13) + Chr(10) + "Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            ' A failure returns False, the same answer as a grado that does not exist.
            Return False
        End Try
    End Function

    'Inserta la nueva Asignatura y entrega su último Id creado
    Private Shared Function insert_asig(asig As String, con As String) As Integer
        Dim afec, id_asig As Integer
        afec = 0
        id_asig = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO Asignaturas(Nombre) VALUES (@asig)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", asig)
            cn.Open()
            afec = cmd.ExecuteNonQuery
            ' LastInsertedId is read before cn closes, and CInt converts it to Integer.
            id_asig = CInt(cmd.LastInsertedId)
            cn.Close()
            ' The new Id comes from the insert and is read back by that Id. When nothing is
            ' inserted, 0 is returned.
            If afec > 0 Then
                ' The read-back returns the same Id when the row exists. If it finds nothing,
                ' Nothing makes id_asig 0.
                cmd.CommandText = "SELECT IdAsignatura FROM Asignaturas WHERE IdAsignatura = @nuevo"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@nuevo", id_asig)
                Try
                    cn.Open()
                    id_asig = cmd.ExecuteScalar
                    cn.Close()
                    Return id_asig
                Catch ex As Exception
                    MsgBox("Se produjo un error al ingresar Asignatura. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                    ' If the read-back throws, id_asig still holds the value taken from
                    ' LastInsertedId.
                    Return id_asig
                End Try
            End If
            Return id_asig
        Catch ex As Exception
            MsgBox("Error al Ingresar Asignatura." + Chr(13) + Chr(10) + "Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return id_asig
        End Try
    End Function

    'Verifica la existencia de un Indicador de Evaluación
    Private Shared Function ver_ind(ind_excel As String, idoae As Integer, con As String) As Boolean
        ' True only when an indicador with exactly this trimmed name is linked to idoae through
        ' RelOAEIndicador. Unlike ver_asig and ver_hab, no accent or punctuation cleaning is
        ' applied.
        Dim id As Integer = 0
        Try
            Dim i As Integer = 0
            ind_excel = quitarSaltosLinea(ind_excel, " ")
            ind_excel = ind_excel.Trim()
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "SELECT I.IdIndicador FROM IndicadoresEvaluacion I,RelOAEIndicador R WHERE I.Nombre=@nombre AND R.IdOAE=@oae AND I.IdIndicador=R.IdIndicador"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", ind_excel)
            cmd.Parameters.AddWithValue("@oae", idoae)
            cn.Open()
            id = cmd.ExecuteScalar
            cn.Close()
            If id > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox("Error Indicador de Evaluación. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
    End Function

    'Verifica que la habilidad esté dentro de la base, sino la ingresa y entrega su Id
    Private Shared Function ver_hab(id_asig As Integer, hab_excel As String, grado As Integer,
                                    con As String) As Integer
        Dim res As Integer = 0
        Try
            Dim id_hab As Integer = 0
            Dim hab_limpio As String
            hab_excel = quitarSaltosLinea(hab_excel, " ")
            hab_excel = hab_excel.Trim()
            ' hab_limpio loses accents, commas and periods, matching what the SQL below does to
            ' Nombre.
            hab_limpio = sinAcentos(hab_excel)
            hab_limpio = sinSimbolos2(hab_limpio)
            Try
                cn.ConnectionString = con
                cmd.Connection = cn
                ' A substring LIKE: any habilidad whose cleaned name contains the cleaned text
                ' counts, and the first IdHabilidad returned is used. id_asig and grado play no
                ' part in the lookup; they matter only when a new habilidad is inserted. Example:
                ' "Comprensión lectora" gives "%Comprension lectora%".
                cmd.CommandText = "SELECT DISTINCT IdHabilidad FROM Habilidades WHERE REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Nombre, 'á', 'a'), 'é','e'), 'í', 'i'), 'ó', 'o'), 'ú','u'),',',''),'.','') LIKE @hab"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@hab", "%" + hab_limpio + "%")
                cn.Open()
                res = cmd.ExecuteScalar
                cn.Close()
                'No está en la base de datos aún
                If res = 0 Then
                    ' A new habilidad is stored under hab_excel, the trimmed text with its accents
                    ' and punctuation kept.
                    res = insert_hab(id_asig, hab_excel, grado, con)
                End If
            Catch ex As Exception
                MsgBox("Error Asignatura. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try
        Catch ex As Exception
            MsgBox("Error Asignatura. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        ' 0 means no habilidad was found and none was created.
        Return res
    End Function

    'Compara la existencia de OAH y entrega su id
    Private Shared Function comp_oah(oah_excel As String, oah_det_excel As String, idhab As Integer, idunidad As Integer,
                                     idrel As Integer,
                                     con As String) As Integer
        Dim res As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            ' A match needs the exact name, a RelHabsOAH link to idhab and the same IdRel.
            ' idunidad is only passed on to insert_oah.
            cmd.CommandText = "SELECT OAH.IdOAH FROM OAH, RelHabsOAH R WHERE OAH.IdOAH=R.IdOAH AND R.IdHabilidad=@hab AND OAH.Nombre=@nombre AND OAH.IdRel=@idrel"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", oah_excel)
            cmd.Parameters.AddWithValue("@hab", idhab)
            cmd.Parameters.AddWithValue("@idrel", idrel)
            cn.Open()
            res = cmd.ExecuteScalar
            cn.Close()
            ' No row, or a failed lookup that left res at 0, leads to creation.
            If res = 0 Then
                'No hay OAH, se crea
                res = insert_oah(oah_excel, oah_det_excel, idhab, idunidad, idrel, con)
            End If
        Catch ex As Exception
            MsgBox("Error Buscando OAH. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        Return res
    End Function

    'Inserta un OAH
    Private Shared Function insert_oah(nombre As String, detalle As String, idhab As Integer, idunidad As Integer,
                                       idrel As Integer,
                                       con As String) As Integer
        Dim afec As Integer = 0
        Dim oah_id As Integer = 0
        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO OAH(Nombre,Detalle,IdRel,Mineduc) VALUES(@nombre,@detalle,@idrel,@mineduc)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@nombre", nombre)
            cmd.Parameters.AddWithValue("@detalle", detalle)
            cmd.Parameters.AddWithValue("@idrel", idrel)
            ' Every OAH inserted here gets Mineduc set to "1".
            cmd.Parameters.AddWithValue("@mineduc", "1")
            cn.Open()
            afec = cmd.ExecuteNonQuery
            oah_id = CInt(cmd.LastInsertedId)
            cn.Close()
            If afec > 0 Then
                'Se debe buscar el OAH ingresado, asociarlo al Indicador por defecto
                'Insertarlo en la habilidad correspondiente y retornar la id del OAH ingresado
                Try
                    cmd.CommandText = "SELECT IdOAH FROM OAH WHERE IdOAH = @nuevo"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nuevo", oah_id)
                    cn.Open()
                    oah_id = cmd.ExecuteScalar
                    cn.Close()
                    ' The two link inserts run only after the read-back confirms the row. Each has
                    ' its own Try, so a failure in the first does not stop the second.
                    If oah_id > 0 Then
                        Try
                            'Ingresarlo primero valiéndose de que existe un Indicador por defecto con Id=1
                            cmd.CommandText = "INSERT INTO RelOAHIndicador(IdOAH,IdIndicador) VALUES(@oah,@ind)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@oah", oah_id)
                            cmd.Parameters.AddWithValue("@ind", "1")
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación OAH e Indicador defecto. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                        Try
                            ' comp_oah joins through RelHabsOAH. Without this link, a later
                            ' comp_oah call with the same name and habilidad will not find this
                            ' OAH and will insert another.
                            cmd.CommandText = "INSERT INTO RelHabsOAH(IdHabilidad,IdOAH) VALUES(@hab,@oah)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@hab", idhab)
                            cmd.Parameters.AddWithValue("@oah", oah_id)
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación Habilidad y OAH. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al buscar Max Id OAH. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try
            End If
        Catch ex As Exception
            MsgBox("Error al Ingresar OAH." + Chr(13) + Chr(10) + "Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        ' The new OAH Id is returned even if a link insert failed. It is 0 only when the OAH
        ' insert or the read-back fails.
        Return oah_id
    End Function


    'Inserta una habilidad
    Private Shared Function insert_hab(id_asig As Integer, hab As String, grado As Integer,
                                       con As String) As Integer
        Dim afec, hab_id, id_rel As Integer
        afec = 0
        hab_id = 0
        id_rel = 0

        Try
            cn.ConnectionString = con
            cmd.Connection = cn
            cmd.CommandText = "INSERT INTO Habilidades(Nombre) VALUES(@hab)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@hab", hab)
            cn.Open()
            afec = cmd.ExecuteNonQuery
            hab_id = CInt(cmd.LastInsertedId)
            cn.Close()
            If afec > 0 Then
                'Se debe buscar la Habilidad ingresada, inseretela en la relación con la asignatura y el grado (de existir)
                'Arrogar el último Id de la habilidad ingresada
                Try
                    cmd.CommandText = "SELECT IdHabilidad FROM Habilidades WHERE IdHabilidad = @nuevo"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@nuevo", hab_id)
                    cn.Open()
                    hab_id = cmd.ExecuteScalar
                    cn.Close()
                    ' grado is used as given; nothing in this method checks it against Grados.
                    cmd.CommandText = "SELECT IdRel FROM RelAsigGrad WHERE IdAsignatura=@id_asig AND IdGrado=@grado"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@id_asig", id_asig)
                    cmd.Parameters.AddWithValue("@grado", grado)
                    cn.Open()
                    ' No relation row yields 0 here, which triggers the creation step below.
                    id_rel = cmd.ExecuteScalar
                    cn.Close()
                    ' When no asignatura-grado link exists, one is created and its Id is taken from
                    ' the insert and read back.
                    If id_rel = 0 Then
                        'No existía relación, se crea y se saca su Id
                        Try
                            cmd.CommandText = "INSERT INTO RelAsigGrad(IdAsignatura,IdGrado) VALUES(@id_asig,@grado)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@id_asig", id_asig)
                            cmd.Parameters.AddWithValue("@grado", grado)
                            cn.Open()
                            afec = cmd.ExecuteNonQuery
                            id_rel = CInt(cmd.LastInsertedId)
                            cn.Close()
                            'Se saca la relación
                            cmd.CommandText = "SELECT IdRel FROM RelAsigGrad WHERE IdRel = @nuevo"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@nuevo", id_rel)
                            cn.Open()
                            id_rel = cmd.ExecuteScalar
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Relación Asignatura y Grado. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                    End If
                    ' If the relation could be neither found nor created, id_rel is 0 and the
                    ' habilidad is kept without a HabsEnRel link.
                    If id_rel > 0 Then
                        Try
                            'Ingresar habilidades ingresadas a la relacion asignatura-grado
                            cmd.CommandText = "INSERT INTO HabsEnRel(IdHabilidad ,IdRel) VALUES(@hab,@rel)"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@hab", hab_id)
                            cmd.Parameters.AddWithValue("@rel", id_rel)
                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        Catch ex As Exception
                            MsgBox("Se produjo un error al ingresar Habilidad en Relación al Grado y Asignatura. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                            cn.Close()
                        End Try
                    End If
                Catch ex As Exception
                    MsgBox("Se produjo un error al buscar la Relación Asignatura y Grado. Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
                    cn.Close()
                End Try
            End If
        Catch ex As Exception
            MsgBox("Error al Ingresar Habilidad." + Chr(13) + Chr(10) + "Error: " + ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try
        ' The habilidad Id is returned even when the relation steps failed. It is 0 when the
        ' insert fails or affects no row, or when the read-back returns nothing.
        Return hab_id
    End Function

End Class
