' Loads a technical-professional curriculum workbook into a MySQL database through the ConexionDB
' helpers, and writes a result for each row back into the same workbook. It first registers each
' missing code from the generic-objectives sheet. It then walks the module detail sheet row by
' row, creating in order the module, its mention and specialty objectives, the expected learning
' and the evaluation criterion, each only when the matching validate call reports it absent. Ids
' pass down this chain: the module id feeds the objective and learning calls, and the learning id
' feeds the criterion calls. The remaining sheets act as lookup tables for values the detail rows
' lack, and column H of each detail row is colored and labeled with the outcome before the
' workbook is saved.
Imports MySql.Data.MySqlClient
Imports Excel = Microsoft.Office.Interop.Excel
Partial Public Class CargaBase

#Region "Nuevo Formato"


    ''' <summary>
    ''' rutacn is assigned to the class connection and is also passed to every ConexionDB call.
    ''' IDTP_Esp and IDTP_Men scope module lookups and inserts. The workbook is opened through the
    ''' class-level exapp and exbook, which the closing steps save and quit.
    ''' </summary>
    Public Shared Sub importarTecnicoProfecional(rutacn As String, rutaexcel As String, barracarga As ProgressBar, IDTP_Men As Integer, IDTP_Esp As Integer)
        Dim IDOA As Integer = 0
        exapp = New Excel.Application
        exapp.Workbooks.Open(rutaexcel)

        ' Item(1) is the workbook just opened, because the Excel Application was created one line
        ' earlier and holds no other workbook.
        exbook = exapp.Workbooks.Item(1)
        ' Looking up a worksheet by a name that is absent throws. This happens before the Try, so
        ' the save and quit steps at the end are not reached.
        Dim exsheetOAGen As Excel.Worksheet = exbook.Worksheets("OA genericos")
        Dim exsheetOAespec As Excel.Worksheet = exbook.Worksheets("OA especialidad")
        Dim exsheetOAmencion As Excel.Worksheet = exbook.Worksheets("OA mención")
        Dim exsheetModulos As Excel.Worksheet = exbook.Worksheets("Resúmen módulos")
        Dim exsheetModulosDetal As Excel.Worksheet = exbook.Worksheets("Detalle Modulos")
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' Maximum leaves out one header row. For example, 102 used rows gives a maximum of 101.
        barracarga.Maximum = exsheetModulosDetal.UsedRange.Rows.Count - 1
        barracarga.Value = 0

        Dim ModuloNom As String 'nombre del modulo
        Dim OaTPgencod As String
        Dim OaTPgennom As String

        Dim OaTPespecializadacod As String

        Dim OaTPMenciondcod As String

        Dim AprendEspCod As String ' Codigo aprendizaje esperado
        Dim AprendEspNom As String ' Nombre aprendizaje esperado
        Dim CriteriosEvalNom As String ' Nombre criterio de evaluación
        Dim CriteriosEvalCod As String

        Dim TotErrores As Integer = 0
        Dim TotYaExiste As Integer = 0
        Dim TotIngresados As Integer = 0

        ' Column H receives the status text and fill color for each detail row.
        Dim ColNom As String = "H"

        Dim ColOACodigoGen As String = "A"
        Dim ColOANombreGen As String = "B"

        Dim ColOACodigoEspec As String = "B"
        Dim ColOANombreEspec As String = "C"

        Dim ColOACodigoMen As String = "D"

        ' These are the column letters for Detalle Modulos. The variables read through them do not
        ' follow the constant names: the mention code comes from C, the specialty code from B, the
        ' expected-learning code and name from D and E, and the criterion name and code from F and
        ' G.
        Dim ColModuloNom As String = "A"
        Dim ColOACodigoTP As String = "B"
        Dim ColOANombreTP As String = "C"
        Dim ColOACodigoTPEsp As String = "D"
        Dim ColOACodNPTE As String = "E"
        Dim ColAprendizajeNom As String = "F"
        Dim ColCriterioNom As String = "G"

        Dim CodModulo As Integer = 0

        ' Generic objectives are registered with module 0 and type 1, so they are tied to no
        ' module, and row 1 is a header. The loop treats the used-row count as the last row
        ' number, which holds only when the used range starts at row 1.
        Dim rng As Excel.Range = exsheetOAGen.Cells
        Dim nume As Integer = exsheetOAGen.UsedRange.Rows.Count

        For x As Integer = 2 To nume

            OaTPgencod = rng.Range(ColOACodigoGen & x.ToString).Value
            OaTPgennom = rng.Range(ColOANombreGen & x.ToString).Value
            Dim ExisteOATP As Integer = 0
            ' A result below 1 means the code is absent for that module and type. The insert
            ' passes the code trimmed but the name as read.
            ExisteOATP = ConexionDB.ValidarOATP(rutacn, OaTPgencod.Trim, 0, 1)

            If ExisteOATP < 1 Then
                ConexionDB.InsertaOATP(rutacn, OaTPgencod.Trim, OaTPgennom, 0, 1)

            End If
        Next


        rng = Nothing

        rng = exsheetModulosDetal.Cells
        Try

            nume = exsheetModulosDetal.UsedRange.Rows.Count

            ' Detail rows start at 3, which leaves two header rows. Any Continue For below
            ' abandons the rest of the row, but records already inserted for that row, such as a
            ' new module, stay in the database.
            For x As Integer = 3 To nume
                barracarga.Refresh()
                ModuloNom = rng.Range(ColModuloNom & x.ToString).Value
                OaTPMenciondcod = rng.Range(ColOANombreTP & x.ToString).Value
                OaTPespecializadacod = rng.Range(ColOACodigoTP & x.ToString).Value

                AprendEspCod = rng.Range(ColOACodigoTPEsp & x.ToString).Value
                AprendEspNom = rng.Range(ColOACodNPTE & x.ToString).Value
                CriteriosEvalNom = rng.Range(ColAprendizajeNom & x.ToString).Value
                CriteriosEvalCod = rng.Range(ColCriterioNom & x.ToString).Value

                ' An empty cell reads as Nothing, and a blank string is handled the same way at
                ' the next check. Both are marked red (ColorIndex 3) and counted as errors.
                If ModuloNom = Nothing Then
                    rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                    rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No hay datos para Agregar"

                    TotErrores += 1
                Else
                    If ModuloNom.Trim = "" Then
                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No hay datos para Agregar"

                        TotErrores += 1
                    Else

                        ' Returns the module id for this name within the given specialty and
                        ' mention. A value below 1 means the module must be built from the summary
                        ' sheet.
                        CodModulo = ConexionDB.ValidaModulo(rutacn, ModuloNom.Trim, IDTP_Esp, IDTP_Men)

                        If CodModulo < 1 Then

                            Dim ModuloNumAnt As Integer = 0
                            Dim ModuloIDOA As Integer = 0
                            Dim rowModuloA As Integer = 1
                            Dim totrowModuloA = exsheetModulos.UsedRange.Rows.Count
                            rowModuloA = 2
                            ' Searches Resúmen módulos from row 2, matching column B against the
                            ' trimmed name, case-sensitively. Column D gives the module number and
                            ' column C the last InsertaModulo argument. Example: a row named Redes
                            ' found at row 7 with D=3 and C=12 leads to InsertaModulo(rutacn,
                            ' "Redes", 3, IDTP_Esp, IDTP_Men, 12).
                            While rowModuloA <= totrowModuloA
                                Dim ModuloExcel As String = exsheetModulos.Cells.Range("B" & rowModuloA.ToString).Value
                                If String.Compare(ModuloNom.Trim, ModuloExcel.Trim) = 0 Then
                                    ' CInt of a non-numeric cell throws. Only the outer Catch
                                    ' handles it, which ends the whole run.
                                    ModuloNumAnt = CInt(CStr(exsheetModulos.Cells.Range("D" & rowModuloA.ToString).Value))
                                    ModuloIDOA = CInt(CStr(exsheetModulos.Cells.Range("C" & rowModuloA.ToString).Value))

                                    Exit While
                                End If

                                rowModuloA += 1
                            End While
                            ' Zero means either no summary row matched or the matching row held 0
                            ' in column D. In both cases the module is not created and the row
                            ' counts as an error.
                            If ModuloNumAnt = 0 Then
                                rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                                rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No se encontro modulo " & ModuloNom.ToString
                                TotErrores += 1
                                Continue For

                            End If

                            ' The new id replaces CodModulo, so the objective, learning and
                            ' criterion steps below attach to this module.
                            CodModulo = ConexionDB.InsertaModulo(rutacn, ModuloNom.Trim, ModuloNumAnt, IDTP_Esp, IDTP_Men, ModuloIDOA)

                        End If

                        ' Mention objectives use type 3 and are scoped to CodModulo. An empty
                        ' mention cell skips this block rather than failing the row.
                        If Not OaTPMenciondcod = Nothing Then

                            If Not OaTPMenciondcod.Trim = "" Then
                                Dim ExisteOATPgen As Integer = 0
                                Try
                                    ExisteOATPgen = ConexionDB.ValidarOATP(rutacn, OaTPMenciondcod.Trim, CodModulo, 3)
                                Catch ex As Exception
                                    rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                                    rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No hay datos para Agregar valida oa"

                                    TotErrores += 1
                                    Continue For
                                End Try

                                ' When the code is absent, column B of the OA mención row whose
                                ' column A matches it supplies the second InsertaOATP argument,
                                ' the slot where the generic loop passes the name. No match marks
                                ' the row as an error.
                                If ExisteOATPgen < 1 Then
                                    Dim rowOAM As Integer = 1
                                    Dim IDOAMencion As String = ""
                                    Dim totrowOAM = exsheetOAmencion.UsedRange.Rows.Count
                                    rowOAM = 2
                                    While rowOAM <= totrowOAM
                                        If OaTPMenciondcod.Trim = CStr(exsheetOAmencion.Cells.Range("A" & rowOAM.ToString).Value).Trim Then
                                            IDOAMencion = exsheetOAmencion.Cells.Range("B" & rowOAM.ToString).Value
                                            Exit While
                                        End If

                                        rowOAM += 1
                                    End While

                                    If IDOAMencion = "" Then
                                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No se encontro Oa mención " & ModuloNom.ToString
                                        TotErrores += 1
                                        Continue For
                                    End If
                                    Try
                                        ConexionDB.InsertaOATP(rutacn, OaTPMenciondcod.Trim, IDOAMencion, CodModulo, 3)
                                    Catch ex As Exception
                                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No hay datos para Agregar Inserta oa"
                                        TotErrores += 1
                                        Continue For
                                    End Try


                                End If
                            End If
                        End If

                        ' Specialty objectives repeat the mention logic with type 2 and the OA
                        ' especialidad sheet. This validation has no Try of its own, so an
                        ' exception here goes to the outer Catch and no further rows are
                        ' processed.
                        If Not OaTPespecializadacod = Nothing Then
                            If Not OaTPespecializadacod.Trim = "" Then
                                Dim ExisteOATPespe As Integer = 0

                                ExisteOATPespe = ConexionDB.ValidarOATP(rutacn, OaTPespecializadacod.Trim, CodModulo, 2)


                                If ExisteOATPespe < 1 Then
                                    Dim rowOAM As Integer = 1
                                    Dim IDOAMencion As String = ""
                                    Dim totrowOAM = exsheetOAespec.UsedRange.Rows.Count
                                    rowOAM = 2
                                    While rowOAM <= totrowOAM
                                        If OaTPespecializadacod.Trim = CStr(exsheetOAespec.Range("A" & rowOAM.ToString).Value).Trim Then
                                            IDOAMencion = exsheetOAespec.Cells.Range("B" & rowOAM.ToString).Value
                                            Exit While
                                        End If

                                        rowOAM += 1
                                    End While

                                    If IDOAMencion = "" Then
                                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No se encontro Oa especialidad " & ModuloNom.ToString
                                        TotErrores += 1
                                        Continue For
                                    End If
                                    Try
                                        ConexionDB.InsertaOATP(rutacn, OaTPespecializadacod.Trim, IDOAMencion, CodModulo, 2)

                                    Catch ex As Exception
                                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No hay datos para Agregar Inserta oa"
                                        TotErrores += 1
                                        Continue For
                                    End Try

                                End If
                            End If
                        End If
                        ' ExisteNPTE ends up holding the expected-learning id, either found or
                        ' returned by the insert, and is the parent id passed to both criterion
                        ' calls.
                        Dim ExisteNPTE As Integer = 0
                        Try
                            ExisteNPTE = ConexionDB.ValidaAprendizajeEsperado(rutacn, AprendEspCod.Trim, AprendEspNom, CodModulo)

                        Catch ex As Exception
                            rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                            rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No hay datos para Agregar aprendizaje"
                            TotErrores += 1
                            Continue For
                        End Try

                        If ExisteNPTE < 1 Then
                            Try
                                ExisteNPTE = ConexionDB.InsertaAprendizajeEsperado(rutacn, AprendEspCod.Trim, AprendEspNom, CodModulo)


                            Catch ex As Exception
                                rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                                rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No hay datos para aprendizaje"
                                TotErrores += 1
                                Continue For
                            End Try

                        End If

                        Dim ExisteCriterio As Integer = 0
                        Try
                            ' The criterion is looked up by its trimmed name, its code and the
                            ' learning id. A result below 1 leads to an insert whose return value
                            ' replaces it.
                            ExisteCriterio = ConexionDB.ValidaCriteriosEvaluación(rutacn, CriteriosEvalNom.Trim, CriteriosEvalCod, ExisteNPTE)
                        Catch ex As Exception
                            rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                            rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No hay datos para Agregar criterio"
                            TotErrores += 1
                            Continue For
                        End Try

                        If ExisteCriterio < 1 Then
                            Try
                                ExisteCriterio = ConexionDB.InsertaCriteriosEvaluación(rutacn, CriteriosEvalNom.Trim, CriteriosEvalCod, ExisteNPTE)

                            Catch ex As Exception
                                rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 3
                                rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "No hay datos para Agregar criterio"
                                TotErrores += 1
                                Continue For
                            End Try
                        End If

                        ' A green fill (ColorIndex 4) marks a row that passed every step, whether
                        ' its records were found or newly inserted.
                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Interior.ColorIndex = 4
                        rng.Range(ColNom & x.ToString, ColNom & x.ToString).Value = "Resumen creado correctamente"
                        TotIngresados += 1
                    End If
                End If

            Next

            ' These totals appear only when the loop finishes. Any exception escaping the loop
            ' shows the exception text instead.
            MsgBox("Correctamente ingresados: " & TotIngresados.ToString & vbNewLine &
                   "Ya existen: " & TotYaExiste.ToString & vbNewLine &
                   "No ingresados por Errores: " & TotErrores.ToString, MsgBoxStyle.OkOnly, "Resultados de Carga")


        Catch ex As Exception
            ' After the message, execution continues to the save below, so the status marks
            ' written before the failure are kept.
            MsgBox(ex.ToString)
        End Try
        rng = Nothing
        ' Saving writes the column H results into the source workbook before Quit and the call to
        ' Funciones.cerrarExcel.
        exbook.Save()
        exapp.Quit()
        Funciones.cerrarExcel()

    End Sub


#End Region



End Class
