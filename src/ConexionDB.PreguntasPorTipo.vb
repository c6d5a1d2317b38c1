' Sets up the PME axis and skill entries, and stores, reads and updates the links between a
' question and its curricular (Curr), diagnostic (Diag) or PME classification. actualizaEjesPME
' makes a fixed sequence of helper calls after setting up the class-level connection and command.
' Every other method builds its own local connection and command from the connection string it
' receives, and closes the connection before it returns. PreguntaBaseEnTipo holds a question's
' Curr, Diag and PME flags, which PreguntaesTipo reads back by column name, and the Update
' functions either overwrite a question's relation rows or create them through the matching
' Guardar function. On failure, errors are shown in a message box and become a False or empty
' result rather than being rethrown.
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class ConexionDB

#Region "PME 2018"

    Public Shared Sub actualizaEjesPME(ByVal rutacn As String)
        ' Unlike the methods below, this sets the class-level cn and cmd rather than locals, so
        ' the connection string and the long timeout stay on those shared fields after this method
        ' returns.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999


        ' The value returned by each insEjePME call overwrites idEje, and each insSEjePME call
        ' that follows passes it on, so the order of the lines decides which parent each sub-entry
        ' gets. In the first three blocks the returned value is never passed on. Each block passes
        ' the same pair of numbers to every insEjePME call in it.
        Dim idEje As Long = 0
        '2do Basico, Matematicas, 5 ejes
        idEje = insEjePME("Número y Operaciones", 57, 64)
        idEje = insEjePME("Patrones y Álgebra", 57, 64)
        idEje = insEjePME("Geometría", 57, 64)
        idEje = insEjePME("Medición", 57, 64)
        idEje = insEjePME("Datos y Probabilidades", 57, 64)

        '2do Basico, CMO, 3 ejes
        idEje = insEjePME("Historia", 33, 38)
        idEje = insEjePME("Geografía", 33, 38)
        idEje = insEjePME("Formación Ciudadana", 33, 38)


        '5to Basico, CN: 4 Ejes
        idEje = insEjePME("Ciencias de la vida", 11, 18)
        idEje = insEjePME("Ciencias de la vida: Cuerpo humano y salud", 11, 18)
        idEje = insEjePME("Ciencias Físicas y Químicas", 11, 18)
        idEje = insEjePME("Ciencias de la Tierra y el Universo", 11, 18)

        '5to Basico, HGCS
        'Eje: Comprensión de la información y los procesos sociales; Habilidad: Identifica información
        idEje = insEjePME("Comprensión de la información y los procesos sociales", 39, 44)
        ' Both sub-entries for this axis take this idEje; the second call comes after its own
        ' comment but still gets the same value, because no insEjePME call comes between them.
        insSEjePME("Identifica información", idEje)

        'Eje: Comprensión de la información y los procesos sociales; Habilidad: Comprende procesos
        insSEjePME("Comprende procesos", idEje)


        'Eje: Comunicación y valoración de los derechos y deberes ciudadanos; Habilidad: Comunica posiciones
        idEje = insEjePME("Comunicación y valoración de los derechos y deberes ciudadanos", 39, 44)
        insSEjePME("Comunica posiciones", idEje)

        'Eje: Comunicación y valoración de los derechos y deberes ciudadanos; Habilidad: Valora
        insSEjePME("Valora", idEje)

        'Eje: Evaluación y participación en una sociedad plural; Habilidad: Evalúa
        idEje = insEjePME("Evaluación y participación en una sociedad plural", 39, 44)
        insSEjePME("Evalúa", idEje)


        'Eje: Evaluación y participación en una sociedad plural; Habilidad: Participa Activamente
        insSEjePME("Participa activamente", idEje)

        '5to Basico, LYC
        'Eje:Lectura de Variedad de Textos, Habilidad: Lee comprensivamente
        idEje = insEjePME("Lectura de Variedad de Textos", 53, 56)
        insSEjePME("Lee comprensivamente", idEje)

        'Eje:Extracción de Información, Habilidad: Extrae información
        idEje = insEjePME("Extracción de Información", 53, 56)
        insSEjePME("Extrae información explícita", idEje)
        insSEjePME("Extrae información implícita", idEje)

        'Eje:Construcción de significado, Habilidad: Interpreta lo leído (infiere)
        idEje = insEjePME("Construcción de significado", 53, 56)
        insSEjePME("Interpreta lo leído (infiere)", idEje)

        'Eje: Evaluación, Habilidad: Evalúa
        idEje = insEjePME("Evaluación", 53, 56)
        ' The name "Evalúa" is also passed under other axes; each call gets whatever idEje holds
        ' at that point, so the same name is attached to a different parent each time.
        insSEjePME("Evalúa", idEje)

        'Eje: Incremento de vocabulario; Habilidad: Incrementa vocabulario
        idEje = insEjePME("Incremento de vocabulario", 53, 56)
        insSEjePME("Incrementa vocabulario", idEje)

        '8vo Basico, Matematicas, 4 ejes
        'Eje: Extracción de la información, Habilidad: Selecciona informacion
        idEje = insEjePME("Extracción de la información", 65, 68)
        insSEjePME("Selecciona información", idEje)

        'Eje: Extracción de la información, Habilidad: Reliza inferencias
        insSEjePME("Realiza Inferencias", idEje)

        'Eje: Procesamiento de la información, Habilidad: Organiza la infromacion
        idEje = insEjePME("Procesamiento de la información", 65, 68)
        insSEjePME("Organiza la información", idEje)

        'Eje: Procesamiento de la información, Habilidad: Representa la infromacion
        insSEjePME("Representa la información", idEje)

        'Eje: Incremento de lenguaje disciplinario, Habilidad: Utiliza lenguaje disciplinario
        idEje = insEjePME("Incremento de lenguaje disciplinario", 65, 68)
        insSEjePME("Utiliza lenguaje disciplinario", idEje)

        'Eje: Argumentación, Habilidad: Fundamenta posibles respuestas
        idEje = insEjePME("Argumentación", 65, 68)
        insSEjePME("Fundamenta posibles respuestas", idEje)

        'Eje: Argumentación, Habilidad: Elabora estrategias de solucion
        insSEjePME("Elabora estrategias de solución", idEje)

        'Eje: Argumentación, Habilidad: Evalua y argumenta la respuesta
        insSEjePME("Evalúa y argumenta la respuesta", idEje)

        '8vo basico CCS, 3 ejes
        'Eje: Comprensión de la información y los procesos sociales; Habilidad: Identifica información
        idEje = insEjePME("Comprensión de la información y los procesos sociales", 41, 44)
        ' These three axis names repeat the earlier HGCS block but with a different number pair.
        ' Each insEjePME call returns its own value, so the sub-entries here attach to these new
        ' returns and not to the earlier ones.
        insSEjePME("Identifica información", idEje)

        'Eje: Comprensión de la información y los procesos sociales; Habilidad: Comprende procesos
        insSEjePME("Comprende procesos", idEje)


        'Eje: Comunicación y valoración de los derechos y deberes ciudadanos; Habilidad: Comunica posiciones
        idEje = insEjePME("Comunicación y valoración de los derechos y deberes ciudadanos", 41, 44)
        insSEjePME("Comunica posiciones", idEje)

        'Eje: Comunicación y valoración de los derechos y deberes ciudadanos; Habilidad: Valora
        insSEjePME("Valora", idEje)

        'Eje: Evaluación y participación en una sociedad plural; Habilidad: Evalúa
        idEje = insEjePME("Evaluación y participación en una sociedad plural", 41, 44)
        insSEjePME("Evalúa", idEje)


        'Eje: Evaluación y participación en una sociedad plural; Habilidad: Participa Activamente
        insSEjePME("Participa Activamente", idEje)

        'Habilidades perfil pregunta
        insHabPME("Desarrollo de destrezas de lectura inicial", 45, 45)
        ' The insHabPME calls take no parent value and do not depend on idEje; the first call
        ' passes the same number twice, while the rest pass a pair.
        insHabPME("Reflexión sobre el texto", 45, 52)
        insHabPME("Extracción de información explícita", 45, 52)
        insHabPME("Extracción de información implícita", 45, 52)
        insHabPME("Reconocimiento de Funciones gramaticales y usos ortográficos", 46, 52)
        insHabPME("Reflexión sobre el contenido", 49, 52)


        ' Shown only once every helper call has returned; if any of them throws, the exception
        ' leaves the method before this message appears.
        MsgBox("Actualización realizada con éxito", vbInformation, "Listo")

    End Sub

