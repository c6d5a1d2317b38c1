' Imports two kinds of curriculum sheets from an Excel workbook into MySQL through helper
' functions, and writes a coloured status message back into each row of the sheet. importarResumen
' reads unit rows from row 2. It resolves the unit, inserts OAAs, creates a summary and attaches
' knowledge entries to it. importarOAH reads rows from row 3 and chains skill, unit and OAH
' lookups and links before it inserts an indicator. Both methods first set the class-level Excel
' application, workbook, sheet, connection and command, advance the progress bar once per row, and
' finish by saving the workbook and quitting Excel.
Imports MySql.Data.MySqlClient
Imports Microsoft.Office.Interop

Partial Public Class CargaBase
    'Variables para abrir excel

    ''' <summary>
    ''' Carga los resúmenes desde un archivo Excel
    ''' </summary>
    ''' <param name="rutacn">Ruta de acceso a la base de datos</param>
    ''' <param name="rutaexcel">Ruta del archivos</param>
    ''' <param name="barracarga">Referencia a la barra de progreso</param>
    ''' <param name="idrel">Relación sobre la que se carga el Resumen</param>
    ''' <param name="asig">Asignatura para el Resumen</param>
    Public Shared Sub importarResumen(ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar, ByVal idrel As Integer, ByVal asig As Integer)

        Dim clase As Integer = 0

        'Asignamos una referencia de apertura a nuestro libro de Excel
        exapp = New Microsoft.Office.Interop.Excel.Application
        'Asignamos el libro con el que vamos a trabajar
        exapp.Workbooks.Open(rutaexcel)
        'Trabajamos sobre el libro abierto
        exbook = exapp.Workbooks(1)
        'Trabajamos sobre la hoja 1 del libro
        exsheet = exbook.Worksheets(1)

        ' The shared connection string and command binding are set before any row is read, so the
        ' helpers that run later in the loop find them ready; the helpers also receive rutacn
        ' directly.
        cn.ConnectionString = rutacn
        cmd.Connection = cn

        'Ajustamos la barra a la cantidad de filas de la hoja.
        barracarga.Maximum = exsheet.UsedRange.Rows.Count - 1
        barracarga.Value = 0

        Dim unidad As String
        Dim NroClase As String
        Dim Objativo As String
        Dim Resumen As String
        Dim Conocimiento As String
        Dim Conocimiento_previo As String
        Dim Oaa As String
        Dim Minutos As String
        ' unidad2, idres and conocimientonext keep their values from one iteration to the next.
        ' This is what lets a row with a blank unit cell continue the unit and summary of the row
        ' above it.
        Dim unidad2 As Integer
        Dim Nrounidad As Integer
        Dim idres As Integer = 0
        Dim conocimientonext As Boolean = False

        Dim errores As Integer = 0
        Dim ingresado As Integer = 0
        Dim existe As Integer = 0

        Dim letra_unidad As String = "A"
        Dim letra_NroClase As String = "B"
        Dim letra_Objativo As String = "C"
        Dim letra_Resumen As String = "D"
        Dim letra_Conocimiento As String = "E"
        Dim letra_Conocimiento_previo As String = "F"
        Dim letra_Oaa As String = "G"
        Dim letra_Minutos As String = "H"
        Dim letra_estado As String = "I"
        Dim letra_estado_oaa As String = "J"
        Dim letra_estado_resumen As String = "K"
        Dim letra_estado_conocimiento As String = "L"
        Dim letra_estado_conocimiento_previo As String = "M"

        'Recorremos todas las filas de la hoja
        Dim mijoin As Microsoft.Office.Interop.Excel.Range = exsheet.Cells
        ' One Try covers the whole loop, so an exception stops processing at the failing row and
        ' shows the message. Earlier rows keep the statuses already written, and the workbook is
        ' still saved below.
        Try

            Dim iLastRow As Integer = exsheet.UsedRange.Rows.Count
            For i = 2 To iLastRow

                ' CInt turns an empty cell into 0, so unidad holds the string "0" for a blank unit
                ' cell; that is the marker for a continuation row. Text that is not numeric throws
                ' and ends the loop through the Catch.
                unidad = CInt(mijoin.Range(letra_unidad & i.ToString).Value)
                NroClase = CInt(mijoin.Range(letra_NroClase & i.ToString).Value)
                ' An empty cell gives Nothing, and VB string comparison treats Nothing as equal to
                ' "", so the blank checks below also catch empty cells.
                Objativo = mijoin.Range(letra_Objativo & i.ToString).Value
                Resumen = mijoin.Range(letra_Resumen & i.ToString).Value
                Conocimiento = mijoin.Range(letra_Conocimiento & i.ToString).Value
                Conocimiento_previo = mijoin.Range(letra_Conocimiento_previo & i.ToString).Value
                Oaa = mijoin.Range(letra_Oaa & i.ToString).Value
                Minutos = mijoin.Range(letra_Minutos & i.ToString).Value

                barracarga.Value += 1

                If (Conocimiento = "" And unidad <> "0") Then
                    Conocimiento = "  "
                End If
                If (Objativo = "" And unidad <> "0") Then
                    Objativo = "  "
                End If

                ' A new unit resets idres and conocimientonext, so the next block creates a fresh
                ' summary. For example, if row 2 has unit 3 and rows 3 and 4 leave column A blank,
                ' row 2 creates the summary and rows 3 and 4 add their knowledge entries to the
                ' same idres.
                If (unidad <> "0") Then
                    Nrounidad = CInt(unidad)
                    unidad2 = Busca_unidad(idrel, Nrounidad, rutacn)
                    conocimientonext = False
                    idres = 0
                End If

                ' The row is processed when a unit id is held or when any field is blank. The
                ' final Else applies only when no unit id is held and every field is filled.
                If (unidad2 > 0 Or Objativo = "" Or Resumen = "" Or Conocimiento = "" Or Conocimiento_previo = "" Or Oaa = "" Or Minutos = "") Then

                    ' unidad2 starts at 0, so continuation rows that come before any resolved unit
                    ' fall to the "No existe La Unidad." branch.
                    If (unidad2 > 0) Then
                        'ingresamos OAAs
                        If (Oaa <> "") Then
                            ' An OAA is inserted only when ver_OAA reports that it is not already
                            ' stored for this relation and unit. ColorIndex 4, 3 and 6 are green,
                            ' red and yellow in Excel's default palette, and the same colours are
                            ' used for success, failure and already-present throughout.
                            If (ver_OAA(Oaa, idrel, unidad2, rutacn) = False) Then
                                If (insert_OAA(unidad2, Oaa, idrel, Minutos, rutacn) = True) Then
                                    mijoin.Range(letra_estado_oaa & i.ToString, letra_estado_oaa & i.ToString).Interior.ColorIndex = 4
                                    mijoin.Range(letra_estado_oaa & i.ToString, letra_estado_oaa & i.ToString).Value = "OAA Ingresado Correctamente."
                                    ingresado += 1
                                Else
                                    mijoin.Range(letra_estado_oaa & i.ToString, letra_estado_oaa & i.ToString).Interior.ColorIndex = 3
                                    mijoin.Range(letra_estado_oaa & i.ToString, letra_estado_oaa & i.ToString).Value = "No se ha podido ingresar el OAA."
                                    errores += 1
                                End If
                            Else
                                mijoin.Range(letra_estado_oaa & i.ToString, letra_estado_oaa & i.ToString).Interior.ColorIndex = 6
                                mijoin.Range(letra_estado_oaa & i.ToString, letra_estado_oaa & i.ToString).Value = "El OAA ya existe"
                                existe += 1
                            End If
                        Else
                            mijoin.Range(letra_estado_oaa & i.ToString, letra_estado_oaa & i.ToString).Interior.ColorIndex = 6
                            mijoin.Range(letra_estado_oaa & i.ToString, letra_estado_oaa & i.ToString).Value = "Sin datos de OAA"

                        End If
                        ' Continuation rows get through on conocimientonext alone, which is only
                        ' True after a summary was created successfully in the current unit.
                        If (Conocimiento <> "" Or Objativo <> "") Or (conocimientonext = True) Then

                            'ingresamos resumen 

                            If conocimientonext = False Then
                                ' A positive return from Insert_Resumen is taken as the new
                                ' summary's id. That id is kept in idres for the knowledge inserts
                                ' of this row and of the continuation rows that follow.
                                idres = Insert_Resumen(idrel, unidad2, Objativo, Conocimiento, rutacn)
                                If idres > 0 Then
                                    conocimientonext = True
                                    ' Any failure while updating the unit hours is swallowed, so
                                    ' it neither stops the import nor changes the summary's status
                                    ' cell. NroClase is passed as the string form of column B.
                                    Try
                                        Call actualizarHorasUnidad(rutacn, unidad2, NroClase)
                                    Catch h As Exception

                                    End Try


                                    mijoin.Range(letra_estado_resumen & i.ToString, letra_estado_resumen & i.ToString).Interior.ColorIndex = 4
                                    mijoin.Range(letra_estado_resumen & i.ToString, letra_estado_resumen & i.ToString).Value = "Resumen creado correctamente"
                                    ingresado += 1
                                Else
                                    conocimientonext = False
                                    mijoin.Range(letra_estado_resumen & i.ToString, letra_estado_resumen & i.ToString).Interior.ColorIndex = 3
                                    mijoin.Range(letra_estado_resumen & i.ToString, letra_estado_resumen & i.ToString).Value = "Error creando resumen"
                                    errores += 1
                                End If
                            End If
                            ' Knowledge entries are attached only while a summary id is held,
                            ' whether it was created on this row or on the unit row above.
                            If idres <> 0 Then
                                'ingresamos conocimiento previo
                                If Resumen <> "" Then
                                    ' Column D text is stored under the kind "Previos" and
                                    ' reported in column M. Column F text below is stored with an
                                    ' empty kind and reported in column L.
                                    If insert_Conocimiento("Previos", idres, Resumen, rutacn) = True Then
                                        mijoin.Range(letra_estado_conocimiento_previo & i.ToString, letra_estado_conocimiento_previo & i.ToString).Interior.ColorIndex = 4
                                        mijoin.Range(letra_estado_conocimiento_previo & i.ToString, letra_estado_conocimiento_previo & i.ToString).Value = "conocimiento previo Ingresado Correctamente"
                                        ingresado += 1
                                    Else
                                        mijoin.Range(letra_estado_conocimiento_previo & i.ToString, letra_estado_conocimiento_previo & i.ToString).Interior.ColorIndex = 3
                                        mijoin.Range(letra_estado_conocimiento_previo & i.ToString, letra_estado_conocimiento_previo & i.ToString).Value = "Error al agregar conocimiento previo"
                                        errores += 1
                                    End If
                                End If
                                'ingresamos conocimiento 
                                If Conocimiento_previo <> "" Then
                                    If insert_Conocimiento("", idres, Conocimiento_previo, rutacn) = True Then
                                        mijoin.Range(letra_estado_conocimiento & i.ToString, letra_estado_conocimiento & i.ToString).Interior.ColorIndex = 4
                                        mijoin.Range(letra_estado_conocimiento & i.ToString, letra_estado_conocimiento & i.ToString).Value = "conocimiento Ingresado Correctamente"
                                        ingresado += 1
                                    Else
                                        mijoin.Range(letra_estado_conocimiento & i.ToString, letra_estado_conocimiento & i.ToString).Interior.ColorIndex = 3
                                        mijoin.Range(letra_estado_conocimiento & i.ToString, letra_estado_conocimiento & i.ToString).Value = "Error al agregar conocimiento"
                                        errores += 1
                                    End If
                                End If
                            End If
                        Else
                            mijoin.Range(letra_estado_resumen & i.ToString, letra_estado_resumen & i.ToString).Interior.ColorIndex = 3
                            mijoin.Range(letra_estado_resumen & i.ToString, letra_estado_resumen & i.ToString).Value = "No hay datos para crear Resumen"
                            errores += 1
                        End If
                    Else
                        ' Busca_unidad gave no positive id for the number in column A, or no unit
                        ' row has been seen yet.
                        mijoin.Range(letra_estado & i.ToString, letra_estado & i.ToString).Interior.ColorIndex = 3
                        mijoin.Range(letra_estado & i.ToString, letra_estado & i.ToString).Value = "No existe La Unidad."
                        errores += 1
                    End If
                Else
                    mijoin.Range(letra_estado & i.ToString, letra_estado & i.ToString).Interior.ColorIndex = 3
                    mijoin.Range(letra_estado & i.ToString, letra_estado & i.ToString).Value = "No hay Datos."
                    errores += 1

                End If
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        ' Saving happens even after a caught exception, so the status columns written so far are
        ' kept in the file before Excel is closed.
        mijoin = Nothing
        exbook.Save()
        exapp.Quit()
        Funciones.cerrarExcel()
    End Sub

    ''' <summary>
    ''' Imports skill objectives from columns A to F (unit number, skill, OAA, OAH, indicator, link)
    ''' starting at row 3. A single status per row goes to column G.
    ''' </summary>
    Public Shared Sub importarOAH(ByVal idrel As Integer, ByVal rutacn As String, ByVal rutaexcel As String, ByVal barracarga As ProgressBar)

        Dim clase As Integer = 0

        'Asignamos una referencia de apertura a nuestro libro de Excel
        exapp = New Microsoft.Office.Interop.Excel.Application
        'Asignamos el libro con el que vamos a trabajar
        exapp.Workbooks.Open(rutaexcel)
        'Trabajamos sobre el libro abierto
        exbook = exapp.Workbooks(1)
        'Trabajamos sobre la hoja 1 del libro
        exsheet = exbook.Worksheets(1)

        cn.ConnectionString = rutacn
        cmd.Connection = cn

        'Ajustamos la barra a la cantidad de filas de la hoja.
        barracarga.Maximum = exsheet.UsedRange.Rows.Count - 1
        barracarga.Value = 0

        Dim nrounidad As Integer
        Dim nrohabilidad As Integer
        Dim nrooah As Integer
        Dim UnidadActual As Integer
        Dim Habilidad As String
        Dim Oaa As String
        Dim Oah As String
        Dim indicador As String
        Dim enlace As String
        Dim errores As Integer = 0
        Dim ingresado As Integer = 0
        Dim existe As Integer = 0

        'Recorremos todas las filas
        Dim mijoin As Microsoft.Office.Interop.Excel.Range = exsheet.Cells
        Try

            Dim iLastRow As Integer = exsheet.UsedRange.Rows.Count
            For i = 3 To iLastRow
                ' nrooah is reset on every row. The value 1 is used below as a flag for a row
                ' without an objective.
                nrooah = 0

                ' UnidadActual is an Integer, so a blank cell converts to 0, while text that is
                ' not numeric throws and ends the loop.
                UnidadActual = mijoin.Range("A" & i.ToString).Value
                Habilidad = mijoin.Range("B" & i.ToString).Value
                Oaa = mijoin.Range("C" & i.ToString).Value
                Oah = mijoin.Range("D" & i.ToString).Value
                indicador = mijoin.Range("E" & i.ToString).Value
                enlace = mijoin.Range("F" & i.ToString).Value

                barracarga.Value += 1
                If Oaa = "" Then
                    Oaa = "Sin Objetivo Aprendizaje Habilidad"
                    Oah = "Sin Objetivo"
                    nrooah = 1
                End If
                ' The other cells are tested only after the placeholders are applied. In practice
                ' a blank skill or a blank OAH alongside a filled OAA is what sends a row here.
                If UnidadActual.ToString = "" Or Habilidad = "" Or Oaa = "" Or Oah = "" Then
                    mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 3
                    mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "Tiene Campos Vacíos."
                    errores += 1
                Else
                    'buscamos el numero de la habilidad en la relación grado asignatura.
                    nrohabilidad = comp_hab(Habilidad, idrel, rutacn)

                    ' Each step below must succeed before the next one runs: skill found, skill
                    ' linked to the relation, unit found, skill linked to the unit, OAH resolved,
                    ' OAH linked to the unit, then OAH linked to the skill. The first failure
                    ' writes its own message to column G, and the later steps are not attempted
                    ' for that row.
                    If nrohabilidad > 0 Then
                        'se encontró una habilidad existente, comprobamos la relacion con el grado asignatura
                        'ingresando en relacion la Habilidad si existe la asignatura en relacion
                        If com_HabsEnRel(idrel, nrohabilidad, rutacn) = True Then
                            ' buscar_unidad maps the unit number from column A to a unit id within
                            ' this relation; only a positive id counts as found.
                            nrounidad = buscar_unidad(idrel, UnidadActual, rutacn)
                            If nrounidad > 0 Then
                                'actualizamos la tabla ha_uni
                                If com_HabsEnRelUnidad(nrohabilidad, nrounidad, rutacn) = True Then
                                    'buscamos la oah
                                    If nrooah = 0 Then
                                        ' The lookup runs only when the row did not take the
                                        ' placeholder id 1 above.
                                        nrooah = comp_oah(Oaa, Oah, nrohabilidad, nrounidad, idrel, rutacn)
                                    End If
                                    If nrooah > 0 Then
                                        'actualizamos la tabla oa_uni
                                        If com_OAHUnidad(nrooah, nrounidad, rutacn) = True Then
                                            'actualizamos la Tabla oa_hab
                                            If com_OAHEnRel(nrooah, nrohabilidad, rutacn) = True Then
                                                'mandamos a ingresar el indicador
                                                If indicador <> "" Then
                                                    ' The indicator is inserted only if ver_ind_oah
                                                    ' reports that it does not already exist for this
                                                    ' OAH; an existing indicator is marked yellow and
                                                    ' counted in existe.
                                                    If ver_ind_oah(indicador, nrooah, rutacn) = False Then
                                                        'no existe el indicador

                                                        If insert_indicador_oah(nrooah, indicador, enlace, rutacn) = True Then
                                                            mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 4
                                                            mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "Ingresado Correctamente."
                                                            ingresado += 1
                                                        Else
                                                            mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 3
                                                            mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "No se ha podido ingresar el Indicador."
                                                            errores += 1
                                                        End If
                                                    Else
                                                        mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 6
                                                        mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "El Indicador ya existe."
                                                        existe += 1
                                                    End If
                                                Else
                                                    ' With no indicator given, a row whose links all
                                                    ' succeeded is still reported as entered correctly.
                                                    mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 4
                                                    mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "Ingresado Correctamente."
                                                    ingresado += 1
                                                End If
                                            Else
                                                ' Link failures for the OAH are marked yellow and
                                                ' counted in existe rather than in errores.
                                                mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 6
                                                mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "Error comprobando Objetivo de Aprendizaje en relación a Habilidad."
                                                existe += 1
                                            End If
                                        Else
                                            mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 6
                                            mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "Error comprobando Objetivo de Aprendizaje en relación a Unidad."
                                            existe += 1
                                        End If
                                    Else
                                        mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 6
                                        mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "Error comprobando Objetivo de Aprendizaje."
                                        existe += 1
                                    End If
                                Else
                                    mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 3
                                    mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "No se ha podido encontrar la relación entre unidad y habilidad."
                                    errores += 1
                                End If
                            Else
                                mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 3
                                mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "No se ha podido encontrar la unidad."
                                errores += 1
                            End If
                        Else
                            mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 3
                            mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "No se ha podido comprobar o ingresar Habilidades en Relación (Grado y Asignatura)."
                            errores += 1
                        End If
                    Else
                        mijoin.Range("G" & i.ToString, "G" & i.ToString).Interior.ColorIndex = 3
                        mijoin.Range("G" & i.ToString, "G" & i.ToString).Value = "No se ha podido comprobar o ingresar la Habilidad."
                        errores += 1
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception ends the loop at the current row; the rows already marked keep their
            ' statuses and are saved below.
            MsgBox(ex.ToString)
        End Try
        ' The Cells range reference is dropped before the workbook is saved, Excel is quit and
        ' Funciones.cerrarExcel is called, the same closing order used in importarResumen.
        mijoin = Nothing
        exbook.Save()
        exapp.Quit()
        Funciones.cerrarExcel()
    End Sub
End Class
