' Looks up units, questions, axes (Ejes), skills (Habilidades) and their links to subjects in a
' MySQL database. Each query is a distinct SELECT and yields a single value, a table or an
' autocomplete list. Every method follows one sequence on the shared cn and cmd: assign the passed
' connection string, attach the command, replace its text and parameters, open, execute, and
' close. Because every method rewrites the same command, one call must finish before the next
' starts. A failure shows a dialog and returns a default instead of throwing: an empty table or
' collection, "", 0 or False, the same values a caller gets for no data.
Imports MySql.Data.MySqlClient

Partial Public Class ConexionDB

#Region "Carga de Semestres de Unidades"
    ''' <summary>
    ''' Returns a table with a single Semestre column holding one row per distinct semester of the
    ''' relation idrel. The table is created before the Try, so the caller gets an empty table
    ''' rather than Nothing when the query fails.
    ''' </summary>
    Public Shared Function loadSemestres(ByVal rutacn As String, ByVal idrel As Integer) As DataTable

        Dim dt As New DataTable
        ' The connection string is reassigned on every call, so each call reaches whatever
        ' database rutacn names; it must be set before cn.Open. CommandTimeout is in seconds, so a
        ' slow query is allowed to run for a very long time.
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT DISTINCT Semestre FROM Unidades WHERE IdRel=@idrel"
        ' The command is reused by every method here, so the previous call's parameters must be
        ' removed before adding @idrel; otherwise the old ones would stay attached.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idrel", idrel)
        Try
            cn.Open()
            ' Load reads the whole reader into the table and infers the columns from the result
            ' set.
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los semestres disponibles en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            ' Close is repeated here so that a failure after Open does not leave the connection
            ' open for the next method.
            cn.Close()
        End Try
        Return dt

    End Function

    ''' <summary>
    ''' Builds an autocomplete list from the Nombre of every unit in relation idrel. There is no
    ''' DISTINCT, so duplicate names are added as often as they occur.
    ''' </summary>
    Public Shared Function autocompletar_unidad(ByVal rutacn As String, ByVal idrel As Integer) As AutoCompleteStringCollection

        Dim dt As New DataTable
        Dim datos As New AutoCompleteStringCollection
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT Nombre FROM Unidades WHERE Idrel=@idrel"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@idrel", idrel)
        Try
            cn.Open()
            dt.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar las asignaturas existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            ' Returning here skips the copy loop, so a failed query yields an empty collection.
            Return datos
        End Try
        For Each row As DataRow In dt.Rows
            ' Convert.ToString turns a NULL Nombre (DBNull) into an empty string, so NULL names
            ' become "" entries rather than raising an error.
            datos.Add(Convert.ToString(row.Item("Nombre")))
        Next
        Return datos

    End Function

#End Region

#Region "Select id asig"
    ''' <summary>
    ''' Assigning to the function name sets the return value early, so every Exit Function below
    ''' returns "" unless the lookup succeeded.
    ''' </summary>
    Public Shared Function nombre_pregunta(ByVal id As Integer, ByVal rutacn As String) As String
        nombre_pregunta = ""
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM PreguntasBase WHERE IdPregunta=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            ' Open is called only when the connection is Closed, because opening an already open
            ' connection throws.
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                ' When no question has this id, ExecuteScalar returns Nothing and .ToString
                ' throws. The inner Catch then shows a dialog and the function returns "". A NULL
                ' Nombre comes back as DBNull, whose ToString is "".
                nombre_pregunta = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Exit Function
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Reads the Diag flag of question id. A missing row gives Nothing, which CType turns into
    ''' False with no dialog. A DBNull value cannot be converted, so it falls into the inner Catch
    ''' and also returns False.
    ''' </summary>
    Public Shared Function diag_pregunta(ByVal id As Integer, ByVal rutacn As String) As Boolean
        Dim resultado As Integer = 0
        Dim diag As Boolean = False
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Diag FROM PreguntasBase WHERE IdPregunta=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                ' Conversion to Boolean treats a nonzero number as True, so a stored 1 yields True
                ' and 0 yields False.
                diag = CType(cmd.ExecuteScalar, Boolean)
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return diag
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return diag
        End Try
        Return diag
    End Function

    ''' <summary>
    ''' Returns the axis name for ideje from Ejes, or "" when the axis is missing or the query
    ''' fails; the flow matches nombre_pregunta.
    ''' </summary>
    Public Shared Function nombre_eje(ByVal ideje As Integer, ByVal rutacn As String) As String
        nombre_eje = ""
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM Ejes WHERE IdEje=@eje"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", ideje)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre_eje = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try
    End Function


    ''' <summary>
    ''' Same lookup against EjesPTU. This table's key column is IdEjes, not IdEje as in Ejes.
    ''' </summary>
    Public Shared Function nombre_ejePTU(ByVal ideje As Integer, ByVal rutacn As String) As String
        nombre_ejePTU = ""
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM EjesPTU WHERE IdEjes=@eje"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", ideje)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre_ejePTU = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Same lookup against EjesUniversitario, which is also keyed by IdEjes.
    ''' </summary>
    Public Shared Function nombre_ejeUniversitario(ByVal ideje As Integer, ByVal rutacn As String) As String
        nombre_ejeUniversitario = ""
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM EjesUniversitario WHERE IdEjes=@eje"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", ideje)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre_ejeUniversitario = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Finds the subject (IdAsignatura) that an axis belongs to by going from the axis through its
    ''' relations in EjesEnRel to RelAsigGrad.
    ''' </summary>
    Public Shared Function asig_eje(ByVal ideje As Integer, ByVal rutacn As String) As Integer
        Dim asignatura As Integer = 0
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            ' If the axis is linked to relations of several subjects, the query returns several
            ' rows. ExecuteScalar keeps only the first, and with no ORDER BY which one comes first
            ' is not fixed.
            cmd.CommandText = "SELECT distinct IdAsignatura FROM Ejes, EjesEnRel, RelAsigGrad WHERE Ejes.IdEje=EjesEnRel.IdEje and Ejes.IdEje=@eje and RelAsigGrad.IdRel=EjesEnRel.IdRel"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@eje", ideje)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                ' The value is turned into a string and implicitly back into an Integer. A missing
                ' axis gives Nothing, whose ToString throws, so the caller receives 0.
                asignatura = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error al obtener IdAsignatura. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return asignatura
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos(IdAsignatura). Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return asignatura
        End Try
        Return asignatura

    End Function

    ''' <summary>
    ''' Returns the axis linked to an OAE in RelEjesOAE. Only the first row is used when several
    ''' axes match.
    ''' </summary>
    Public Shared Function ideje_oae(ByVal oae As Integer, ByVal rutacn As String) As Integer
        Dim ideje As Integer = 0
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT DISTINCT R.IdEje FROM RelEjesOAE R WHERE R.IdOAE=@oae"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oae", oae)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                ' Implicit conversion of Nothing to Integer gives 0, so an OAE with no axis
                ' returns 0 without a dialog, the same value as on error.
                ideje = cmd.ExecuteScalar
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return ideje
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ideje
        End Try
        Return ideje
    End Function

    ''' <summary>
    ''' Same lookup as ideje_oae but reads IdArea from RelAreasOAE. A missing link yields 0.
    ''' </summary>
    Public Shared Function idarea_oae(ByVal oae As Integer, ByVal rutacn As String) As Integer
        Dim idarea As Integer = 0
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT DISTINCT R.IdArea FROM RelAreasOAE R WHERE R.IdOAE=@oae"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@oae", oae)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                idarea = cmd.ExecuteScalar
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return idarea
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return idarea
        End Try
        Return idarea
    End Function
    ''' <summary>
    ''' Reports whether subject asig has at least one axis with IdEje above 1 and PME equal to '0'.
    ''' For example, a subject linked to axes 1 and 5, with axis 5 having PME '0', counts 1 and
    ''' returns True; a subject linked only to axis 1 counts 0 and returns False.
    ''' </summary>
    Public Shared Function contarEjesAsig(ByVal rutacn As String, ByVal asig As Integer) As Boolean
        Dim resultado As Integer = 0

        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        ' COUNT counts joined rows, so an axis reached through two relations counts twice. Only
        ' zero versus nonzero matters to the result.
        cmd.CommandText = "SELECT COUNT(E.IdEje) AS Buscar FROM Ejes E INNER JOIN EjesEnRel ER ON E.IdEje = ER.IdEje INNER JOIN RelAsigGrad R ON ER.IdRel = R.IdRel INNER JOIN Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE E.IdEje > 1 AND E.PME = '0' AND A.IdAsignatura = @asig"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", asig)

            cn.Open()
            ' COUNT always returns exactly one row, so ExecuteScalar never gives Nothing here. Its
            ' 64-bit result is implicitly narrowed to Integer.
            resultado = cmd.ExecuteScalar
            cn.Close()
            If resultado > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox("Se produjo un error al Buscar ejes existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the subject has at least one skill with IdHabilidad above 1, linked through
    ''' HabsEnRel and RelAsigGrad. An error shows a dialog and returns False.
    ''' </summary>
    Public Shared Function contarHabAsig(ByVal rutacn As String, ByVal asig As Integer) As Boolean
        Dim resultado As Integer = 0

        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        cmd.CommandText = " SELECT COUNT(*) AS Buscar From Habilidades H INNER Join HabsEnRel HR ON H.IdHabilidad = HR.IdHabilidad INNER Join RelAsigGrad R ON HR.IdRel = R.IdRel INNER Join Asignaturas A ON R.IdAsignatura = A.IdAsignatura WHERE H.IdHabilidad > 1 AND A.IdAsignatura =@asig"
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@asig", asig)

            cn.Open()
            ' As in contarEjesAsig, COUNT(*) always yields one row, so a subject with no matching
            ' skills gives 0 and False rather than an error.
            resultado = cmd.ExecuteScalar
            cn.Close()
            If resultado > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox("Se produjo un error al Buscar Habiidades existentes en la base de datos. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest IdEje in Ejes. On an empty table MAX yields NULL, and converting DBNull
    ''' to Integer throws. The Catch then shows a dialog and highid keeps its default 0.
    ''' </summary>
    Public Shared Function maxIdEje(ByVal rutacn As String) As Integer
        Dim highid As Integer
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT MAX(IdEje) AS Maximo FROM Ejes"
        Try
            cn.Open()
            ' This query has no placeholders, so the parameters are not cleared before it runs.
            highid = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al buscar úlitmo Eje ingresado. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return highid
    End Function

    ''' <summary>
    ''' Same as maxIdEje for IdHabilidad in Habilidades. An empty table or a failure returns 0.
    ''' </summary>
    Public Shared Function maxIdHab(ByVal rutacn As String) As Integer
        Dim highid As Integer
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT MAX(IdHabilidad) AS Maximo FROM Habilidades"
        Try
            cn.Open()
            highid = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al buscar última Habilidad ingresada. Error: " & ErrorToString, MsgBoxStyle.Critical, "Error")
            cn.Close()
        End Try

        Return highid
    End Function

    ''' <summary>
    ''' Returns the skill name for idhab from Habilidades, or "" when the skill is missing or the
    ''' query fails. The flow matches nombre_eje.
    ''' </summary>
    Public Shared Function nombre_habilidad(ByVal idhab As Integer, ByVal rutacn As String) As String
        nombre_habilidad = ""
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM Habilidades WHERE IdHabilidad=@idhab"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idhab", idhab)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre_habilidad = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Same lookup against HabilidadesPTU, which is keyed by IdHabilidades rather than IdHabilidad.
    ''' </summary>
    Public Shared Function nombre_habilidadPTU(ByVal idhab As Integer, ByVal rutacn As String) As String
        nombre_habilidadPTU = ""
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM HabilidadesPTU WHERE IdHabilidades=@idhab"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idhab", idhab)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre_habilidadPTU = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Same lookup against HabilidadesUniversitario, also keyed by IdHabilidades.
    ''' </summary>
    Public Shared Function nombre_habilidadUniversitaria(ByVal idhab As Integer, ByVal rutacn As String) As String
        nombre_habilidadUniversitaria = ""
        cn.ConnectionString = rutacn : cmd.Connection = cn : cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM HabilidadesUniversitario WHERE IdHabilidades=@idhab"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idhab", idhab)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre_habilidadUniversitaria = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try
    End Function
#End Region

End Class
