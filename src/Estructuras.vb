''' <summary>
''' Groups value types for an assessment (Prueba), a survey (Encuesta), a key/value pair and the
''' outcome of reading an answer sheet. Prueba and Encuesta mostly hold identifiers and settings,
''' and forward each data request to the shared ConexionDB and ConexionDB2 classes, adding their own
''' Id and Tipo. In Prueba, many calls choose between two sources. When IDInstitucional is 0 they
''' use the caller's rutacn argument with Id; otherwise they use the stored Conexion with
''' IDInstitucional. These are structures, so assignment gives independent copies, and
''' updateCorrAlcalde relies on this to send altered identifiers without changing the caller's
''' value.
''' </summary>
Public Class Estructuras
    ''' <summary>
    ''' Holds one assessment's settings and identifiers. Its methods read these fields at call time,
    ''' so changing Id, Tipo, IDInstitucional or Conexion on a copy changes where later calls on
    ''' that copy go.
    ''' </summary>
    Public Structure Prueba
        Public Nombre As String
        Public Id, Asig As Integer
        Public Tipo As String
        Public Formas As Integer
        Public notamin As Decimal
        Public p4, p7, desc As Integer
        Public priv As Boolean
        Public año, prof, pregc, med, idEnsayo, prega As Integer
        Public Unidades As DataTable
        ''' <summary>
        ''' Routing switch for most methods below. With 0, the rutacn argument and Id are used; with
        ''' any other value, Conexion and IDInstitucional are used. loadInfoAbtas sends -1 to
        ''' Conexion but with Id, while PtjeAbtas(rutacn) and getDatos treat negative values like 0.
        ''' </summary>
        Public IDInstitucional As Integer
        ''' <summary>
        ''' Read only on the nonzero IDInstitucional paths (and the -1 path of loadInfoAbtas); the
        ''' caller's rutacn is ignored there.
        ''' </summary>
        Public Conexion As String
        Public IdDBInstitucional As Integer
        Public IdDBLocal As Integer
        Public NAlt As Integer
        Public BasePreg As Boolean
        Public AplicableWeb As Boolean
        ''' <summary>
        ''' Builds and returns a fresh Prueba without touching the instance it is called on.
        ''' IDInstitucional is forced to 0, so the result routes to the caller's rutacn. Conexion,
        ''' IDInstitucional-side ids and the other unset fields keep their defaults. The minimum
        ''' mark comes in as Integer before it is stored in the Decimal field.
        ''' </summary>
        Public Function nueva(ByVal Nombre As String, ByVal Id As Integer, ByVal Asig As Integer, ByVal Tipo As String, ByVal Formas As Integer, ByVal notamin As Integer, ByVal p4 As Integer, ByVal p7 As Integer,
                                   ByVal prof As Integer, ByVal desc As Integer, ByVal año As Integer, ByVal priv As Boolean, pregc As Integer, Optional med As Integer = 0, Optional idEnsayo As Integer = 0, Optional prega As Integer = 0, Optional dtu As DataTable = Nothing, Optional NAlt As Integer = 0, Optional BasePreg As Boolean = False, Optional AplicableWeb As Boolean = False) As Prueba
            Return New Prueba() With {.IDInstitucional = 0, .Nombre = Nombre, .Id = Id, .Asig = Asig, .Tipo = Tipo, .Formas = Formas, .notamin = notamin, .p4 = p4, .p7 = p7, .desc = desc, .prof = prof, .año = año,
                         .priv = priv, .pregc = pregc, .med = med, .idEnsayo = idEnsayo, .prega = prega, .Unidades = dtu, .NAlt = NAlt, .BasePreg = BasePreg, .AplicableWeb = AplicableWeb}
        End Function
        ''' <summary>
        ''' loadHojas and the three comment methods below always use rutacn and Id, whatever
        ''' IDInstitucional holds.
        ''' </summary>
        Public Function loadHojas(rutacn As String, idal As Long) As DataTable
            Return ConexionDB2.loadHojas(rutacn, Id, Tipo, idal)
        End Function
        Public Function loadComentarios(rutacn As String, datos As Boolean) As DataTable
            Return ConexionDB2.loadComentarios(rutacn, Id, Tipo, datos)
        End Function
        Public Sub updateComentarios(rutacn As String, comentarios As DataTable, ruts As DataTable)
            ConexionDB2.updateComentarios(rutacn, Id, Tipo, comentarios, ruts)
        End Sub

        Public Sub guardarComentarios(rutacn As String, comentarios As DataTable)
            ConexionDB2.guardarComentarios(rutacn, Id, Tipo, comentarios)
        End Sub
        ''' <summary>
        ''' Always uses rutacn and Id. The optional level filters default to empty strings and are
        ''' passed through as they are.
        ''' </summary>
        Public Function getResultadosCurso(rutacn As String, Columna As String, cliente As String, ClasActivo As Boolean, Optional niv1 As String = "", Optional niv2 As String = "", Optional niv3 As String = "") As DataTable
            Return ConexionDB.getResultadosCurso(rutacn, Id, Columna, cliente, Tipo, ClasActivo, niv1, niv2, niv3)
        End Function
        ''' <summary>
        ''' First example of the routing pattern: IDInstitucional 0 reads with (rutacn, Id); any
        ''' other value reads with (Conexion, IDInstitucional). The ID-taking lookups below keep the
        ''' caller's ID in both branches and switch only the connection.
        ''' </summary>
        Public Function getRTF(rutacn As String) As Byte()()
            If IDInstitucional = 0 Then
                Return ConexionDB.getRTF(rutacn, Id, Tipo)
            Else
                Return ConexionDB.getRTF(Conexion, IDInstitucional, Tipo)
            End If
        End Function
        Public Function unidadesPruebaCurr(rutacn As String) As DataTable
            If IDInstitucional = 0 Then
                Return ConexionDB.unidadesPruebaCurr(Id, rutacn)
            Else
                Return ConexionDB.unidadesPruebaCurr(IDInstitucional, Conexion)
            End If
        End Function
        Public Function nombre_asignatura(ID As Integer, rutacn As String) As String
            If IDInstitucional = 0 Then
                Return ConexionDB.nombre_asignatura(ID, rutacn)
            Else
                Return ConexionDB.nombre_asignatura(ID, Conexion)
            End If
        End Function
        Public Function nombre_grado(ID As Integer, rutacn As String) As String
            If IDInstitucional = 0 Then
                Return ConexionDB.nombre_grado(ID, rutacn)
            Else
                Return ConexionDB.nombre_grado(ID, Conexion)
            End If
        End Function
        Public Function idrel_unidad(ID As Integer, rutacn As String) As String
            If IDInstitucional = 0 Then
                Return ConexionDB.idrel_unidad(ID, rutacn)
            Else
                Return ConexionDB.idrel_unidad(ID, Conexion)
            End If
        End Function
        Public Function unidad_asig(ID As Integer, rutacn As String) As String
            If IDInstitucional = 0 Then
                Return ConexionDB.unidad_asig(ID, rutacn)
            Else
                Return ConexionDB.unidad_asig(ID, Conexion)
            End If
        End Function
        Public Function unidad_oae(ID As Integer, rutacn As String) As String
            If IDInstitucional = 0 Then
                Return ConexionDB.unidad_oae(ID, rutacn)
            Else
                Return ConexionDB.unidad_oae(ID, Conexion)
            End If
        End Function
        Public Function nombre_unidad(ID As Integer, rutacn As String) As String
            If IDInstitucional = 0 Then
                Return ConexionDB.nombre_unidad(ID, rutacn)
            Else
                Return ConexionDB.nombre_unidad(ID, Conexion)
            End If
        End Function
        ''' <summary>
        ''' Result starts at 0 and is replaced by whichever branch runs, so the local variable adds
        ''' no other default.
        ''' </summary>
        Public Function GetIDPruebaBase(rutacn As String) As Integer
            Dim aa As Integer = 0
            If IDInstitucional = 0 Then
                aa = ConexionDB.GetIDPruebaBase(rutacn, Id, Tipo)
            Else
                aa = ConexionDB.GetIDPruebaBase(Conexion, IDInstitucional, Tipo)
            End If
            Return aa
        End Function
        Public Function getMax(rutacn As String) As Integer()
            If IDInstitucional = 0 Then
                Return ConexionDB.getMax(rutacn, Id, Tipo)
            Else
                Return ConexionDB.getMax(Conexion, IDInstitucional, Tipo)
            End If
        End Function
        Public Function getSal(rutacn As String) As Decimal()
            If IDInstitucional = 0 Then
                Return ConexionDB.getSal(rutacn, Id, Tipo)
            Else
                Return ConexionDB.getSal(Conexion, IDInstitucional, Tipo)
            End If
        End Function
        ''' <summary>
        ''' Only a Tipo of exactly "PME" (case-sensitive) reaches the database; every other type
        ''' returns 0 without a call.
        ''' </summary>
        Public Function getMedicion(rutacn As String) As Integer
            If Tipo = "PME" Then
                If IDInstitucional = 0 Then
                    Return ConexionDB.getMedicion(rutacn, Id)
                Else
                    Return ConexionDB.getMedicion(Conexion, IDInstitucional)
                End If
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' Three-way routing: -1 uses Conexion with the local Id, 0 uses rutacn with Id, and any
        ''' other value uses Conexion with IDInstitucional. nulas defaults to True.
        ''' </summary>
        Public Function loadInfoAbtas(rutacn As String, Optional nulas As Boolean = True) As DataTable
            If IDInstitucional = -1 Then
                Return ConexionDB.loadInfoAbtas(Conexion, Id, Tipo, nulas)
            ElseIf IDInstitucional = 0 Then
                Return ConexionDB.loadInfoAbtas(rutacn, Id, Tipo, nulas)
            Else
                Return ConexionDB.loadInfoAbtas(Conexion, IDInstitucional, Tipo, nulas)
            End If
        End Function
        ''' <summary>
        ''' Returns the identifier that the 0/nonzero routing would use, widened to Long. With
        ''' IDInstitucional 0 and Id 42, the result is 42; with IDInstitucional 7, it is 7.
        ''' </summary>
        Public Function IDVER() As Long
            If IDInstitucional = 0 Then
                Return Id
            Else
                Return IDInstitucional
            End If
        End Function


        Public Sub updateAbtas(rutacn As String, dataabtas As DataTable)
            If IDInstitucional = 0 Then
                ConexionDB.updateAbtas(rutacn, Id, Tipo, dataabtas)
            Else
                ConexionDB.updateAbtas(Conexion, IDInstitucional, Tipo, dataabtas)
            End If
        End Sub
        ''' <summary>
        ''' Hyphens are stripped from rut before the query, so "123-4" and "1234" reach ConexionDB
        ''' the same way. The parameter is ByVal, so the caller's string is unchanged. Routing
        ''' always uses rutacn and Id.
        ''' </summary>
        Public Function getScans(rutacn As String, rut As String) As DataTable
            rut = rut.Replace("-", "")
            Return ConexionDB.getScans(rutacn, rut, Id, Tipo)
        End Function

        Public Function getPtjeAbtas(rutacn As String, rut As String, preg As Integer) As Decimal
            rut = rut.Replace("-", "")
            Return ConexionDB.getPtjeAbtas(rutacn, rut, preg, Id, Tipo)
        End Function
        ''' <summary>
        ''' Writes the scores first, then recalculates through updateCorr. That step reloads the key
        ''' with loadPauta, so the key is routed by IDInstitucional while the update itself uses
        ''' rutacn.
        ''' </summary>
        Public Sub updateAbiertas(rutacn As String, puntajes As DataTable, c1 As Decimal, c2 As Decimal)
            ConexionDB.updateAbiertas(rutacn, puntajes, Id, Tipo)
            updateCorr(rutacn, c1, c2)
        End Sub
        Public Sub guardarAbiertas(rutacn As String, img As DataTable, puntajes As DataTable, temp As String)
            ConexionDB.guardarAbiertas(rutacn, img, puntajes, Id, Tipo, temp)
        End Sub
        ''' <summary>
        ''' Per-student overloads pass prega along with the student id. The Alcalde variants below
        ''' swap in the given test id for Id but keep this instance's Tipo and prega.
        ''' </summary>
        Public Function PtjeAbtas(rutacn As String, alum As Long) As Decimal
            Return ConexionDB.PtjeAbtas(rutacn, alum, Id, Tipo, prega)
        End Function
        Public Function PtjeAbtasTodas(rutacn As String, alum As Long) As DataTable
            Return ConexionDB.PtjeAbtasTodas(rutacn, alum, Id, Tipo, prega)
        End Function
        Public Function PtjeAbtasTodasAlcalde(rutacn As String, alum As Long, idprueba As Long) As DataTable
            Return ConexionDB.PtjeAbtasTodas(rutacn, alum, idprueba, Tipo, prega)
        End Function
        Public Function PtjeAbtasAlcalde(idP As Long, rutacn As String, alum As Long) As Decimal
            Return ConexionDB.PtjeAbtas(rutacn, alum, idP, Tipo, prega)
        End Function
        ''' <summary>
        ''' Overload without a student: returns a table rather than a single score. Unlike most
        ''' routing here, the condition is &lt;= 0, so -1 also uses rutacn with Id.
        ''' </summary>
        Public Function PtjeAbtas(rutacn As String) As DataTable
            If IDInstitucional <= 0 Then
                Return ConexionDB.PtjeAbtas(rutacn, Id, Tipo)
            Else
                Return ConexionDB.PtjeAbtas(Conexion, IDInstitucional, Tipo)
            End If

        End Function
        ''' <summary>
        ''' Always uses rutacn with the supplied IDP, ignoring Id and IDInstitucional.
        ''' </summary>
        Public Function PtjeAbtasAlcalde(IDP As Long, rutacn As String) As DataTable
            Return ConexionDB.PtjeAbtas(rutacn, IDP, Tipo)
        End Function
        Public Function getDatos(rutacn As String) As DataTable
            If IDInstitucional <= 0 Then
                Return ConexionDB.getDatos(rutacn, Id, Tipo)
            Else
                Return ConexionDB.getDatos(Conexion, IDInstitucional, Tipo)
            End If

        End Function
        ''' <summary>
        ''' Returns an array of tables, and Formas is passed so the number of forms is known.
        ''' detalleResp later indexes the corrected form of this result by forma - 1.
        ''' </summary>
        Public Function loadPauta(rutacn As String) As DataTable()
            If IDInstitucional = 0 Then
                Return ConexionDB.loadPauta(rutacn, Id, Tipo, Formas)
            Else
                Return ConexionDB.loadPauta(Conexion, IDInstitucional, Tipo, Formas)
            End If
        End Function
        ''' <summary>
        ''' Same routing as the overload above, also passing esh and tiporep through unchanged.
        ''' </summary>
        Public Function loadPauta(rutacn As String, esh As Integer, tiporep As String) As DataTable()
            If IDInstitucional = 0 Then
                Return ConexionDB.loadPauta(rutacn, Id, Tipo, Formas, esh, tiporep)
            Else
                Return ConexionDB.loadPauta(Conexion, IDInstitucional, Tipo, Formas, esh, tiporep)
            End If
        End Function
        Public Function loadEjes(rutacn As String) As DataTable

            If IDInstitucional = 0 Then
                Return ConexionDB.loadEjes(rutacn, Id, Tipo)
            Else
                Return ConexionDB.loadEjes(Conexion, IDInstitucional, Tipo)
            End If

        End Function
        Public Function loadHabs(rutacn As String) As DataTable
            If IDInstitucional = 0 Then
                Return ConexionDB.loadHabs(rutacn, Id, Tipo)
            Else
                Return ConexionDB.loadHabs(Conexion, IDInstitucional, Tipo)
            End If

        End Function
        Public Function loadTipoTexto(rutacn As String) As DataTable
            If IDInstitucional = 0 Then
                Return ConexionDB.loadTipoTexto(rutacn, Id, Tipo)
            Else
                Return ConexionDB.loadTipoTexto(Conexion, IDInstitucional, Tipo)
            End If

        End Function
        Public Function loadHabilidadCognitiva(rutacn As String) As DataTable
            If IDInstitucional = 0 Then
                Return ConexionDB.loadHabilidadCognitiva(rutacn, Id, Tipo)
            Else
                Return ConexionDB.loadHabilidadCognitiva(Conexion, IDInstitucional, Tipo)
            End If

        End Function

        ''' <summary>
        ''' The update methods resolve connection and id into locals before one call, with the same
        ''' 0/nonzero rule as the loaders. The grids are handed over as they are, so their current
        ''' cell contents are what get saved.
        ''' </summary>
        Public Sub updatePauta(rutacn As String, dgvs() As DataGridView)
            Dim cc As String = rutacn
            Dim idPrueba As Integer = Id
            If IDInstitucional <> 0 Then
                cc = Conexion
                idPrueba = IDInstitucional
            End If
            ConexionDB.updatePauta(cc, idPrueba, Tipo, Formas, dgvs)
        End Sub
        ''' <summary>
        ''' Also passes Me, so ConexionDB receives this instance's current field values.
        ''' </summary>
        Public Sub updateEjes(rutacn As String, dgv As DataGridView)
            Dim cc As String = rutacn
            Dim idPrueba As Integer = Id
            If IDInstitucional <> 0 Then
                cc = Conexion
                idPrueba = IDInstitucional
            End If
            ConexionDB.updateEjes(cc, idPrueba, Tipo, dgv, Me)
        End Sub
        Public Sub updateEjesTP(rutacn As String, dgv As DataGridView)
            Dim cc As String = rutacn
            Dim idPrueba As Integer = Id
            If IDInstitucional <> 0 Then
                cc = Conexion
                idPrueba = IDInstitucional
            End If
            ConexionDB.updateEjesTP(cc, idPrueba, Tipo, dgv, Me)
        End Sub


        Public Sub updateHabs(rutacn As String, dgv As DataGridView)
            Dim cc As String = rutacn
            Dim idPrueba As Integer = Id
            If IDInstitucional <> 0 Then
                cc = Conexion
                idPrueba = IDInstitucional
            End If
            ConexionDB.updateHabs(cc, idPrueba, Tipo, dgv, Me)
        End Sub
        Public Sub updateOAE(rutacn As String, dgv As DataGridView)
            Dim cc As String = rutacn
            Dim idPrueba As Integer = Id
            If IDInstitucional <> 0 Then
                cc = Conexion
                idPrueba = IDInstitucional
            End If
            ConexionDB.updateOAE(cc, idPrueba, Tipo, dgv, Me)
        End Sub

        ''' <summary>
        ''' Keyed by Asig rather than Id, and always uses rutacn.
        ''' </summary>
        Public Function loadCursos(rutacn As String) As DataTable
            Return ConexionDB.loadCursos(rutacn, Asig, Tipo)
        End Function
        ''' <summary>
        ''' The only nonzero-routed loader that sends no Tipo, just the connection and the resolved
        ''' test id.
        ''' </summary>
        Public Function loadUnidades(rutacn As String) As DataTable
            Dim idPrueba As Integer = Id
            Dim cc As String = rutacn
            If IDInstitucional <> 0 Then
                cc = Conexion
                idPrueba = IDInstitucional
            End If
            Return ConexionDB.loadUnidades(cc, idPrueba)
        End Function
        ''' <summary>
        ''' Same ConexionDB.loadCursos name as loadCursos but with Id and the level filters added,
        ''' which selects a different overload.
        ''' </summary>
        Public Function loadCursosCorr(rutacn As String, Optional niv1 As String = "", Optional niv2 As String = "", Optional niv3 As String = "") As DataTable
            Return ConexionDB.loadCursos(rutacn, Asig, Tipo, Id, niv1, niv2, niv3)
        End Function
        ''' <summary>
        ''' Uses the caller's IDP and cliente with Asig and Tipo; Id and IDInstitucional are not
        ''' consulted.
        ''' </summary>
        Public Function loadCursosCorrAlcalde(Cliente As String, rutacn As String, IDP As Long, Optional niv1 As String = "", Optional niv2 As String = "", Optional niv3 As String = "") As DataTable
            Return ConexionDB.loadCursosAlcalde(Cliente, rutacn, Asig, Tipo, IDP, niv1, niv2, niv3)
        End Function
        ''' <summary>
        ''' Passes the Unidades table held in this instance; nueva sets it from its optional dtu
        ''' argument, which defaults to Nothing.
        ''' </summary>
        Public Function loadCbEjes(rutacn As String) As DataTable
            Return ConexionDB.loadCbEjes(rutacn, Asig, Tipo, Unidades)
        End Function
        Public Function loadCbHabs(rutacn As String) As DataTable
            Return ConexionDB.loadCbHabs(rutacn, Asig, Tipo)
        End Function
        ''' <summary>
        ''' Loads the key through the routed loadPauta, derives the marked form with
        ''' Funciones.Correctas, then hands both with Me and c1, c2 to ConexionDB.updateCorr on
        ''' rutacn.
        ''' </summary>
        Public Sub updateCorr(rutacn As String, c1 As Decimal, c2 As Decimal)
            Dim pauta As DataTable() = loadPauta(rutacn)

            ConexionDB.updateCorr(rutacn, pauta, Funciones.Correctas(pauta), Me, c1, c2)
        End Sub
        ''' <summary>
        ''' The key is supplied by the caller instead of being loaded here.
        ''' </summary>
        Public Sub updateCorrAlcalde(rutacn As String, c1 As Decimal, c2 As Decimal, IDP As Long, pauta As DataTable())
            ' Assigning a structure copies it, so the changes below touch only ico and leave this
            ' instance's Id and IDInstitucional as they were.
            Dim ico As Estructuras.Prueba = Me
            ico.Id = IDP
            ' The former Id moves into IDInstitucional while IDP becomes Id, so updateCorr sees
            ' the supplied test as primary and this one as the linked id. IDP is Long and is
            ' narrowed to Integer here.
            ico.IDInstitucional = Id
            ConexionDB.updateCorr(rutacn, pauta, Funciones.Correctas(pauta), ico, c1, c2)
        End Sub
        ''' <summary>
        ''' Unlike updateCorr, the caller supplies both the key and matriz; IDP and Me go to
        ''' ActualizaCorreccionPrueba as they are.
        ''' </summary>
        Public Sub updateejesubhab(rutacn As String, IDP As Long, pauta As DataTable(), matriz As DataTable())
            ConexionDB.ActualizaCorreccionPrueba(rutacn, Funciones.Correctas(pauta), Me, IDP, matriz)
        End Sub
        Public Function getResultados(rutacn As String, Optional nivel As Integer = 0) As DataTable
            Return ConexionDB.getResultados(rutacn, Me, Asig, nivel)
        End Function
        Public Function getResultadosBasico(rutacn As String) As DataTable
            Return ConexionDB.getResultadosBasico(rutacn, Me)
        End Function
        ''' <summary>
        ''' ID is already a String, so ToString returns it unchanged. The instance's Id is not used;
        ''' only Tipo and Asig come from this structure.
        ''' </summary>
        Public Function getResultadosAlcalde(rutacn As String, ID As String, cliente As Long, Optional nivel As Integer = 0, Optional nombre As String = "") As DataTable
            Return ConexionDB.getResultadosAlcalde(rutacn, Tipo, ID.ToString, Asig, nivel, cliente, nombre)
        End Function
        ''' <summary>
        ''' Saves the editable parameters with rutacn and Id regardless of IDInstitucional.
        ''' </summary>
        Public Sub updateParam(rutacn As String)
            Dim idPrueba As Integer = Id
            ConexionDB.updateParam(rutacn, Tipo, idPrueba, año, Nombre, desc, notamin, p4, p7, priv)
        End Sub
        ''' <summary>
        ''' Splits a response string into two tables, one per half, and classifies each position
        ''' against the corrected key of the given form. forma is 1-based. respuesta must not be
        ''' longer than that form's row count, or the row lookup fails.
        ''' </summary>
        Public Function detalleResp(rutacn As String, respuesta As String, forma As Integer) As DataTable()
            Dim dtr As New DataTable, dty As New DataTable
            Dim dtt As DataTable() = {dtr, dty}
            dtt.SetValue(dtr, 0)
            dtt.SetValue(dty, 1)
            Dim ini As Integer = 0
            ' First half length is rounded up. For a length of 5, ult = Ceiling(2.5) = 3, so table
            ' 0 gets positions 0 to 2 and table 1 gets positions 3 to 4. An empty string gives two
            ' empty tables.
            Dim ult As Integer = Math.Ceiling(respuesta.Length / 2)
            Dim q As Integer = 0
            While q <= 1
                dtt(q).Columns.Add("Pregunta", GetType(Integer))
                dtt(q).Columns.Add("Respuesta", GetType(String))
                dtt(q).Columns.Add("Resultado", GetType(String))
                dtt(q).Columns.Add("Correcta", GetType(String))
                dtt(q).Columns.Add("PCorr", GetType(String))
                ' Reloaded on each of the two passes, so each pass reads the key from the
                ' database.
                Dim corre As DataTable() = Funciones.Correctas(loadPauta(rutacn))
                For i = ini To ult - 1
                    Dim res As String = "Mala"
                    Dim corr As String = "x"
                    Dim pcor As String = "-"
                    ' Scans every column of the key row. Columns 1 to 8 map to options a to h. A
                    ' cell value of 2 marks the correct option and 1 marks a partly correct one;
                    ' other values, and column 0, leave the markers unchanged.
                    For j As Integer = 0 To corre(forma - 1).Columns.Count - 1
                        If CInt(corre(forma - 1)(i).Item(j)) = 2 Then
                            Select Case j
                                Case 1
                                    corr = "a"
                                Case 2
                                    corr = "b"
                                Case 3
                                    corr = "c"
                                Case 4
                                    corr = "d"
                                Case 5
                                    corr = "e"
                                Case 6
                                    corr = "f"
                                Case 7
                                    corr = "g"
                                Case 8
                                    corr = "h"
                            End Select
                        ElseIf CInt(corre(forma - 1)(i).Item(j)) = 1 Then
                            Select Case j
                                Case 1
                                    pcor = "a"
                                Case 2
                                    pcor = "b"
                                Case 3
                                    pcor = "c"
                                Case 4
                                    pcor = "d"
                                Case 5
                                    pcor = "e"
                                Case 6
                                    pcor = "f"
                                Case 7
                                    pcor = "g"
                                Case 8
                                    pcor = "h"
                            End Select
                        End If
                    Next
                    ' If no column held 2, corr stays "x" and the position is reported as
                    ' annulled, whatever was answered.
                    If corr <> "x" Then
                        ' Cases are checked in order. "o" and "m" win even if they equal an option
                        ' letter; an exact match with corr comes before pcor. Any answer that
                        ' matches none stays "Mala". The Char from respuesta is compared to
                        ' strings by implicit conversion.
                        Select Case respuesta(i)
                            Case "o"
                                res = "Omitida"
                            Case "m"
                                res = "Mal marcada"
                            Case corr
                                res = "Buena"
                            Case pcor
                                res = "P. Buena"
                            ' An "x" answer counts as open-ended, and both key columns are shown
                            ' as "X" for that row.
                            Case "x"
                                res = "Abierta"
                                corr = "X"
                                pcor = "X"
                        End Select
                    Else
                        res = "Anulada"
                    End If
                    ' Column 0 of the key row supplies the question number, so numbering follows
                    ' the key rather than the position in respuesta.
                    dtt(q).Rows.Add(corre(forma - 1)(i).Item(0), respuesta(i), res, corr, pcor)
                Next
                ' Moves the window to the second half: starts where the first stopped and runs to
                ' the end of the string.
                ini = ult
                ult = respuesta.Length
                q += 1
            End While
            Return dtt
        End Function
        ''' <summary>
        ''' conexion de pruebas
        ''' </summary>
        Public Function preguntasBase(rutacn As String) As DataTable
            ' rutacn is ByVal, so replacing it with Conexion for a nonzero IDInstitucional affects
            ' only this call.
            Dim idPrueba As Integer = Id
            If IDInstitucional <> 0 Then
                rutacn = Conexion
                idPrueba = IDInstitucional
            End If
            Return ConexionDB.preguntasBase(rutacn, Tipo, idPrueba)
        End Function

        ''' <summary>
        ''' conexion de pruebas
        ''' </summary>
        Public Sub deleteCorrecciones(ruta As String, selectedRows As DataGridViewSelectedRowCollection, ByRef data As DataTable)
            ' data is ByRef, so ConexionDB may replace the caller's table reference. Routing
            ' always uses the given ruta with Id.
            ConexionDB.deleteCorrecciones(ruta, data, selectedRows, Id, Tipo)
        End Sub
        ''' <summary>
        ''' conexion de pruebas
        ''' </summary>
        Public Function getInstitucional(rutacn As String) As String
            ' Passes the whole instance, so the result depends on all of its current fields and
            ' the given connection.
            Return ConexionDB.getInstitucional(Me, rutacn)
        End Function
        ''' <summary>
        ''' conexion pruebas
        ''' </summary>
        Public Function pdf_null(numero As Integer, rutacn As String) As Boolean
            ' Same nonzero override of rutacn and test id as preguntasBase, then asks whether the
            ' numbered PDF is empty.
            Dim idPrueba As Integer = Id
            If IDInstitucional <> 0 Then
                rutacn = Conexion
                idPrueba = IDInstitucional
            End If
            Return ConexionDB.pdf_null(idPrueba, Tipo, numero, rutacn)
        End Function
        ''' <summary>
        ''' conexion pruebas
        ''' </summary>
        Public Function getPDF(cual As String, rutacn As String) As Byte()
            ' Resolves the connection and id like pdf_null, then fetches the bytes of the PDF
            ' named by cual.
            Dim idPrueba As Integer = Id
            If IDInstitucional <> 0 Then
                rutacn = Conexion
                idPrueba = IDInstitucional
            End If
            Return ConexionDB.getPDF(idPrueba, Tipo, cual, rutacn)
        End Function
        ''' <summary>
        ''' conexion pruebas
        ''' </summary>
        Function obtenerRuta(Ruta As String)
            ' Declared without a return type, so it returns Object. It yields Conexion when
            ' IDInstitucional is nonzero (including -1), otherwise the given Ruta.
            Dim rutaX As Object = Ruta
            If (Me.IDInstitucional <> 0) Then
                rutaX = Me.Conexion
            End If
            Return rutaX
        End Function
        ''' <summary>
        ''' conexion pruebas
        ''' </summary>
        Function EsInstitucional(Ruta As String) As Long
            ' Always queries with Id and Tipo on the supplied Ruta, whatever IDInstitucional
            ' currently holds.
            Return ConexionDB.EsInstitucional(Me.Id, Me.Tipo, Ruta)
        End Function
    End Structure
    ''' <summary>
    ''' Survey record; each method sends Id and the caller's rutacn to ConexionDB or ConexionDB2
    ''' with no routing choice.
    ''' </summary>
    Public Structure Encuesta
        Public Nombre As String
        Public Id As Long
        Public Temas, Preguntas As Integer
        Sub New(ByVal Nombre As String, ByVal Id As Long, ByVal Temas As Integer, ByVal Preguntas As Integer)
            Me.Nombre = Nombre
            Me.Id = Id
            Me.Temas = Temas
            Me.Preguntas = Preguntas
        End Sub
        Public Function getEncuestados(rutacn As String) As DataTable
            Return ConexionDB.getEncuestados(rutacn, Id)
        End Function
        Public Function getConsultas(rutacn As String) As DataTable
            ' Derives the consultations from the respondents table, so its result needs a column
            ' named "Fecha".
            Dim dt As DataTable = getEncuestados(rutacn)
            ' ToTable with distinct = True keeps one row per distinct Fecha value and drops every
            ' other column.
            dt = dt.DefaultView.ToTable(True, "Fecha")
            Return dt
        End Function
        Public Function getFechas(rutacn As String) As DataTable
            Return ConexionDB.getFechas(rutacn, Id)
        End Function
        Public Function getTemas(rutacn As String) As DataTable
            Return ConexionDB.getTemas(rutacn, Id)
        End Function
        Public Function getTipos(rutacn As String) As DataTable
            Return ConexionDB2.getTipos(rutacn, Id)
        End Function
        Public Function getDistribucion(rutacn As String) As DataTable
            Return ConexionDB.getDistribucion(rutacn, Id)
        End Function
        Public Function getRespuestas(rutacn As String) As DataTable
            Return ConexionDB.getRespuestas(rutacn, Id)
        End Function
        Public Function getRespuestasTabla(rutacn As String, columnas As String, Optional filtro As String = "") As DataTable
            Return ConexionDB.getRespuestasTabla(rutacn, Id, columnas, filtro)
        End Function
        ''' <summary>
        ''' Overload with a filter string, which goes to ConexionDB as it is; the one-argument
        ''' overload above sends none.
        ''' </summary>
        Public Function getRespuestas(rutacn As String, filtro As String) As DataTable
            Return ConexionDB.getRespuestas(rutacn, Id, filtro)
        End Function
        Public Function getData(rutacn As String) As DataTable()
            Return ConexionDB2.getDataEnc(rutacn, Id)
        End Function
        Public Function loadOpciones(rutacn As String) As DataTable
            Return ConexionDB2.loadOpciones(rutacn, Id)
        End Function
        Public Function GetGrupos(rutacn As String) As DataTable
            Return ConexionDB.GetGrupos(rutacn, Id)
        End Function
        Public Function getRespuestasMasGrupo(rutacn As String) As DataTable
            Return ConexionDB.getRespuestasMasGrupo(rutacn, Id)
        End Function
        Public Function getRespuestasMasGrupoFiltro(rutacn As String, grupos As String, fecha As Date) As DataTable
            Return ConexionDB.getRespuestasMasGrupofiltro(rutacn, Id, grupos, fecha)
        End Function
    End Structure
    Public Structure ClaveValor
        Public Clave As String
        Public Valor As String
        ''' <summary>
        ''' Valor is a String but the constructor takes an Integer, so it is converted on
        ''' assignment; passing 5 stores "5".
        ''' </summary>
        Public Sub New(ByVal clave As String, ByVal valor As Integer)
            Me.Clave = clave
            Me.Valor = valor
        End Sub
    End Structure
    ''' <summary>
    ''' Fields declared with Dim inside a Structure are Public, so these three can be set directly
    ''' like LecturaDeHoja's.
    ''' </summary>
    Public Structure HojaMalLeida
        ''' <summary>
        ''' La respuesta leída
        ''' </summary>
        Dim Respuesta As String
        ''' <summary>
        ''' La forma leída
        ''' </summary>
        Dim Forma As Integer
        ''' <summary>
        ''' codigo de errores
        ''' </summary>
        Dim CodigoError As String
    End Structure
    ''' <summary>
    ''' Holds one sheet read: an error flag plus the identifier, form and responses that were read.
    ''' </summary>
    Public Structure LecturaDeHoja
        ''' <summary>
        ''' Indica si hubo error leyendo alguna cosa de la hoja
        ''' </summary>
        Public IndicaError As Boolean
        ''' <summary>
        ''' Rut en la hoja
        ''' </summary>
        Public RutEnHoj As String
        ''' <summary>
        ''' Forma en hoja
        ''' </summary>
        Public FormaEnHoj As Integer
        ''' <summary>
        ''' Respuestas leídas
        ''' </summary>
        Public RespLeida As String
    End Structure
End Class
