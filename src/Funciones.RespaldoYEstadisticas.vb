' Shared helpers for three jobs: building a score-to-range table by linear interpolation, backing
' up and restoring the database together with its compressed .rtf files, and summarising one
' numeric column of a DataGridView. The backup and restore routines work as a pair: respaldaBase
' writes each .rtf as Data\name.rtf.cmp and restauraBase strips the .cmp extension, so a restore
' recreates the original file names in the rtf folder. std takes a mean as input, normally the
' rounded value returned by promedio.
Imports System.IO
Imports System.Linq
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports iTextSharp.text.io
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Partial Public Class Funciones
    ''' <summary>
    ''' Expects conv rows in order with a nondecreasing value in column 0, the last row holding the
    ''' largest value, and lower and upper bounds in columns 1 and 2. Each score from 0 to npreg is
    ''' mapped to the fraction ind/npreg and placed on that scale.
    ''' </summary>
    Public Shared Function ajusteMini(ByVal conv As System.Data.DataTable, ByVal npreg As Integer) As System.Data.DataTable
        'En esta tabla se almacenan los rangos finales. Tendrá las siguientes 3 columnas:
        'Columna 1: Puntaje
        'Columna 2: Rango inferior
        'Columna 3: Rango superior
        Dim final As New System.Data.DataTable
        final.Columns.Add() 'Columna de puntaje
        final.Columns.Add() 'Columna de rango inferior
        final.Columns.Add() 'Columna de rango superior
        'Para simplificar el trabajo, se tomará (x/ultimo puntaje) y se va a buscar qué extremo del rango se acerca más a ese resultado
        Dim hasta As Integer = 0
        Dim probab As Double = 0
        'creando tabla proporcional
        Dim proporc As New System.Data.DataTable
        proporc.Columns.Add()
        For i = 0 To conv.Rows.Count - 1
            proporc.Rows.Add()
            ' Each value is divided by the last row's value, so the last proportion is 1. Example:
            ' column 0 values 10, 20, 40 give 0.25, 0.5, 1.
            proporc(i)(0) = (CInt(conv(i)(0)) / CInt(conv(conv.Rows.Count - 1)(0)))
        Next
        'Buscando los datos de cada puntaje
        For ind = 0 To npreg
            probab = ind / npreg
            final.Rows.Add()
            final.Rows(ind)(0) = ind
            ' These out-of-range defaults remain only if no proportion reaches probab.
            final.Rows(ind)(1) = 850 'asumiendo máximo rango posible (>800)
            final.Rows(ind)(2) = 99 'asumiendo mínimo rango posible (> 100)
            ' The scan is not reset to 0 for each score. Because probab only grows, it resumes at
            ' the row matched last time. If an earlier score found no row, hasta stays at
            ' Rows.Count and later scores keep their defaults.
            For hasta = hasta To conv.Rows.Count - 1
                If CDbl(proporc(hasta)(0)) >= probab Then
                    'calculando el aporx mediante interpolación lineal
                    If hasta = 0 Then 'si hasta es cero, se toman valores fijos
                        ' A fraction at or below the first proportion has no earlier row to
                        ' interpolate from, so fixed bounds are used instead. With proportions
                        ' 0.25, 0.5, 1 and npreg 4, scores 0 and 1 land here.
                        final.Rows(ind)(1) = 150
                        final.Rows(ind)(2) = 1
                    Else
                        ' The bound is interpolated between rows hasta-1 and hasta. Row hasta-1's
                        ' proportion is below probab, so the divisor is positive. With proportions
                        ' 0.25 and 0.5 and probab 0.5, the result equals row hasta's bound.
                        final.Rows(ind)(1) = Math.Round(CInt(conv(hasta - 1)(1)) + ((CInt(conv(hasta)(1)) - CInt(conv(hasta - 1)(1))) / (CDbl(proporc(hasta)(0)) - CDbl(proporc(hasta - 1)(0)))) * (probab - CDbl(proporc(hasta - 1)(0))), 0, MidpointRounding.AwayFromZero)
                        final.Rows(ind)(2) = Math.Round(CInt(conv(hasta - 1)(2)) + ((CInt(conv(hasta)(2)) - CInt(conv(hasta - 1)(2))) / (CDbl(proporc(hasta)(0)) - CDbl(proporc(hasta - 1)(0)))) * (probab - CDbl(proporc(hasta - 1)(0))), 0, MidpointRounding.AwayFromZero)
                    End If
                    ' Stops at the first row reaching probab and leaves hasta there for the next
                    ' score.
                    Exit For
                End If
            Next
        Next
        Return final
    End Function
    Public Shared Sub restauraBase(ByVal rutacn As String, ByVal rtf As String)
        Dim respuesta As MsgBoxResult = MsgBox("Está a punto de reemplazar la base de datos existente. Es recomendable respaldar la base actual antes de reemplazarla, en caso de posible errores. ¿Desea continuar?", MsgBoxStyle.YesNo, "Precaución")
        ' Any answer other than Yes leaves the database untouched.
        If respuesta <> MsgBoxResult.Yes Then Exit Sub
        Dim carpeta As New FolderBrowserDialog
        carpeta.Description = "Seleccione la carpeta de origen de datos"
        carpeta.ShowNewFolderButton = False
        Dim diabre As Integer = carpeta.ShowDialog
        ' ShowDialog returns a DialogResult, and 1 is OK. Cancel falls through and does nothing.
        If diabre = 1 Then
            If File.Exists(carpeta.SelectedPath & "\DB50.bak") Then
                If Directory.Exists(carpeta.SelectedPath & "\Data") Then
                    'restaurando la base de datos
                    If Not ConexionDB.restauraBase(rutacn, carpeta.SelectedPath) Then
                        MsgBox("Importación no realizada", MsgBoxStyle.Information, "Listo")
                        Exit Sub
                    End If

                    'Copiando carpeta Data
                    Dim dir As New DirectoryInfo(carpeta.SelectedPath & "\Data")
                    For Each archivo In dir.GetFiles("*.cmp")
                        Using originalFileStream As FileStream = archivo.OpenRead()
                            ' The rtf path is joined directly to the file name, so it must already
                            ' end with a separator. Existing files of the same name are
                            ' overwritten by File.Create.
                            Using decompressedFileStream As FileStream = File.Create(rtf.ToString & archivo.Name.Remove(archivo.Name.Length - archivo.Extension.Length))
                                Using decompressionStream As New System.IO.Compression.DeflateStream(originalFileStream, System.IO.Compression.CompressionMode.Decompress)
                                    decompressionStream.CopyTo(decompressedFileStream)
                                End Using
                            End Using
                        End Using
                    Next
                    MsgBox("Restauración de datos realizada exitósamente.", MsgBoxStyle.Information, "Éxito")
                Else
                    MsgBox("No se pudo encontrar la carpeta Data en la carpeta especificada. Por favor, seleccione otra carpeta.", MsgBoxStyle.Critical, "Error")
                End If
            Else
                MsgBox("No se pudo encontrar el archivo DB50.bak en la carpeta especificada. Por favor, seleccione otra carpeta.", MsgBoxStyle.Critical, "Error")
            End If
        Else
            'Cancelada la ventana
        End If
    End Sub
    Public Shared Sub respaldaBase(ByVal rutacn As String, ByVal rtf As String)
        Dim carpeta As New FolderBrowserDialog
        carpeta.Description = "Seleccione la carpeta de destino de datos"
        carpeta.ShowNewFolderButton = True
        Dim diabre As Integer = carpeta.ShowDialog
        ' Only OK continues, as in restauraBase.
        If diabre = 1 Then
            If Directory.Exists(carpeta.SelectedPath) Then
                ' Data is created before the database backup so the compressed files have a
                ' destination. CreateDirectory does nothing if the folder already exists.
                Directory.CreateDirectory(carpeta.SelectedPath & "\Data")
                'respaldando la base de datos
                If Not ConexionDB.respaldaBase(rutacn, carpeta.SelectedPath) Then
                    MsgBox("Exportación no realizada", MsgBoxStyle.Information, "Listo")
                    Exit Sub
                End If

                'Copiando carpeta Data
                Dim dir As New DirectoryInfo(rtf)
                For Each archivo In dir.GetFiles("*.rtf")
                    Using originalFileStream As FileStream = archivo.OpenRead()
                        ' Keeping the .rtf extension and adding .cmp lets restauraBase recover the
                        ' original name by removing only the last extension.
                        Using compressedFileStream As FileStream = File.Create(carpeta.SelectedPath & "\Data\" & archivo.Name & ".cmp")
                            Using compressionStream As New System.IO.Compression.DeflateStream(compressedFileStream, System.IO.Compression.CompressionMode.Compress)
                                originalFileStream.CopyTo(compressionStream)
                            End Using
                        End Using
                    End Using
                Next

                MsgBox("Exportación realizada exitosamente", MsgBoxStyle.Information, "Listo")
            Else
                MsgBox("No se pudo encontrar la ruta especificada. Por favor, seleccione otra carpeta.", MsgBoxStyle.Critical, "Error")
            End If
        Else
            'Cancelada la ventana
        End If
    End Sub
    Public Shared Function notaMaxima(ByVal datos As DataGridView, ByVal col As Integer) As Decimal
        ' The search starts at 1, so an empty grid or values all below 1 return 1.
        Dim nota As Decimal = 1
        For i = 0 To datos.RowCount - 1
            If CDec(datos.Item(col, i).Value) > nota Then nota = datos.Item(col, i).Value
        Next
        Return nota
    End Function
    Public Shared Function notaMinima(ByVal datos As DataGridView, ByVal col As Integer) As Decimal
        ' The search starts at 850, so an empty grid or values all above 850 return 850.
        Dim nota As Decimal = 850
        For i = 0 To datos.RowCount - 1
            If CDec(datos.Item(col, i).Value) < nota Then nota = datos.Item(col, i).Value
        Next
        Return nota
    End Function
    Public Shared Function promedio(ByVal datos As DataGridView, ByVal col As Integer) As Decimal
        Dim prom As Decimal = 0
        For i = 0 To datos.RowCount - 1
            prom += CDec(datos.Item(col, i).Value)
        Next
        ' The mean is rounded to one decimal, half away from zero. An empty grid returns 0.
        If datos.RowCount > 0 Then prom = Math.Round(prom / datos.RowCount, 1, MidpointRounding.AwayFromZero)
        Return prom
    End Function
    Public Shared Function std(ByVal datos As DataGridView, ByVal col As Integer, ByVal promedio As Decimal) As Decimal
        Dim stdev As Decimal = 0
        For i = 0 To datos.RowCount - 1
            ' The power is computed as a Double and converted back to Decimal.
            stdev += CDec((CDec(datos.Item(col, i).Value) - promedio) ^ 2)
        Next
        ' Divides by the row count, not count minus one, giving the population deviation rounded
        ' to one decimal. Since the mean passed in is usually already rounded, the result can
        ' differ slightly from one computed with the exact mean.
        If datos.RowCount > 0 Then stdev = Math.Round(CDec(Math.Sqrt(stdev / datos.RowCount)), 1, MidpointRounding.AwayFromZero)
        Return stdev
    End Function
End Class
