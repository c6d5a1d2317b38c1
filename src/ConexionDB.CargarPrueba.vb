' Builds an Estructuras.Prueba for one test by looking up its Id in a list of tests and reading
' the first row of the DataTable returned by loadPrueba. The value of tipo picks which columns of
' that row feed which arguments of nueva, since the row layout differs by test type. Column 1 is
' never read. PregA is copied afterwards only when the table has that column.
Imports MySql.Data.MySqlClient
Partial Public Class ConexionDB
#Region "Importar Pruebas"
    ''' <summary>
    ''' Only the Id in row fila of pruebas is used.
    ''' </summary>
    Public Shared Function cargarPrueba(ruta As String, fila As Integer, pruebas As DataTable, ByVal tipo As String) As Estructuras.Prueba
        Dim prueba As New Estructuras.Prueba
        Dim maestro As New DataTable
        maestro = loadPrueba(ruta, tipo, pruebas(fila)("Id"))
        ' fila now indexes maestro, so only its first row is read, and an empty result throws
        ' here.
        fila = 0
        If tipo = "Curr" Then
            ' "Curr" maps columns exactly like the non-Test branch below.
            prueba = prueba.nueva(maestro(fila)(0), maestro(fila)(2), maestro(fila)(3), tipo, maestro(fila)(4), Convert.ToInt32(CDec(maestro(fila)(5))), maestro(fila)(6), maestro(fila)(7), maestro(fila)(8), maestro(fila)(9), 0, CType(maestro(fila)(10), Boolean), maestro(fila)(11), 0, 0, 0, Nothing, maestro(fila)(12), CType(maestro(fila)(13), Boolean), CType(maestro(fila)(14), Boolean))
        ElseIf tipo = "Diag" Or tipo = "Universitario" Or tipo = "Libre" Or tipo = "Test" Or tipo = "PME" Or tipo = "TP" Or tipo = "Base" Then
            If tipo = "Test" Then
                ' "Test" rows lack the third field, so later columns shift down one. For example,
                ' column 7 fills the tenth argument instead of column 9.
                prueba = prueba.nueva(maestro(fila)(0), maestro(fila)(2), 0, tipo, maestro(fila)(3), Convert.ToInt32(CDec(maestro(fila)(4))), maestro(fila)(5), maestro(fila)(6), 0, maestro(fila)(7), 0, CType(maestro(fila)(8), Boolean), maestro(fila)(9), 0, 0, 0, Nothing, 0, False, False)
            Else
                prueba = prueba.nueva(maestro(fila)(0), maestro(fila)(2), maestro(fila)(3), tipo, maestro(fila)(4), Convert.ToInt32(CDec(maestro(fila)(5))), maestro(fila)(6), maestro(fila)(7), maestro(fila)(8), maestro(fila)(9), 0, CType(maestro(fila)(10), Boolean), maestro(fila)(11), 0, 0, 0, Nothing, maestro(fila)(12), CType(maestro(fila)(13), Boolean), CType(maestro(fila)(14), Boolean))
            End If
        ElseIf tipo = "SIMCE" Then
            ' SIMCE skips column 11 and treats any nonzero number in columns 13 and 14 as True.
            prueba = prueba.nueva(maestro(fila)(0), maestro(fila)(2), maestro(fila)(3), tipo, maestro(fila)(4), Convert.ToInt32(CDec(maestro(fila)(5))), maestro(fila)(6), maestro(fila)(7), maestro(fila)(8), 0, 0, CType(maestro(fila)(9), Boolean), maestro(fila)(10), 0, 0, 0, Nothing, maestro(fila)(12), CInt(maestro(fila)(13)) <> 0, CInt(maestro(fila)(14)) <> 0)
        Else
            ' For any other tipo, a zero in column 11 becomes 80. So 0 gives 80 and 65 stays 65.
            If CInt(maestro(fila)(11)) = 0 Then
                prueba = prueba.nueva(maestro(fila)(0), maestro(fila)(2), maestro(fila)(3), tipo, maestro(fila)(4), Convert.ToInt32(CDec(maestro(fila)(5))), maestro(fila)(6), maestro(fila)(7), maestro(fila)(8), 0, maestro(fila)(9), CType(maestro(fila)(10), Boolean), 80, 0, 0, 0, Nothing, maestro(fila)(13), CInt(maestro(fila)(14)) <> 0, CInt(maestro(fila)(15)) <> 0)
            Else
                prueba = prueba.nueva(maestro(fila)(0), maestro(fila)(2), maestro(fila)(3), tipo, maestro(fila)(4), Convert.ToInt32(CDec(maestro(fila)(5))), maestro(fila)(6), maestro(fila)(7), maestro(fila)(8), 0, maestro(fila)(9), CType(maestro(fila)(10), Boolean), maestro(fila)(11), 0, 0, 0, Nothing, maestro(fila)(13), CInt(maestro(fila)(14)) <> 0, CInt(maestro(fila)(15)) <> 0)
            End If
        End If
        ' PregA, the open-question count, is selected last where the test's table has it.
        If maestro.Columns.Contains("PregA") Then prueba.prega = maestro(fila)("PregA")

        Return prueba
    End Function

#End Region
End Class
