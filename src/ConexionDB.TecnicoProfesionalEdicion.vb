' Shared helpers on ConexionDB that add, rename, switch on or off, look up and list rows in a
' chain of related MySQL tables: TP_Especialidad holds IDTP_SE, TP_Mención holds IDTP_Esp,
' TP_Modulo holds IDTP_Esp and IDTP_Men, TP_AprendizajeEsperado holds IDTP_Mod,
' TP_CriteriosEvaluación holds TP_IDAE, and TP_OA holds IDTP_Mod and Tipo. Each database method
' puts the given connection string on the shared cn, points the shared cmd at it, and opens and
' closes cn around every statement (the OA lists leave that to the shared da). Because cn, cmd and
' da are shared by all these methods, calls must run one at a time, and each method sets its own
' command text and parameters before running. The lookup methods return an existing id or 0, using
' the same fields as the matching insert. Failures are absorbed: inserts and lookups return 0,
' edits return False, and the list loaders show a message box and return what they hold.
Imports MySql.Data.MySqlClient


Partial Public Class ConexionDB

    Public Shared Function InsertaEspecialidad(ByVal rutacn As String, ByVal texto As String, ByVal IDTP_SE As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO TP_Especialidad(Nombre, IDTP_SE) VALUES(@Nombre, " & IDTP_SE.ToString & ")"
        ' cmd is shared, so parameters left by the previous call must be removed before this one's
        ' are added.
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", texto.ToString)
        Dim Id As Integer
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            Id = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            ' Id is still 0 if Open or the insert threw. If only Close failed, the id already read
            ' is returned without the read-back.
            cn.Close()
            Return Id
        End Try
        ' The new id is taken from the insert above and confirmed in a second round trip by
        ' reading its row back. If the row is not found the read gives Nothing and 0 is returned.
        cmd.CommandText = "SELECT IDTP_Esp FROM TP_Especialidad WHERE IDTP_Esp = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", Id)
        Try
            cn.Open()
            ' The Object from ExecuteScalar is converted to Integer on assignment.
            Id = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            ' If the read-back throws, Id keeps the value taken from LastInsertedId.
            cn.Close()
        End Try

        Return Id
    End Function
    ''' <summary>
    ''' Adds a mención under especialidad IDTP_Esp, with the same insert, read-back and 0-on-failure
    ''' flow as InsertaEspecialidad.
    ''' </summary>
    Public Shared Function InsertaMención(ByVal rutacn As String, ByVal texto As String, ByVal IDTP_Esp As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO TP_Mención(Nombre, IDTP_Esp) VALUES(@Nombre, " & IDTP_Esp.ToString & ")"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", texto.ToString)
        Dim Id As Integer
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            Id = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            Return Id
        End Try
        ' As in InsertaEspecialidad, the id comes from the insert and is read back, or 0 if none
        ' can be read.
        cmd.CommandText = "SELECT IDTP_Men FROM TP_Mención WHERE IDTP_Men = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", Id)
        Try
            cn.Open()
            Id = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try

        Return Id
    End Function
    Public Shared Function InsertaModulo(ByVal rutacn As String, ByVal texto As String, ByVal IdGrado As Integer, ByVal IDTP_Esp As Integer, ByVal IDTP_Men As Integer, Optional horas As Integer = 2) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO TP_Modulo(Horas, Nombre, IdGrado, IDTP_Esp, IDTP_Men) VALUES(" & horas.ToString & ", @Nombre, " & IdGrado.ToString & ", " & IDTP_Esp.ToString & ", " & IDTP_Men.ToString & ")"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", texto.ToString)
        Dim Id As Integer
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            Id = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            Return Id
        End Try
        ' The id comes from the insert and is read back, or 0 if none can be read.
        cmd.CommandText = "SELECT IDTP_Mod FROM TP_Modulo WHERE IDTP_Mod = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", Id)
        Try
            cn.Open()
            Id = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try

        Return Id
    End Function
    ''' <summary>
    ''' Looks up a module by name within one especialidad and mención pair; IdGrado and Horas are
    ''' not compared. A database error also yields 0, so 0 cannot tell absence from failure.
    ''' </summary>
    Public Shared Function ValidaModulo(ByVal rutacn As String, ByVal texto As String, ByVal IDTP_Esp As Integer, ByVal IDTP_Men As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        Dim Id As Integer = 0
        cmd.CommandTimeout = 999999
        ' LIKE with no wildcards in the query matches the whole name, and a % or _ inside texto
        ' is escaped so it matches literally. Only the first matching id is returned.
        cmd.CommandText = "SELECT IDTP_Mod FROM TP_Modulo where Nombre like @Nombre and IDTP_Esp = " & IDTP_Esp.ToString & " and IDTP_Men = " & IDTP_Men.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", sinComodines(texto.ToString))
        Try
            cn.Open()
            Id = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try

        Return Id
    End Function
    ''' <summary>
    ''' Renames a sector. It returns True unless an exception is thrown; the affected-row count is
    ''' not read, so an id with no row still gives True.
    ''' </summary>
    Public Shared Function EditaSectorEconomico(ByVal rutacn As String, ByVal texto As String, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_SectorEconomico SET Nombre=@Nombre where IDTP_SE = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", texto.ToString)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function

    ''' <summary>
    ''' Sets the Activo flag of one sector. Only TP_SectorEconomico is updated; especialidades under
    ''' it keep their own Activo values.
    ''' </summary>
    Public Shared Function ActivaSectorEconomico(ByVal rutacn As String, ByVal Activo As Boolean, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_SectorEconomico SET Activo=@Activo where IDTP_SE = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Activo", Activo)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function

    ''' <summary>
    ''' Renames an especialidad. It returns False only on an exception, not when no row has that id.
    ''' </summary>
    Public Shared Function EditaEspecialidad(ByVal rutacn As String, ByVal texto As String, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_Especialidad SET Nombre=@Nombre where IDTP_Esp = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", texto.ToString)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function

    ''' <summary>
    ''' Sets Activo on one especialidad row only, returning False only when the update throws.
    ''' </summary>
    Public Shared Function ActivaEspecialidad(ByVal rutacn As String, ByVal Activo As Boolean, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_Especialidad SET Activo=@Activo where IDTP_Esp = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Activo", Activo)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function


    ''' <summary>
    ''' Renames a mención, with the same True-unless-exception result as the other edits.
    ''' </summary>
    Public Shared Function EditaMención(ByVal rutacn As String, ByVal texto As String, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_Mención SET Nombre=@Nombre where IDTP_Men = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", texto.ToString)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function
    ''' <summary>
    ''' Switches Activo for one mención row; modules pointing at it are not touched.
    ''' </summary>
    Public Shared Function ActivaMención(ByVal rutacn As String, ByVal Activo As Boolean, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_Mención SET Activo=@Activo where IDTP_Men = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Activo", Activo)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function

    ''' <summary>
    ''' Renames a module; Horas, grade and parents stay as they are.
    ''' </summary>
    Public Shared Function EditaModulo(ByVal rutacn As String, ByVal texto As String, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_Modulo SET Nombre=@Nombre where IDTP_Mod = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Nombre", texto.ToString)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function

    ''' <summary>
    ''' Switches Activo for one module row; its aprendizajes and OA rows are not touched.
    ''' </summary>
    Public Shared Function ActivaModulo(ByVal rutacn As String, ByVal Activo As Boolean, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_Modulo SET Activo=@Activo where IDTP_Mod = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Activo", Activo)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function
    ''' <summary>
    ''' Lists every aprendizaje esperado of a module, active or not, ordered by Clave. When the
    ''' module has none, the row whose TP_IDAE is 1 is returned instead, so the caller never gets an
    ''' empty result unless loading fails.
    ''' </summary>
    Public Shared Function loadAE(ByVal rutacn As String, ByVal IDTP_Mod As Integer) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT AE.TP_IDAE, AE.Clave, AE.Detalle, AE.Activo " & _
                           "FROM TP_AprendizajeEsperado as AE " & _
                           "WHERE AE.IDTP_Mod =  @IDTP_Mod " & _
                           "ORDER BY AE.Clave ASC"
        Try
            cn.Open()
            ' Parameters are reset inside the Try, after Open, so a failed Open leaves the
            ' previous call's parameters on cmd.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@IDTP_Mod", IDTP_Mod)
            tabla.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            ' On an error the table is returned at once, empty or partly filled, and the fallback
            ' query is skipped.
            MsgBox("Se produjo un error al cargar AE en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return tabla
        End Try
        ' Example: module 7 with no aprendizajes gives zero rows here, so the table is filled with
        ' the single row keyed 1, if that row exists.
        If tabla.Rows.Count < 1 Then
            cmd.CommandText = "SELECT AE.TP_IDAE, AE.Clave, AE.Detalle, AE.Activo " & _
                               "FROM TP_AprendizajeEsperado as AE " & _
                               "WHERE AE.TP_IDAE =  1 " & _
                               "ORDER BY AE.Clave ASC"
            Try
                cn.Open()
                ' The fallback query uses a literal key, so the module parameter is cleared and
                ' none is added.
                cmd.Parameters.Clear()
                ' Load fills the same DataTable whose columns came from the first, empty load, so
                ' the fallback row lands in the same four columns.
                tabla.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar AE en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try

        End If
        Return tabla
    End Function

    ''' <summary>
    ''' Lists the criterios of one aprendizaje esperado, active or not, ordered by Clave. With no
    ''' matches it falls back to the row whose TP_IDCE is 1, as loadAE does.
    ''' </summary>
    Public Shared Function loadCE(ByVal rutacn As String, ByVal TP_IDAE As Integer) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT CE.TP_IDCE, CE.Clave, CE.Detalle, CE.Activo " & _
                           "FROM TP_CriteriosEvaluación as CE " & _
                           "WHERE CE.TP_IDAE =  @TP_IDAE " & _
                           "ORDER BY CE.Clave ASC"
        Try
            cn.Open()
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@TP_IDAE", TP_IDAE)
            tabla.Load(cmd.ExecuteReader)
            cn.Close()
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar AE en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
            cn.Close()
            Return tabla
        End Try
        ' Reached only when the first load succeeded with zero rows; an error has already
        ' returned.
        If tabla.Rows.Count < 1 Then
            cmd.CommandText = "SELECT CE.TP_IDCE, CE.Clave, CE.Detalle, CE.Activo " & _
                               "FROM TP_CriteriosEvaluación as CE " & _
                               "WHERE CE.TP_IDCE =  1 " & _
                               "ORDER BY CE.Clave ASC"
            Try
                cn.Open()
                cmd.Parameters.Clear()
                tabla.Load(cmd.ExecuteReader)
                cn.Close()
            Catch ex As Exception
                MsgBox("Se produjo un error al cargar AE en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
                cn.Close()
            End Try

        End If
        Return tabla
    End Function

    ''' <summary>
    ''' Sets Activo on one aprendizaje esperado. Its criterios keep their own flags, and the result
    ''' is False only on an exception.
    ''' </summary>
    Public Shared Function ActivaAE(ByVal rutacn As String, ByVal Activo As Boolean, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_AprendizajeEsperado SET Activo=@Activo where TP_IDAE = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Activo", Activo)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function

    ''' <summary>
    ''' Sets Activo on one criterio de evaluación, returning False only when the update throws.
    ''' </summary>
    Public Shared Function ActivaCE(ByVal rutacn As String, ByVal Activo As Boolean, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_CriteriosEvaluación SET Activo=@Activo where TP_IDCE = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Activo", Activo)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function

    ''' <summary>
    ''' Adds an aprendizaje esperado to module IDTP_Mod with Clave and Detalle sent as parameters.
    ''' It returns the new TP_IDAE, or 0 when the open or insert fails.
    ''' </summary>
    Public Shared Function InsertaAprendizajeEsperado(ByVal rutacn As String, ByVal clave As String, ByVal detalle As String, ByVal IDTP_Mod As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim Id As Integer = 0
        cmd.CommandText = "INSERT INTO TP_AprendizajeEsperado(Clave,Detalle,IDTP_Mod) VALUES(@Clave,@Detalle, " & IDTP_Mod.ToString & ")"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Clave", clave.ToString)
        cmd.Parameters.AddWithValue("@Detalle", detalle.ToString)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            Id = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            Return Id
        End Try
        ' The id comes from the insert and is read back by that TP_IDAE.
        cmd.CommandText = "SELECT TP_IDAE FROM TP_AprendizajeEsperado WHERE TP_IDAE = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", Id)

        Try
            cn.Open()
            ' ExecuteScalar without parentheses is the same call; a missing row converts to 0.
            Id = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try

        Return Id
    End Function
    ''' <summary>
    ''' Looks up an aprendizaje esperado within one module. A database error also leaves 0, the same
    ''' value as no match.
    ''' </summary>
    Public Shared Function ValidaAprendizajeEsperado(ByVal rutacn As String, ByVal clave As String, ByVal detalle As String, ByVal IDTP_Mod As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999

        Dim Id As Integer = 0
        ' Both Clave and Detalle must match within the module. A % or _ in either text is escaped
        ' so it matches literally, and 0 is returned when nothing matches.
        cmd.CommandText = "SELECT TP_IDAE FROM TP_AprendizajeEsperado where Clave like @Clave and Detalle like @Detalle and IDTP_Mod = " & IDTP_Mod.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Clave", sinComodines(clave.ToString))
        cmd.Parameters.AddWithValue("@Detalle", sinComodines(detalle.ToString))
        Try
            cn.Open()
            Id = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try

        Return Id
    End Function

    ''' <summary>
    ''' Adds a criterio under aprendizaje TP_IDAE and returns the new TP_IDCE, or 0 when the open or
    ''' insert fails. Clave and Detalle are parameters; the parent id is inlined.
    ''' </summary>
    Public Shared Function InsertaCriteriosEvaluación(ByVal rutacn As String, ByVal clave As String, ByVal detalle As String, ByVal TP_IDAE As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO TP_CriteriosEvaluación(Clave,Detalle,TP_IDAE) VALUES(@Clave,@Detalle, " & TP_IDAE.ToString & ")"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Clave", clave.ToString)
        cmd.Parameters.AddWithValue("@Detalle", detalle.ToString)
        Dim Id As Integer
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            Id = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            Return Id
        End Try
        ' The id comes from the insert and is read back by that TP_IDCE.
        cmd.CommandText = "SELECT TP_IDCE FROM TP_CriteriosEvaluación WHERE TP_IDCE = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", Id)
        Try
            cn.Open()
            Id = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return Id
    End Function
    ''' <summary>
    ''' Looks up a criterio by both Clave and Detalle within one aprendizaje, escaping % and _ in
    ''' both texts so they match literally. It returns the first matching TP_IDCE, or 0 when none
    ''' matches or the query throws.
    ''' </summary>
    Public Shared Function ValidaCriteriosEvaluación(ByVal rutacn As String, ByVal clave As String, ByVal detalle As String, ByVal TP_IDAE As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim Id As Integer = 0
        cmd.CommandText = "SELECT TP_IDCE FROM TP_CriteriosEvaluación where Clave like @Clave and Detalle like @Detalle and TP_IDAE = " & TP_IDAE.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Clave", sinComodines(clave.ToString))
        cmd.Parameters.AddWithValue("@Detalle", sinComodines(detalle.ToString))
        Try
            cn.Open()
            Id = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try

        Return Id
    End Function
    ''' <summary>
    ''' Overwrites both Clave and Detalle of one criterio, so a caller changing only one must pass
    ''' the current value of the other. It returns False only on an exception.
    ''' </summary>
    Public Shared Function EditaCriteriosEvaluación(ByVal rutacn As String, ByVal clave As String, ByVal Detalle As String, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_CriteriosEvaluación SET Clave=@Clave, Detalle=@Detalle where TP_IDCE = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Clave", clave.ToString)
        cmd.Parameters.AddWithValue("@Detalle", Detalle.ToString)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function
    ''' <summary>
    ''' Overwrites Clave and Detalle of one aprendizaje esperado together; an id with no row still
    ''' returns True.
    ''' </summary>
    Public Shared Function EditaAprendizajeEsperado(ByVal rutacn As String, ByVal clave As String, ByVal Detalle As String, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_AprendizajeEsperado SET Clave=@Clave, Detalle=@Detalle where TP_IDAE = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Clave", clave.ToString)
        cmd.Parameters.AddWithValue("@Detalle", Detalle.ToString)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function
    ''' <summary>
    ''' Lists only active OA of the given Tipo, ordered by Clave, optionally narrowed to one module.
    ''' tipo 2 with IDTP_Mod 15 runs "... Activo = 1 and IDTP_OA&gt;1 and Tipo = 2 and IDTP_Mod=15
    ''' Order By Clave".
    ''' </summary>
    Public Shared Function loadOATPActivos(ByVal rutacn As String, ByVal tipo As Integer, Optional ByVal IDTP_Mod As Integer = 0) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim modulo As String = ""
        ' IDTP_Mod of 0, the default, or any negative value adds no module filter, so OA of every
        ' module are listed.
        If IDTP_Mod > 0 Then modulo = " and IDTP_Mod=" & IDTP_Mod
        cmd.CommandText = "SELECT IDTP_OA, Clave, Detalle, Activo FROM TP_OA where Activo = 1 and IDTP_OA>1 and Tipo = " & tipo.ToString & modulo & " Order By Clave"
        ' da.Fill opens a closed connection itself and closes it again, so no explicit Open or
        ' Close is needed here.
        da.SelectCommand = cmd

        Try
            da.Fill(tabla)
            ' Row 1 is kept out of the main query by IDTP_OA>1, so it appears only as this
            ' fallback when nothing else matches.
            If tabla.Rows.Count = 0 Then
                cmd.CommandText = "SELECT IDTP_OA, Clave, Detalle, Activo FROM TP_OA where IDTP_OA=1"
                da.SelectCommand = cmd
                da.Fill(tabla)
            End If
        Catch ex As Exception
            ' On an error the table is returned with whatever rows were filled before the failure.
            MsgBox("Se produjo un error al cargar los OA existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return tabla
    End Function
    ''' <summary>
    ''' Same as loadOATPActivos but without the Activo = 1 condition, so inactive OA are listed too;
    ''' row 1 is still kept for the fallback.
    ''' </summary>
    Public Shared Function loadOATP(ByVal rutacn As String, ByVal tipo As Integer, Optional ByVal IDTP_Mod As Integer = 0) As DataTable
        Dim tabla As New DataTable
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        Dim modulo As String = ""
        If IDTP_Mod > 0 Then modulo = " and IDTP_Mod=" & IDTP_Mod
        cmd.CommandText = "SELECT IDTP_OA, Clave, Detalle, Activo FROM TP_OA where IDTP_OA>1 and Tipo = " & tipo.ToString & modulo & " Order By Clave"
        da.SelectCommand = cmd

        Try
            da.Fill(tabla)
            If tabla.Rows.Count = 0 Then
                cmd.CommandText = "SELECT IDTP_OA, Clave, Detalle, Activo FROM TP_OA where IDTP_OA=1"
                da.SelectCommand = cmd
                da.Fill(tabla)
            End If
        Catch ex As Exception
            MsgBox("Se produjo un error al cargar los OA existentes en la base de datos. Error: " & ErrorToString(), MsgBoxStyle.Critical, "Error")
        End Try
        Return tabla
    End Function
    ''' <summary>
    ''' Sets Activo on one OA row, returning False only when the update throws.
    ''' </summary>
    Public Shared Function ActivaOATP(ByVal rutacn As String, ByVal Activo As Boolean, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_OA SET Activo=@Activo where IDTP_OA = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Activo", Activo)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado
    End Function
    ''' <summary>
    ''' Adds an OA with Clave and Detalle as parameters and IDTP_Mod and Tipo inlined. It returns
    ''' the new IDTP_OA, or 0 when the open or insert fails.
    ''' </summary>
    Public Shared Function InsertaOATP(ByVal rutacn As String, ByVal clave As String, ByVal detalle As String, ByVal IDTP_Mod As Integer, ByVal Tipo As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "INSERT INTO TP_OA(Clave,Detalle,IDTP_Mod,Tipo) VALUES(@Clave,@Detalle, " & IDTP_Mod.ToString & ", " & Tipo.ToString & ")"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Clave", clave.ToString)
        cmd.Parameters.AddWithValue("@Detalle", detalle.ToString)
        Dim Id As Integer
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            Id = CInt(cmd.LastInsertedId)
            cn.Close()
        Catch ex As Exception
            cn.Close()
            Return Id
        End Try
        ' The id comes from the insert and is read back by that IDTP_OA.
        cmd.CommandText = "SELECT IDTP_OA FROM TP_OA WHERE IDTP_OA = @nuevo"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@nuevo", Id)
        Try
            cn.Open()
            Id = cmd.ExecuteScalar()
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return Id
    End Function
    ''' <summary>
    ''' Looks up an OA by Clave only; Detalle is not compared. The clave is trimmed and its
    ''' wildcards escaped. For Tipo 1 the match spans every module; any other Tipo is limited to
    ''' IDTP_Mod.
    ''' </summary>
    Public Shared Function ValidarOATP(ByVal rutacn As String, ByVal clave As String, ByVal IDTP_Mod As Integer, ByVal Tipo As Integer) As Integer
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        Dim Id As Integer = 0
        cmd.CommandTimeout = 999999
        cmd.CommandText = "SELECT IDTP_OA FROM TP_OA where Clave like @Clave and Tipo = " & Tipo.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Clave", sinComodines(clave.ToString.Trim))
        ' Appending to CommandText after adding the parameter works because the text is read only
        ' when the command runs. Example: Tipo 2, module 15 adds " and IDTP_Mod = 15".
        If Tipo <> 1 Then cmd.CommandText &= " and IDTP_Mod = " & IDTP_Mod.ToString
        Try
            cn.Open()
            Id = cmd.ExecuteScalar
            cn.Close()
        Catch ex As Exception
            cn.Close()
        End Try
        Return Id
    End Function
    ''' <summary>
    ''' Overwrites both Clave and Detalle of one OA; Tipo and module are left unchanged.
    ''' </summary>
    Public Shared Function EditaOATP(ByVal rutacn As String, ByVal clave As String, ByVal Detalle As String, ByVal Id As Integer) As Boolean
        Dim estado As Boolean = True
        cn.ConnectionString = rutacn
        cmd.Connection = cn
        cmd.CommandTimeout = 999999
        cmd.CommandText = "UPDATE TP_OA SET Clave=@Clave, Detalle=@Detalle where IDTP_OA = " & Id.ToString
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@Clave", clave.ToString)
        cmd.Parameters.AddWithValue("@Detalle", Detalle.ToString)
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cn.Close()
        Catch ex As Exception
            cn.Close()
            estado = False
        End Try

        Return estado

    End Function

    ''' <summary>
    ''' The text with \, % and _ escaped, so LIKE matches it literally.
    ''' </summary>
    Private Shared Function sinComodines(ByVal texto As String) As String
        ' The backslash is doubled first so the backslashes added for % and _ are not doubled
        ' again: "50%_a" becomes "50\%\_a", and "a\b" becomes "a\\b".
        Return texto.Replace("\", "\\").Replace("%", "\%").Replace("_", "\_")
    End Function

End Class
