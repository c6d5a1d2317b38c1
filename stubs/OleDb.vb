' Stand-in for System.Data.OleDb with the ACE 12.0 Excel provider (a Windows DLL; Mono's
' OleDbConnection throws NotImplementedException). A module's types are promoted to the namespace,
' so OleDb.OleDbConnection and, under Imports System.Data.OleDb, OleDbCommand bind here. It runs
' the statements CargaBase sends against the workbook named by the connection string's Data
' Source, through ClosedXML: SELECT * FROM [Sheet$] (first row as column names, HDR=Yes), CREATE
' TABLE (a new sheet with that header), DROP TABLE (removes the sheet), INSERT INTO with
' parameters bound by position, and the adapter's Fill and Update (new rows).
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Public Module OleDb

    ''' <summary>
    ''' Only Empty and Char exist here, with the provider's numbers; the real OleDbType enum has
    ''' many more members, such as Integer, Double and Date, which code built against this stub
    ''' cannot name.
    ''' </summary>
    Public Enum OleDbType
        Empty = 0
        [Char] = 129
    End Enum

    ''' <summary>
    ''' Every failure in this stub is an InvalidOperationException carrying ACE's message text. The
    ''' real provider raises engine errors such as a missing file or sheet as OleDbException, so a
    ''' Catch for OleDbException never sees them here.
    ''' </summary>
    Private Function Falla(mensaje As String) As Exception
        Return New InvalidOperationException(mensaje)
    End Function

    ''' <summary>An open connection holds the workbook; Close writes it back when a statement changed it.</summary>
    Public Class OleDbConnection
        Private cadena As String = ""
        Friend Libro As XLWorkbook
        Friend Cambiado As Boolean

        Public Property ConnectionString As String
            Get
                Return cadena
            End Get
            Set(value As String)
                If Libro IsNot Nothing Then Throw Falla("Not allowed to change the 'ConnectionString' property. The connection's current state is open.")
                cadena = value
            End Set
        End Property

        Friend ReadOnly Property Abierta As Boolean
            Get
                Return Libro IsNot Nothing
            End Get
        End Property

        Public Sub Open()
            If Libro IsNot Nothing Then Throw Falla("The connection was not closed. The connection's current state is open.")
            ' Only Data Source is read; Provider and Extended Properties (HDR, IMEX) are ignored,
            ' so the first row is always the header. The real OleDbConnection requires a Provider
            ' keyword and honours those settings.
            Dim b As New Common.DbConnectionStringBuilder With {.ConnectionString = cadena}
            Dim ruta As String = If(b.ContainsKey("Data Source"), CStr(b("Data Source")), "")
            If Not IO.File.Exists(ruta) Then Throw Falla("Could not find file '" & ruta & "'.")
            Libro = New XLWorkbook(ruta)
            Cambiado = False
        End Sub

        Public Sub Close()
            If Libro Is Nothing Then Return
            Try
                If Cambiado Then Libro.Save()
            Finally
                Libro.Dispose()
                Libro = Nothing
            End Try
        End Sub

        ''' <summary>The sheet a table name means: [Name$] or [Name]; ACE's answer when there is none.</summary>
        Friend Function Hoja(nombre As String) As IXLWorksheet
            Dim ws As IXLWorksheet = Nothing
            If Libro.Worksheets.TryGetWorksheet(nombre.TrimEnd("$"c), ws) Then Return ws
            Throw Falla("The Microsoft Access database engine could not find the object '" & nombre & "'. Make sure the object exists and that you spell its name and the path name correctly.")
        End Function
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property OleDbType As OleDbType
        Public Property Size As Integer
        Public Property SourceColumn As String
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)

        Public Overloads Function Add(parameterName As String, tipo As OleDbType, size As Integer, sourceColumn As String) As OleDbParameter
            Dim p As New OleDbParameter With {.ParameterName = parameterName, .OleDbType = tipo, .Size = size, .SourceColumn = sourceColumn}
            Add(p)
            Return p
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As OleDbParameter
            Dim p As New OleDbParameter With {.ParameterName = parameterName, .Value = value}
            Add(p)
            Return p
        End Function
    End Class

    ''' <summary>
    ''' Only ExecuteNonQuery is offered. Reading goes through OleDbDataAdapter.Fill, because this
    ''' stub has no ExecuteReader or ExecuteScalar, unlike the real OleDbCommand.
    ''' </summary>
    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Private Shared ReadOnly Crear As New Regex("^\s*CREATE\s+TABLE\s+\[([^\]]+)\]\s*\((.*)\)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly Borrar As New Regex("^\s*DROP\s+TABLE\s+\[([^\]]+)\]\s*$", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Insertar As New Regex("^\s*INSERT\s+INTO\s+\[([^\]]+)\]\s*\((.*?)\)\s*VALUES\s*\((.*)\)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly Seleccionar As New Regex("^\s*SELECT\s+\*\s+FROM\s+\[([^\]]+)\]\s*$", RegexOptions.IgnoreCase)
        Private Shared ReadOnly Nombres As New Regex("\[([^\]]+)\]|([^,\s\[\]]+)")
        Private Shared ReadOnly Valores As New Regex("'((?:[^']|'')*)'|\?|@\w+|NULL|[-+]?[0-9.]+", RegexOptions.IgnoreCase)

        ''' <summary>
        ''' Only CREATE TABLE, DROP TABLE and INSERT INTO with a literal column list are understood.
        ''' Anything else, including UPDATE, DELETE or a SELECT, throws here, whereas ACE runs its
        ''' full SQL dialect.
        ''' </summary>
        Public Function ExecuteNonQuery() As Integer
            If Connection Is Nothing OrElse Not Connection.Abierta Then Throw Falla("ExecuteNonQuery requires an open and available Connection. The connection's current state is closed.")
            Dim libro = Connection.Libro
            Dim m = Crear.Match(CommandText)
            If m.Success Then
                Dim ws As IXLWorksheet = Nothing
                If libro.Worksheets.TryGetWorksheet(m.Groups(1).Value, ws) Then Throw Falla("Table '" & m.Groups(1).Value & "' already exists.")
                ws = libro.Worksheets.Add(m.Groups(1).Value)
                Dim c As Integer = 1
                For Each col As Match In Regex.Matches(m.Groups(2).Value, "\[([^\]]+)\]")
                    ws.Cell(1, c).SetValue(Of String)(col.Groups(1).Value)
                    c += 1
                Next
                Connection.Cambiado = True
                Return 0
            End If
            m = Borrar.Match(CommandText)
            If m.Success Then
                Connection.Hoja(m.Groups(1).Value).Delete()
                Connection.Cambiado = True
                Return 0
            End If
            m = Insertar.Match(CommandText)
            If m.Success Then
                Dim cols = Nombres.Matches(m.Groups(2).Value).Cast(Of Match)().Select(Function(x) If(x.Groups(1).Success, x.Groups(1).Value, x.Groups(2).Value)).ToList()
                Dim vals = Valores.Matches(m.Groups(3).Value).Cast(Of Match)().ToList()
                If cols.Count <> vals.Count Then Throw Falla("Number of query values and destination fields are not the same.")
                Dim ws = Connection.Hoja(m.Groups(1).Value)
                Dim u = ws.RangeUsed()
                Dim fila As Integer = If(u Is Nothing, 2, u.RangeAddress.LastAddress.RowNumber + 1)
                Dim encabezado = If(u Is Nothing, Nothing, ws.Row(u.RangeAddress.FirstAddress.RowNumber))
                Dim p As Integer = 0
                For i = 0 To cols.Count - 1
                    Dim campo = cols(i)
                    Dim celda = If(encabezado Is Nothing, Nothing, encabezado.CellsUsed().FirstOrDefault(Function(x) String.Equals(x.GetString().Trim(), campo, StringComparison.OrdinalIgnoreCase)))
                    If celda Is Nothing Then Throw Falla("The INSERT INTO statement contains the following unknown field name: '" & campo & "'. Make sure you have typed the name correctly, and try the operation again.")
                    Dim t = vals(i).Value
                    Dim v As Object, texto As Boolean = False
                    If t = "?" OrElse t.StartsWith("@") Then
                        If p >= Parameters.Count Then Throw Falla("No value given for one or more required parameters.")
                        v = Parameters(p).Value : texto = Parameters(p).OleDbType = OleDbType.Char
                        p += 1
                    ElseIf t.StartsWith("'") Then
                        v = vals(i).Groups(1).Value.Replace("''", "'") : texto = True
                    ElseIf t.ToUpperInvariant() = "NULL" Then
                        v = Nothing
                    Else
                        v = Double.Parse(t, CultureInfo.InvariantCulture)
                    End If
                    Escribir(ws.Cell(fila, celda.Address.ColumnNumber), v, texto)
                Next
                Connection.Cambiado = True
                Return 1
            End If
            Throw Falla("Syntax error in the statement: " & CommandText)
        End Function

        Private Shared Sub Escribir(celda As IXLCell, v As Object, texto As Boolean)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return
            If texto OrElse TypeOf v Is String Then
                celda.SetValue(Of String)(v.ToString())
            ElseIf TypeOf v Is Date Then
                celda.SetValue(CDate(v))
            ElseIf TypeOf v Is Boolean Then
                celda.SetValue(CBool(v))
            Else
                celda.SetValue(Convert.ToDouble(v))
            End If
        End Sub

        ''' <summary>
        ''' The sheet as a table, as ACE reads it with HDR=Yes and no IMEX: the first used row names
        ''' the columns (F1, F2... when blank); each column takes the type most of its first 8 values
        ''' have (a tie goes to numbers) and the values of another type read as DBNull.
        ''' </summary>
        Friend Function Leer() As DataTable
            Dim m = Seleccionar.Match(CommandText)
            If Not m.Success Then Throw Falla("Syntax error in the statement: " & CommandText)
            Dim ws = Connection.Hoja(m.Groups(1).Value)
            Dim dt As New DataTable(m.Groups(1).Value)
            Dim u = ws.RangeUsed()
            If u Is Nothing Then Return dt
            Dim f1 = u.RangeAddress.FirstAddress.RowNumber, f2 = u.RangeAddress.LastAddress.RowNumber
            Dim c1 = u.RangeAddress.FirstAddress.ColumnNumber, c2 = u.RangeAddress.LastAddress.ColumnNumber
            For c = c1 To c2
                Dim nombre = ws.Cell(f1, c).GetString().Trim().Replace(".", "#")
                If nombre = "" OrElse dt.Columns.Contains(nombre) Then nombre = "F" & (c - c1 + 1)
                Dim cuenta As New Dictionary(Of Type, Integer)
                For r = f1 + 1 To Math.Min(f2, f1 + 8)
                    Dim v = Valor(ws.Cell(r, c))
                    If v IsNot Nothing Then cuenta(v.GetType()) = If(cuenta.ContainsKey(v.GetType()), cuenta(v.GetType()), 0) + 1
                Next
                Dim tipo = cuenta.OrderByDescending(Function(k) k.Value).ThenBy(Function(k) If(k.Key Is GetType(Double), 0, 1)).Select(Function(k) k.Key).FirstOrDefault()
                dt.Columns.Add(nombre, If(tipo, GetType(String)))
            Next
            For r = f1 + 1 To f2
                Dim fila = dt.NewRow()
                For c = c1 To c2
                    Dim v = Valor(ws.Cell(r, c))
                    If v IsNot Nothing AndAlso v.GetType() Is dt.Columns(c - c1).DataType Then fila(c - c1) = v
                Next
                dt.Rows.Add(fila)
            Next
            Return dt
        End Function

        Private Shared Function Valor(celda As IXLCell) As Object
            If celda.IsEmpty() Then Return Nothing
            Select Case celda.DataType
                Case XLDataType.Number : Return celda.GetDouble()
                Case XLDataType.DateTime : Return celda.GetDateTime()
                Case XLDataType.Boolean : Return celda.GetBoolean()
                Case Else : Return celda.GetString()
            End Select
        End Function
    End Class

    ''' <summary>Fill and Update open and close the connection themselves when it is closed, as DbDataAdapter does.</summary>
    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand
        Public Property InsertCommand As OleDbCommand

        ''' <summary>Adds the sheet's rows, matching columns by name and adding the missing ones.</summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Dim leido As DataTable = Abrir(SelectCommand, Function() SelectCommand.Leer())
            For Each col As DataColumn In leido.Columns
                If Not dataTable.Columns.Contains(col.ColumnName) Then dataTable.Columns.Add(col.ColumnName, col.DataType)
            Next
            For Each r As DataRow In leido.Rows
                Dim nueva = dataTable.NewRow()
                For Each col As DataColumn In leido.Columns
                    nueva(col.ColumnName) = r(col)
                Next
                dataTable.Rows.Add(nueva)
            Next
            dataTable.AcceptChanges()
            Return leido.Rows.Count
        End Function

        ''' <summary>Runs InsertCommand for each added row, its parameters taken from their SourceColumn.</summary>
        Public Function Update(dataTable As DataTable) As Integer
            Dim filas = dataTable.Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Unchanged).ToList()
            If filas.Count = 0 Then Return 0
            ' Modified and deleted rows are refused, both with the UpdateCommand message, since
            ' this stub has no UpdateCommand or DeleteCommand. DbDataAdapter would run those
            ' commands, and it names DeleteCommand for deleted rows.
            If filas.Any(Function(r) r.RowState <> DataRowState.Added) Then Throw Falla("Update requires a valid UpdateCommand when passed DataRow collection with modified rows.")
            If InsertCommand Is Nothing Then Throw Falla("Update requires a valid InsertCommand when passed DataRow collection with new rows.")
            Return Abrir(InsertCommand,
                Function()
                    For Each r In filas
                        For Each p In InsertCommand.Parameters
                            p.Value = r(p.SourceColumn)
                        Next
                        InsertCommand.ExecuteNonQuery()
                        r.AcceptChanges()
                    Next
                    Return filas.Count
                End Function)
        End Function

        Private Shared Function Abrir(Of T)(cmd As OleDbCommand, trabajo As Func(Of T)) As T
            If cmd Is Nothing OrElse cmd.Connection Is Nothing Then Throw Falla("The command or its Connection property has not been initialized.")
            Dim propia = Not cmd.Connection.Abierta
            If propia Then cmd.Connection.Open()
            Try
                Return trabajo()
            Finally
                If propia Then cmd.Connection.Close()
            End Try
        End Function
    End Class

End Module
