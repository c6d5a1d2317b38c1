' Looks up single values by id in a MySQL database: names, details and keys of OAE, OAH,
' evaluation indicators, subejes, areas and units, plus unit numbers, semesters and relation ids.
' Every function follows one pattern on the shared cn connection and cmd command of ConexionDB:
' point cn at the caller's connection string, reset cmd's text and parameters, open cn if it is
' closed, read one value with ExecuteScalar and close cn again. Because cn and cmd are shared
' fields, each call replaces the command text and parameters left by the previous call. Errors
' raised inside the Try blocks are not passed on: they show a MessageBox and the function returns
' its starting value, an empty string or 0.
Imports MySql.Data.MySqlClient
Imports MySql.Data
Imports System.IO.Path
Imports System.Management
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class ConexionDB

    ''' <summary>
    ''' Returns the IdAsignatura of the RelAsigGrad row with the given IdRel, as text, or "" when
    ''' the lookup fails.
    ''' </summary>
    Public Shared Function id_asig(ByVal idrel As Integer, ByVal rutacn As String) As String
        Dim id As String = ""
        ' This assignment and the two after it sit outside the Try, so an exception they raise
        ' reaches the caller instead of a MessageBox.
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        ' MySQL command timeouts are in seconds, so 999999 allows a query to run for about 11.6
        ' days (999999 / 86400) before it is abandoned.
        cmd.CommandTimeout = 999999
        Try
            ' The id is bound as a parameter, and Parameters.Clear must come first because the
            ' shared cmd still holds the parameters of the previous lookup.
            cmd.CommandText = "SELECT IdAsignatura FROM RelAsigGrad R WHERE R.IdRel=@idrel"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idrel", idrel)
            ' The connection is opened only when closed, so a connection left open by another
            ' caller is reused and then closed at the end of this one.
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                ' ExecuteScalar returns the first column of the first row; when no row matches it
                ' returns Nothing, ToString then throws, and the inner Catch returns "". A NULL
                ' column arrives as DBNull, whose ToString is "", so that case returns "" with no
                ' message.
                id = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                ' ErrorToString() without an argument gives the message of the current Err, which
                ' the Catch has just filled.
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return id
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return id
        End Try
        Return id
    End Function

    ''' <summary>
    ''' Same lookup pattern as id_asig, returning the Nombre of the OAE row with the given IdOAE, or
    ''' "" when the row is missing or the query fails.
    ''' </summary>
    Public Shared Function nombre_oae(ByVal idoae As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM OAE WHERE IdOAE=@idoae"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idoae", idoae)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function
    ''' <summary>
    ''' Returns the Detalle text of an OAE with line breaks turned into spaces, so the result fits
    ''' on a single line.
    ''' </summary>
    Public Shared Function detalle_oae(ByVal idoae As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            ' The VB string passes a backslash and an n to MySQL, which under its default escape
            ' handling reads '\n' as a newline character; so "línea 1" + newline + "línea 2" comes
            ' back as "línea 1 línea 2". Carriage returns are not replaced.
            cmd.CommandText = "SELECT replace(Detalle,'\n',' ') FROM OAE WHERE IdOAE=@idoae"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idoae", idoae)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function


    ''' <summary>
    ''' Builds a label for an OAE from its unit, subject and grade by following RelUnidadOAE to
    ''' Unidades, then RelAsigGrad to Asignaturas and Grados.
    ''' </summary>
    Public Shared Function avanzado_oae(ByVal idoae As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            ' For unit "Unidad 2", subject "Historia" and grade "3°" the result is "Unidad 2,
            ' Historia - 3°". MySQL CONCAT returns NULL if any part is NULL, which reaches VB as
            ' DBNull and becomes "".
            cmd.CommandText = "SELECT CONCAT(U.Nombre,', ',A.Nombre,' - ',G.Nombre) AS Detalle FROM Unidades U INNER JOIN RelUnidadOAE R ON U.IdUnidad = R.IdUnidad INNER JOIN RelAsigGrad RG ON RG.IdRel =U.IdRel INNER JOIN Asignaturas A ON A.IdAsignatura =RG.IdAsignatura INNER JOIN Grados G ON G.IdGrado = RG.IdGrado WHERE R.IdOAE =@idoae"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idoae", idoae)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                ' When the OAE is linked to several units the join yields several rows, and
                ' ExecuteScalar keeps only the first; with no ORDER BY, which row comes first is
                ' up to the server.
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function
    ''' <summary>
    ''' Returns the Nombre of an evaluation indicator by IdIndicador, or "" when it is missing or
    ''' the query fails.
    ''' </summary>
    Public Shared Function indicador_nombre(ByVal indicador As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM IndicadoresEvaluacion WHERE IdIndicador=@ind"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ind", indicador)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function

    Public Shared Function OAH_nombre(ByVal OAH As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM OAH WHERE IdOAH=@ind"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ind", OAH)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function
    ''' <summary>
    ''' Returns the Detalle of an OAH row as stored, without the newline replacement that
    ''' detalle_oae applies.
    ''' </summary>
    Public Shared Function OAH_detalle(ByVal OAH As Integer, ByVal rutacn As String) As String
        Dim detalle As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Detalle FROM OAH WHERE IdOAH=@ind"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ind", OAH)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                detalle = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return detalle
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return detalle
        End Try
        Return detalle
    End Function


    ''' <summary>
    ''' Returns the Detalle of an evaluation indicator, with the same empty-string results as
    ''' indicador_nombre.
    ''' </summary>
    Public Shared Function indicador_detalle(ByVal indicador As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Detalle FROM IndicadoresEvaluacion WHERE IdIndicador=@ind"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ind", indicador)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function
    ''' <summary>
    ''' Returns the Clave of a subeje as text, with "0" standing in when the column is NULL.
    ''' </summary>
    Public Shared Function clave_Subeje(ByVal idsubeje As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            ' IFNULL covers only a NULL Clave on an existing row; a missing IdSubeje still yields
            ' no row, so the inner Catch returns "" instead of "0".
            cmd.CommandText = "SELECT IFNULL(Clave,'0') FROM Subejes WHERE IdSubeje=@idsubeje"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idsubeje", idsubeje)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                If cn.State = ConnectionState.Open Then cn.Close()
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function
    ''' <summary>
    ''' Returns the Nombre of a subeje by IdSubeje, or "" when it is missing or the query fails.
    ''' </summary>
    Public Shared Function nombre_Subeje(ByVal idsubeje As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM Subejes WHERE IdSubeje=@idsubeje"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@idsubeje", idsubeje)
            If cn.State = ConnectionState.Closed Then cn.Open()
            Try
                nombre = cmd.ExecuteScalar.ToString
            Catch ex As Exception
                If cn.State = ConnectionState.Open Then cn.Close()
                MessageBox.Show("Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return nombre
            End Try
            If cn.State = ConnectionState.Open Then cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("No se pudo completar la operación, intente de verificar la conexión a la base de datos. Error: " & ErrorToString(), "Fallo conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        Return nombre
    End Function
    ''' <summary>
    ''' Returns the Nombre of an entry in Areas; unlike the functions above it has a single Try
    ''' around both the setup and the query, so every failure gets the same short message.
    ''' </summary>
    Public Shared Function nombre_area(ByVal id As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM Areas WHERE IdArea=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            ' A missing IdArea makes ExecuteScalar return Nothing, so ToString throws and the
            ' Catch returns "".
            nombre = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        ' Reached only when the query succeeded; the Catch has already closed the connection on
        ' the error path.
        If cn.State = ConnectionState.Open Then cn.Close()
        Return nombre
    End Function
    ''' <summary>
    ''' Same lookup as nombre_area against the AreasPTU table, keyed by IdArea.
    ''' </summary>
    Public Shared Function nombre_areaPTU(ByVal id As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM AreasPTU WHERE IdArea=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            nombre = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return nombre
    End Function

    ''' <summary>
    ''' Same lookup as nombre_area against the AreasUniversitario table, keyed by IdArea.
    ''' </summary>
    Public Shared Function nombre_areaUniversitario(ByVal id As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM AreasUniversitario WHERE IdArea=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            nombre = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return nombre
    End Function

    ''' <summary>
    ''' Returns the Nombre of a unit by IdUnidad, or "" when the unit is missing or the query fails.
    ''' </summary>
    Public Shared Function nombre_unidad(ByVal id As Integer, ByVal rutacn As String) As String
        Dim nombre As String = ""
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Nombre FROM Unidades WHERE IdUnidad=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            nombre = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return nombre
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return nombre
    End Function
    ''' <summary>
    ''' Returns the IdRel of a unit as an Integer; the value is read as text and converted with CInt
    ''' when returning.
    ''' </summary>
    Public Shared Function idrel_unidad(ByVal id As Integer, ByVal rutacn As String) As Integer
        Dim an As String = "0"
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT IdRel FROM Unidades WHERE IdUnidad=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            ' A missing unit makes ToString throw on Nothing, so the Catch returns CInt("0"),
            ' which is 0.
            an = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return CInt(an)
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return CInt(an)
    End Function
    ''' <summary>
    ''' Returns the Numero column of a unit as an Integer, 0 when the lookup fails.
    ''' </summary>
    Public Shared Function numero_unidad(ByVal id As Integer, ByVal rutacn As String) As Integer
        Dim numero As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Numero FROM Unidades WHERE IdUnidad=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            ' CInt(Nothing) is 0 in VB, so a missing unit returns 0 without a message, while a
            ' NULL Numero arrives as DBNull, CInt throws, and the Catch shows the error before
            ' returning 0.
            numero = CInt(cmd.ExecuteScalar())
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return numero
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return numero
    End Function

    ''' <summary>
    ''' Returns the Semestre of a unit as an Integer; missing rows and NULL values behave as in
    ''' numero_unidad.
    ''' </summary>
    Public Shared Function semestre_unidad(ByVal id As Integer, ByVal rutacn As String) As Integer
        Dim numero As Integer = 0
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            cmd.CommandText = "SELECT Semestre FROM Unidades WHERE IdUnidad=@id"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            ' Same conversion as numero_unidad: no row gives 0 silently, a NULL Semestre gives a
            ' MessageBox and 0.
            numero = CInt(cmd.ExecuteScalar())
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return numero
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return numero
    End Function
    ''' <summary>
    ''' Returns the IdUnidad linked to an OAE through RelUnidadOAE, or 0 when none is linked or the
    ''' query fails.
    ''' </summary>
    Public Shared Function unidad_oae(ByVal id As Integer, ByVal rutacn As String) As Integer
        Dim idunidad As String = "0"
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Try
            ' The comma join with the condition in WHERE acts as an inner join; an OAE linked to
            ' several units yields several rows and only the first is kept.
            cmd.CommandText = "SELECT U.IdUnidad FROM Unidades U, RelUnidadOAE R WHERE R.IdOAE=@id AND U.IdUnidad=R.IdUnidad"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            If cn.State = ConnectionState.Closed Then cn.Open()
            idunidad = cmd.ExecuteScalar.ToString
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then cn.Close()
            MessageBox.Show("Error: " & ErrorToString(), " Falló la conexión a la base de datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On failure idunidad still holds its starting "0", so the function returns 0.
            Return CInt(idunidad)
        End Try
        If cn.State = ConnectionState.Open Then cn.Close()
        Return CInt(idunidad)
    End Function


End Class