#End Region

#Region "Relacion Preguntas Curr, Diag, PME 2018"

    ''' <summary>
    ''' Builds the INSERT by joining each Long's ToString output into the VALUES list, so every id
    ''' is written as its decimal text. Returns True once the statement has run, and False after
    ''' showing the error when opening or executing fails. UpdateRelPregCurr also calls it when the
    ''' question has no relation row yet.
    ''' </summary>
    Public Shared Function GuardarRelPregCurr(ByVal rutacn As String, ByVal IdPregunta As Long, ByVal IdUnidad As Long, ByVal IdOAE As Long, ByVal IdIndicador As Long, ByVal IdHabilidad As Long, ByVal IdOAH As Long, ByVal IndicadorOAH As Long) As Boolean
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' The seven columns and the seven values are matched by position, so adding or reordering
        ' a column means changing both lists together.
        cmd.CommandText = "INSERT INTO RelPreguntaCurr(IdPregunta, IdUnidad, IdOAE, IdIndicador, IdHabilidad, IdOAH, IndicadorOAH) VALUES (" + IdPregunta.ToString + "," + IdUnidad.ToString + "," + IdOAE.ToString + "," + IdIndicador.ToString + "," + IdHabilidad.ToString + "," + IdOAH.ToString + "," + IndicadorOAH.ToString + ")"

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            ' With no argument, ErrorToString returns the message of the most recent run-time
            ' error, which the Catch block has just recorded.
            MessageBox.Show("Error al guardar relación Curricular. Error: " + ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Close is also called here, because the failure may come from ExecuteNonQuery after
            ' Open has already succeeded.
            cn.Close()
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Same pattern as GuardarRelPregCurr for the diagnostic relation: six values, with an axis and
    ''' area in place of unit, OAE and indicator. UpdateRelPregDiag falls back to it when no row
    ''' exists.
    ''' </summary>
    Public Shared Function GuardarRelPregDiag(ByVal rutacn As String, ByVal IdPregunta As Long, ByVal IdEje As Long, ByVal IdArea As Long, ByVal IdHabilidad As Long, ByVal IdOAH As Long, ByVal IndicadorOAH As Long) As Boolean
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO RelPreguntaDiag(IdPregunta, IdEje, IdArea, IdHabilidad, IdOAH, IndicadorOAH) VALUES (" + IdPregunta.ToString + "," + IdEje.ToString + "," + IdArea.ToString + "," + IdHabilidad.ToString + "," + IdOAH.ToString + "," + IndicadorOAH.ToString + ")"

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MessageBox.Show("Error al guardar relación Diagnostico. Error: " + ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cn.Close()
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' PME variant of the same insert, with four values (question, axis, area, skill). It returns
    ''' True or False the same way and is the fallback for UpdateRelPregPME.
    ''' </summary>
    Public Shared Function GuardarRelPregPME(ByVal rutacn As String, ByVal IdPregunta As Long, ByVal IdEje As Long, ByVal IdArea As Long, ByVal IdHabilidad As Long) As Boolean
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO RelPreguntaPME(IdPregunta, IdEje, IdArea, IdHabilidad) VALUES (" + IdPregunta.ToString + "," + IdEje.ToString + "," + IdArea.ToString + "," + IdHabilidad.ToString + ")"

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MessageBox.Show("Error al guardar relación PME. Error: " + ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cn.Close()
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Writes one row of Curr, Diag and PME flags for the question, exactly as given.
    ''' PreguntaesTipo later reads one of these columns and turns it into a Boolean, so 0 reads back
    ''' as False and any other number as True.
    ''' </summary>
    Public Shared Function GuardarPreguntaBaseEnTipo(ByVal rutacn As String, ByVal IdPregunta As Long, ByVal Curr As Integer, ByVal Diag As Integer, ByVal PME As Integer) As Boolean
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO PreguntaBaseEnTipo(IdPregunta, Curr, Diag, PME) VALUES (" + IdPregunta.ToString + "," + Curr.ToString + "," + Diag.ToString + "," + PME.ToString + ")"


        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            MessageBox.Show("Error al guardar pregunta en tabla tipo. Error: " + ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cn.Close()
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Reads the column named by tipo (expected to be Curr, Diag or PME) for the question. Doubling
    ''' any backtick keeps tipo inside a single quoted identifier. With no matching row
    ''' ExecuteScalar gives Nothing, which converts to False. A NULL value cannot convert to
    ''' Boolean, and an unknown column name makes the server fail; both land in the Catch, show the
    ''' message and return False.
    ''' </summary>
    Public Shared Function PreguntaesTipo(ByVal idPregunta As Integer, ByVal tipo As String, ByVal rutacn As String) As Boolean
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim res As Boolean = False

        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT `" + Replace(tipo, "`", "``") + "` FROM PreguntaBaseEnTipo WHERE IdPregunta=@id "
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", idPregunta)
        Try
            cn.Open()
            ' The scalar comes back as an Object, and the conversion to Boolean relies on implicit
            ' conversion, as with the other typed assignments from ExecuteScalar in this file.
            res = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al verificar si la prueba es " + tipo + ". Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Loads the curricular relation rows for the question together with the names and details of
    ''' each referenced record. Every join is an inner join, so a relation row whose unit, OAE,
    ''' indicator, skill, OAH or OAH indicator has no match is dropped. An empty table can therefore
    ''' mean either no relation or a broken reference. On error the message is shown and res is
    ''' returned as it stands.
    ''' </summary>
    Public Shared Function CargaDatosTipoCurr(ByVal id As Integer, ByVal ruta As String) As DataTable
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim res As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        ' Several selected columns share the names Nombre or Detalle, so the order in this list is
        ' what tells the result columns apart.
        cmd.CommandText = "SELECT T.IdUnidad, U.Nombre, T.IdOAE, OAE.Nombre, OAE.Detalle, T.IdIndicador, IOAE.Nombre, IOAE.Detalle, T.IdHabilidad, H.Nombre, T.IdOAH, OAH.Nombre, OAH.Detalle, T.IndicadorOAH, IndicadorOAH.Nombre FROM RelPreguntaCurr T JOIN Unidades U ON U.IdUnidad=T.IdUnidad JOIN OAE ON OAE.IdOAE=T.IdOAE JOIN IndicadoresEvaluacion IOAE ON IOAE.IdIndicador=T.IdIndicador JOIN Habilidades H ON H.IdHabilidad=T.IdHabilidad JOIN OAH ON OAH.IdOAH=T.IdOAH JOIN IndicadorOAH ON IndicadorOAH.IdIndicador=T.IndicadorOAH where T.IdPregunta=@id"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            cn.Open()
            res.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar datos de pregunta Curr. Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
        End Try

        Return res
    End Function
    ''' <summary>
    ''' Diagnostic variant of CargaDatosTipoCurr: five inner joins (axis, area, skill, OAH, OAH
    ''' indicator). A missing lookup row drops the relation row in the same way, and an error
    ''' returns the table as it stands.
    ''' </summary>
    Public Shared Function CargaDatosTipoDiag(ByVal id As Integer, ByVal ruta As String) As DataTable
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim res As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT T.IdEje, Ejes.Nombre, T.IdArea, Areas.Nombre, T.IdHabilidad, H.Nombre, T.IdOAH, OAH.Nombre, OAH.Detalle, T.IndicadorOAH, IndicadorOAH.Nombre FROM RelPreguntaDiag T JOIN Ejes ON Ejes.IdEje=T.IdEje JOIN Areas ON Areas.IdArea=T.IdArea JOIN Habilidades H ON H.IdHabilidad=T.IdHabilidad JOIN OAH ON OAH.IdOAH=T.IdOAH JOIN IndicadorOAH ON IndicadorOAH.IdIndicador=T.IndicadorOAH where T.IdPregunta=@id"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            cn.Open()
            res.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar datos de pregunta Diag. Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
        End Try

        Return res
    End Function
    ''' <summary>
    ''' PME variant with three inner joins (axis, area, skill). It returns an empty table when the
    ''' question has no PME relation or a referenced record is missing.
    ''' </summary>
    Public Shared Function CargaDatosTipoPME(ByVal id As Integer, ByVal ruta As String) As DataTable
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim res As New DataTable
        cn.ConnectionString = ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        cmd.CommandText = "SELECT T.IdEje, Ejes.Nombre, T.IdArea, Areas.Nombre, T.IdHabilidad, H.Nombre FROM RelPreguntaPME T JOIN Ejes ON Ejes.IdEje=T.IdEje JOIN Areas ON Areas.IdArea=T.IdArea JOIN Habilidades H ON H.IdHabilidad=T.IdHabilidad where T.IdPregunta=@id"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            cn.Open()
            res.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar datos de pregunta PME. Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Takes every id as a String. It first counts the question's rows in RelPreguntaCurr. If any
    ''' exist, it updates all of them with the new values; if none exist, it inserts through
    ''' GuardarRelPregCurr. Example: IdPregunta "15" with no row gives a count of 0, so the strings
    ''' are converted to Long and a new row holds 15. A non-numeric string on that path fails the
    ''' conversion outside any Try, so the exception reaches the caller.
    ''' </summary>
    Public Shared Function UpdateRelPregCurr(ByVal Ruta As String, ByVal IdPregunta As String, ByVal IdUnidad As String, ByVal IdOAE As String, ByVal IdIndicador As String, ByVal IdHabilidad As String, ByVal IdOAH As String, ByVal IndicadorOAH As String) As Boolean
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = Ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim Res As Integer = 0
        cmd.CommandText = "SELECT count(IdPregunta) FROM RelPreguntaCurr where IdPregunta=@id"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", IdPregunta)
            cn.Open()
            ' COUNT comes back as an Object and is converted implicitly to Integer; it is never
            ' negative, so the two branches below cover every result.
            Res = cmd.ExecuteScalar
            ' The connection is closed after the count, which is why the update branch checks
            ' State and opens it again.
            cn.Close()
        Catch ex As Exception
            MsgBox("error al verificar la existencia de RelPreguntaCurr. Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
            Return False
        End Try
        If Res > 0 Then

            Try
                cmd.CommandText = "UPDATE RelPreguntaCurr SET IdUnidad =@IdUnidad, IdOAE=@IdOAE, IdIndicador=@IdIndicador, IdHabilidad=@IdHabilidad, IdOAH=@IdOAH, IndicadorOAH=@IndicadorOAH WHERE IdPregunta=@id"
                ' Clear removes the @id added for the count query, so it can be added again along
                ' with the new values without a duplicate name.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", IdPregunta)
                cmd.Parameters.AddWithValue("@IdUnidad", IdUnidad)
                cmd.Parameters.AddWithValue("@IdOAE", IdOAE)
                cmd.Parameters.AddWithValue("@IdIndicador", IdIndicador)
                cmd.Parameters.AddWithValue("@IdHabilidad", IdHabilidad)
                cmd.Parameters.AddWithValue("@IdOAH", IdOAH)
                cmd.Parameters.AddWithValue("@IndicadorOAH", IndicadorOAH)
                If cn.State = ConnectionState.Closed Then
                    cn.Open()
                End If

                cmd.ExecuteNonQuery()

                ' Closing is checked against State so the connection is left closed on success as
                ' well as in the Catch below.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If

            Catch ex As Exception
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
                MessageBox.Show("No se pudo actualizar tabla RelPreguntaCurr . Error: " + ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try

        ElseIf Res = 0 Then

            Return GuardarRelPregCurr(Ruta, IdPregunta, IdUnidad, IdOAE, IdIndicador, IdHabilidad, IdOAH, IndicadorOAH)

        End If

        ' Reached only after a successful UPDATE, so it returns True whether the statement changed
        ' one row or several.
        Return True
    End Function

    ''' <summary>
    ''' Diagnostic counterpart of UpdateRelPregCurr. It counts the question's rows, updates them all
    ''' if there are any, and otherwise falls back to GuardarRelPregDiag with the strings converted
    ''' to Long.
    ''' </summary>
    Public Shared Function UpdateRelPregDiag(ByVal Ruta As String, ByVal IdPregunta As String, ByVal IdEje As String, ByVal IdArea As String, ByVal IdHabilidad As String, ByVal IdOAH As String, ByVal IndicadorOAH As String) As Boolean
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = Ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim Res As Integer = 0
        cmd.CommandText = "SELECT count(IdPregunta) FROM RelPreguntaDiag where IdPregunta=@id"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", IdPregunta)
            cn.Open()
            Res = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("error al verificar la existencia de RelPreguntaDiag. Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
            Return False
        End Try
        If Res > 0 Then

            Try
                cmd.CommandText = "UPDATE RelPreguntaDiag SET IdEje=@IdEje, IdArea=@IdArea, IdHabilidad=@IdHabilidad, IdOAH=@IdOAH, IndicadorOAH=@IndicadorOAH WHERE IdPregunta=@id"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", IdPregunta)
                cmd.Parameters.AddWithValue("@IdEje", IdEje)
                cmd.Parameters.AddWithValue("@IdArea", IdArea)
                cmd.Parameters.AddWithValue("@IdHabilidad", IdHabilidad)
                cmd.Parameters.AddWithValue("@IdOAH", IdOAH)
                cmd.Parameters.AddWithValue("@IndicadorOAH", IndicadorOAH)
                If cn.State = ConnectionState.Closed Then
                    cn.Open()
                End If

                cmd.ExecuteNonQuery()

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If

            Catch ex As Exception
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
                MessageBox.Show("No se pudo actualizar tabla RelPreguntaDiag . Error: " + ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try

        ElseIf Res = 0 Then

            ' The string ids are narrowed to Long for this call, so text that is not a number
            ' throws here instead of returning False.
            Return GuardarRelPregDiag(Ruta, IdPregunta, IdEje, IdArea, IdHabilidad, IdOAH, IndicadorOAH)

        End If

        Return True
    End Function
    ''' <summary>
    ''' PME counterpart that checks and then updates or inserts, setting only axis, area and skill.
    ''' It returns False when the count or the update fails, and otherwise returns True or the
    ''' result of GuardarRelPregPME.
    ''' </summary>
    Public Shared Function UpdateRelPregPME(ByVal Ruta As String, ByVal IdPregunta As String, ByVal IdEje As String, ByVal IdArea As String, ByVal IdHabilidad As String) As Boolean
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter

        cn.ConnectionString = Ruta
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim Res As Integer = 0
        cmd.CommandText = "SELECT count(IdPregunta) FROM RelPreguntaPME where IdPregunta=@id"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", IdPregunta)
            cn.Open()
            Res = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("error al verificar la existencia de RelPreguntaPME. Error: " + ErrorToString, vbCritical, "Error")
            cn.Close()
            Return False
        End Try
        If Res > 0 Then

            Try
                ' Without a LIMIT, every RelPreguntaPME row for the question receives the same
                ' axis, area and skill.
                cmd.CommandText = "UPDATE RelPreguntaPME SET IdEje=@IdEje, IdArea=@IdArea, IdHabilidad=@IdHabilidad WHERE IdPregunta=@id"
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@id", IdPregunta)
                cmd.Parameters.AddWithValue("@IdEje", IdEje)
                cmd.Parameters.AddWithValue("@IdArea", IdArea)
                cmd.Parameters.AddWithValue("@IdHabilidad", IdHabilidad)
                If cn.State = ConnectionState.Closed Then
                    cn.Open()
                End If

                cmd.ExecuteNonQuery()

                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If

            Catch ex As Exception
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
                MessageBox.Show("No se pudo actualizar tabla RelPreguntaPME . Error: " + ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try

        ElseIf Res = 0 Then

            Return GuardarRelPregPME(Ruta, IdPregunta, IdEje, IdArea, IdHabilidad)

        End If

        Return True
    End Function

#End Region 'Relacion Preguntas Curr, Diag, PME 2018


End Class
