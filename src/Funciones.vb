' Scores multiple-choice answer sheets and validates a mod-11 check digit, alongside a file-lock
' test and a routine that kills windowless Excel processes. Correctas turns each form's weight
' table into a flag table: column 0 holds the question number and the columns after it hold option
' weights. DistResp walks that flag table and the weight table together, row by row, with one
' student's answer string, and tallies correct, wrong and omitted points. Rendimiento turns points
' into a percentage, and Nota maps that percentage onto a grade capped at 7.
Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Media
Imports MySqlBackup
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Math
Imports iTextSharp.text.pdf
Imports iTextSharp.text

Partial Public Class Funciones
    ''' <summary>
    ''' Filled by cerrarExcel on each call; the array is replaced, not appended to.
    ''' </summary>
    Private Shared procesos() As Process
    Private Shared seg As Integer
    Private Shared output() As String

    ''' <summary>
    ''' Returns True whenever the file cannot be opened for exclusive read. That covers a file
    ''' locked by another process, but also a missing file or denied permission; False means the
    ''' open succeeded and the handle was closed.
    ''' </summary>
    Public Shared Function isFileOpen(ByRef sName As String) As Boolean
        Dim b As Boolean = False
        Dim fs As FileStream = Nothing
        Try
            fs = File.Open(sName, FileMode.Open, FileAccess.Read, FileShare.None)
        Catch ex As Exception
            b = True
        Finally
            ' fs stays Nothing when File.Open threw, so the close is guarded.
            If Not IsNothing(fs) Then fs.Close()
        End Try
        Return b
    End Function
    ''' <summary>
    ''' Only processes with an empty main window title are killed, so Excel instances showing a
    ''' window keep running.
    ''' </summary>
    Public Shared Sub cerrarExcel()
        procesos = Process.GetProcessesByName("Excel")
        For Each p As Process In procesos
            If p.MainWindowTitle = "" Then
                p.Kill()
            End If
        Next
    End Sub
    ''' <summary>
    ''' The last character is the check digit and every earlier character must be a digit, so dots
    ''' or a hyphen make the check fail; an empty string returns False.
    ''' </summary>
    Public Shared Function verRut(ByVal rut As String) As Boolean
        If rut.Length = 0 Then Return False
        Dim cont As Integer = 2
        Dim suma As Integer = 0
        ' Walks the body right to left with weights 2 to 7, then repeating from 2. For "123456785"
        ' the products from the 8 leftward are 16,21,24,25,24,21,4,3, which sum to 138.
        For i As Integer = rut.Length - 2 To 0 Step -1
            If IsNumeric(rut(i)) Then
                suma += (Val(rut(i)) * cont)
                If cont = 7 Then
                    cont = 2
                Else
                    cont += 1
                End If
            Else
                Return False
            End If
        Next
        Dim dv As Integer = 0
        ' The string is lowered, so "K" works too; "0" is compared as 11 and "k" as 10, matching
        ' the range the formula below produces.
        Select Case rut.ToLower.Substring(rut.Length - 1)
            Case "0"
                dv = 11
            Case "k"
                dv = 10
            Case Else
                Try
                    dv = Val(rut.ToLower.Substring(rut.Length - 1))
                Catch ex As Exception
                    Return False
                End Try
        End Select
        ' The left side equals 11 minus (suma mod 11), which always lies in 1..11; 138 mod 11 = 6
        ' gives 5, so "123456785" passes.
        If (11 - suma) + (Math.Floor(suma / 11) * 11) = dv Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds one row per key character: the 1-based question number, then eight 0/1 cells for
    ''' options a to h, so the grid needs nine columns. Any other character, uppercase included,
    ''' gets an all-zero row and makes the result False, but every row is still added; an empty key
    ''' returns True.
    ''' </summary>
    Public Shared Function verificaPauta(ByVal resp As String, ByRef dgv As DataGridView) As Boolean
        dgv.Rows.Clear()
        Dim b As Boolean = True
        For i As Integer = 0 To resp.Length - 1
            Select Case resp(i)
                Case "a" : dgv.Rows.Add(i + 1, 1, 0, 0, 0, 0, 0, 0, 0)
                Case "b" : dgv.Rows.Add(i + 1, 0, 1, 0, 0, 0, 0, 0, 0)
                Case "c" : dgv.Rows.Add(i + 1, 0, 0, 1, 0, 0, 0, 0, 0)
                Case "d" : dgv.Rows.Add(i + 1, 0, 0, 0, 1, 0, 0, 0, 0)
                Case "e" : dgv.Rows.Add(i + 1, 0, 0, 0, 0, 1, 0, 0, 0)
                Case "f" : dgv.Rows.Add(i + 1, 0, 0, 0, 0, 0, 1, 0, 0)
                Case "g" : dgv.Rows.Add(i + 1, 0, 0, 0, 0, 0, 0, 1, 0)
                Case "h" : dgv.Rows.Add(i + 1, 0, 0, 0, 0, 0, 0, 0, 1)
                Case Else
                    dgv.Rows.Add(i + 1, 0, 0, 0, 0, 0, 0, 0, 0)
                    b = False
            End Select
        Next
        Return b
    End Function
    ''' <summary>
    ''' Tallies one student's points on form forma, which is 1-based and used as forma - 1. corr
    ''' must come from Correctas(matriz) so that row i of both tables is the same question. The
    ''' answer string is indexed by the question number in column 0 minus 1.
    ''' </summary>
    Public Shared Function DistResp(ByVal corr() As DataTable, ByVal forma As Integer, ByVal respuesta As String, ByVal matriz() As DataTable, ByVal putajeabiertasalumno As DataTable, ByVal putajeabiertas As DataTable) As DataTable
        Dim result As New DataTable
        ' Columns are added without a type, so counters are held as text and re-read with CDec at
        ' every update.
        result.Columns.Add("Buenas")
        result.Columns.Add("Malas")
        result.Columns.Add("Omitidas")
        result.Columns.Add("PPon")
        result.Columns.Add("PCer")
        result.Columns.Add("PAb")
        result.Rows.Add()
        For j As Integer = 0 To 5
            result.Rows(0).Item(j) = 0
        Next

        ' Rows with no weighted option are skipped, so they count as neither answered nor omitted.
        For i As Integer = 0 To corr(forma - 1).Rows.Count - 1
            If CInt(corr(forma - 1)(i).Item(1)) + CInt(corr(forma - 1)(i).Item(2)) + CInt(corr(forma - 1)(i).Item(3)) + CInt(corr(forma - 1)(i).Item(4)) +
                CInt(corr(forma - 1)(i).Item(5)) + CInt(corr(forma - 1)(i).Item(6)) + CInt(corr(forma - 1)(i).Item(7)) +
                CInt(corr(forma - 1)(i).Item(8)) = 0 Then Continue For
            Dim respcorr As Integer = 0
            Dim sumapreg As Decimal = Funciones.sumatablapregunta(corr(forma - 1), i) ' cuenta de las buenas + malas
            Dim maxim As Decimal = Funciones.maxtablapregunta(matriz(forma - 1), i) 'valor maximo de pregunta
            Select Case respuesta(CInt(corr(forma - 1)(i).Item(0)) - 1).ToString
                Case "a" : respcorr = 1
                Case "b" : respcorr = 2
                Case "c" : respcorr = 3
                Case "d" : respcorr = 4
                Case "e" : respcorr = 5
                Case "f" : respcorr = 6
                Case "g" : respcorr = 7
                Case "h" : respcorr = 8
                Case "m" 'multiple a la correcta con un putaje
                    ' Adds the question's full value to the Malas column.
                    result.Rows(0).Item(1) = CDec(result.Rows(0).Item(1)) + maxim
                ' Open question: the student's score and the expected maximum are looked up by
                ' question number, and a true flag in column 5 zeroes both. When the expected
                ' maximum is positive, the score goes to Buenas and PAb and any shortfall to
                ' Malas; for example, 3 of 5 adds 3 to Buenas and 2 to Malas.
                Case "x"
                    Dim putajealumno As Decimal = 0
                    Dim putajeabexp As Decimal = 0
                    For f As Integer = 0 To putajeabiertasalumno.Rows.Count - 1
                        If CInt(putajeabiertasalumno.Rows(f)("Pregunta")) = matriz(forma - 1)(i).Item(0) Then
                            putajealumno = CDec(putajeabiertasalumno.Rows(f)("Puntaje"))
                            Exit For
                        End If
                    Next
                    For g As Integer = 0 To putajeabiertas.Rows.Count - 1
                        If CInt(putajeabiertas.Rows(g)("Pregunta")) = matriz(forma - 1)(i).Item(0) Then
                            putajeabexp = CDec(putajeabiertas.Rows(g)(3))
                            Dim copia As Boolean = CBool(putajeabiertas.Rows(g)(5))
                            If copia = True Then
                                putajeabexp = 0
                                putajealumno = 0
                            End If
                            Exit For
                        End If
                    Next
                    If putajeabexp > 0 Then
                        result.Rows(0).Item(5) = CDec(result.Rows(0).Item(5)) + putajealumno
                        If putajealumno = putajeabexp Then
                            result.Rows(0).Item(0) = CDec(result.Rows(0).Item(0)) + putajealumno
                        Else
                            result.Rows(0).Item(0) = CDec(result.Rows(0).Item(0)) + putajealumno
                            result.Rows(0).Item(1) = CDec(result.Rows(0).Item(1)) + (putajeabexp - putajealumno)
                        End If

                    End If
                ' Any other character, a blank included, counts the question's full value as
                ' omitted.
                Case Else
                    result.Rows(0).Item(2) = CDec(result.Rows(0).Item(2)) + maxim
            End Select
            ' Flag 2 marks a top-weighted option. A sum of exactly 2 means no other option carries
            ' weight, so the points go to PCer when the question is worth 1 and to PPon otherwise;
            ' a larger sum means partial credit exists, so the points go to PPon.
            If respcorr <> 0 Then
                If CInt(corr(forma - 1)(i).Item(respcorr)) = 2 Then
                    If sumapreg = 2 Then
                        result.Rows(0).Item(0) = CDec(result.Rows(0).Item(0)) + maxim
                        If maxim = 1 Then
                            result.Rows(0).Item(4) = CDec(result.Rows(0).Item(4)) + maxim
                        Else
                            result.Rows(0).Item(3) = CDec(result.Rows(0).Item(3)) + maxim
                        End If
                    ElseIf sumapreg > 2 Then
                        result.Rows(0).Item(0) = CDec(result.Rows(0).Item(0)) + maxim
                        result.Rows(0).Item(3) = CDec(result.Rows(0).Item(3)) + maxim
                    End If
                ElseIf CInt(corr(forma - 1)(i).Item(respcorr)) = 1 Then
                    result.Rows(0).Item(0) = CDec(result.Rows(0).Item(0)) + CDec(matriz(forma - 1)(i).Item(respcorr))
                    result.Rows(0).Item(1) = CDec(result.Rows(0).Item(1)) + (maxim - (CDec(matriz(forma - 1)(i).Item(respcorr))))
                    result.Rows(0).Item(3) = CDec(result.Rows(0).Item(3)) + CDec(matriz(forma - 1)(i).Item(respcorr))
                Else
                    ' An option with no weight costs the question's full value.
                    result.Rows(0).Item(1) = CDec(result.Rows(0).Item(1)) + maxim
                End If
            End If
        Next

        Return result
    End Function
    ''' <summary>
    ''' Pregunta is a row index, not a question number; because the scan starts from 0, a row of
    ''' zeros or negatives yields 0.
    ''' </summary>
    Public Shared Function maxtablapregunta(ByVal tabla As DataTable, ByVal Pregunta As Integer) As Integer
        Dim c As Integer = 0
        For i As Integer = 1 To tabla.Columns.Count - 1
            If c < CInt(tabla.Rows(Pregunta)(i)) Then
                c = CInt(tabla.Rows(Pregunta)(i))
            End If
        Next
        Return c
    End Function
    ''' <summary>
    ''' On a Correctas table the sum is 2 per top option plus 1 per partial option.
    ''' </summary>
    Public Shared Function sumatablapregunta(ByVal tabla As DataTable, ByVal Pregunta As Integer) As Integer
        Dim c As Integer = 0
        For i As Integer = 1 To tabla.Columns.Count - 1
            c += CInt(tabla.Rows(Pregunta)(i))
        Next
        Return c
    End Function

    ''' <summary>
    ''' Returns one flag table per form in the input's row order. Each input table may have at most
    ''' eight option columns after the question column, because the output has exactly A to H.
    ''' </summary>
    Public Shared Function Correctas(ByVal matriz() As DataTable) As DataTable()
        Dim array As DataTable() = New DataTable(matriz.Length - 1) {}
        For i As Integer = 0 To array.Length - 1
            Dim tabla As New DataTable
            tabla.Columns.Add("Pregunta", GetType(Integer))
            tabla.Columns.Add("A", GetType(Integer))
            tabla.Columns.Add("B", GetType(Integer))
            tabla.Columns.Add("C", GetType(Integer))
            tabla.Columns.Add("D", GetType(Integer))
            tabla.Columns.Add("E", GetType(Integer))
            tabla.Columns.Add("F", GetType(Integer))
            tabla.Columns.Add("G", GetType(Integer))
            tabla.Columns.Add("H", GetType(Integer))
            array.SetValue(tabla, i)
        Next
        For i As Integer = 0 To matriz.Length - 1
            For j As Integer = 0 To matriz(i).Rows.Count - 1
                Dim c As Integer = 0
                Dim max As Integer = 0
                ' Finds the highest weight in the row; it stays 0 when no weight is positive.
                For k As Integer = 1 To matriz(i).Columns.Count - 1
                    If CInt(matriz(i)(j)(k)) > max Then
                        c = k
                        max = CInt(matriz(i)(j)(k))
                    End If
                Next
                array.ElementAt(i).Rows.Add()
                array.ElementAt(i)(j)(0) = matriz(i)(j)(0)
                ' Starting every flag at 0 leaves zero-weight options, and options beyond the
                ' input's last column, at 0.
                For h As Integer = 1 To 8
                    array.ElementAt(i)(j)(h) = 0
                Next
                For j2 As Integer = 1 To matriz(i).Columns.Count - 1
                    ' Options tied at the maximum all get 2, so weights 2,2,1 become flags 2,2,1.
                    If CInt(matriz(i)(j)(j2)) > 0 And CInt(matriz(i)(j)(j2)) < max Then
                        array.ElementAt(i)(j)(j2) = 1
                    ElseIf CInt(matriz(i)(j)(j2)) > 0 And CInt(matriz(i)(j)(j2)) = max Then
                        array.ElementAt(i)(j)(j2) = 2
                    End If
                Next
            Next
        Next
        Return array
    End Function

    ''' <summary>
    ''' p4 is the percentage that earns 4 and p7 the one that earns 7. With notamin above 4, a
    ''' single line runs from notamin at 0 with slope (7 - notamin)/p4 and is capped at 7.
    ''' </summary>
    Public Shared Function Nota(ByVal rend As Decimal, ByVal p4 As Integer, ByVal p7 As Integer, ByVal notamin As Integer) As Decimal
        Dim BackValue As Decimal = 0
        If notamin > 4 Then
            If rend < p7 Then
                BackValue = Math.Min(Math.Round(CDec(notamin + ((7 - notamin) / p4 * rend)), 1, MidpointRounding.AwayFromZero), 7D)
            Else
                BackValue = 7
            End If
        Else
            ' Uses two segments: notamin to 4 below p4, then 4 to 7 between p4 and p7. With
            ' notamin 1, p4 60 and p7 100, rend 30 gives 2.5 and rend 80 gives 4 + 3/40*20 = 5.5.
            Select Case rend
                Case Is < p4
                    BackValue = Math.Round(CDec(notamin + ((4 - notamin) / p4 * rend)), 1, MidpointRounding.AwayFromZero)
                Case Is < p7
                    BackValue = Math.Round(CDec(4 + 3 / (p7 - p4) * (rend - p4)), 1, MidpointRounding.AwayFromZero)
                Case Else
                    BackValue = 7
            End Select
        End If

        Return BackValue
    End Function
    Public Shared Function Rendimiento(ByVal puntaje As Decimal, ByVal total As Integer) As Decimal
        ' Rounds to one decimal with halves away from zero, so 2 of 3 gives 66.7. A total of 0
        ' throws DivideByZeroException because the division is Decimal.
        Return Math.Round(CDec((puntaje / total) * 100), 1, MidpointRounding.AwayFromZero)
    End Function


End Class
