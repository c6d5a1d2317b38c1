Public Class FuncionesTests

    <Fact>
    Public Sub VerRutAceptaDigitoCorrectoYRechazaOtro()
        Assert.True(Funciones.verRut("124"))
        Assert.True(Funciones.verRut("11111111-1".Replace("-", "")))
        Assert.False(Funciones.verRut("125"))
        Assert.False(Funciones.verRut("12.345"))
        Assert.False(Funciones.verRut(""))
    End Sub

    <Fact>
    Public Sub NotaSubeEnDosTramos()
        Assert.Equal(2.5D, Funciones.Nota(30, 60, 100, 1))
        Assert.Equal(5.5D, Funciones.Nota(80, 60, 100, 1))
        Assert.Equal(7D, Funciones.Nota(100, 60, 100, 1))
        ' with a minimum above 4 the line rises to 7 at p4 and stays there up to p7
        Assert.Equal(6D, Funciones.Nota(40, 80, 100, 5))
        Assert.Equal(7D, Funciones.Nota(90, 80, 100, 5))
    End Sub

    <Fact>
    Public Sub CorrectasYPuntajeSobreUnaPautaPequena()
        Dim matriz As New DataTable
        matriz.Columns.Add("Pregunta", GetType(Integer))
        For Each l In {"A", "B", "C", "D"}
            matriz.Columns.Add(l, GetType(Integer))
        Next
        matriz.Rows.Add(1, 0, 2, 0, 0)
        matriz.Rows.Add(2, 1, 0, 3, 0)
        Dim corr = Funciones.Correctas({matriz})
        Assert.Equal(2, CInt(corr(0)(0)("B")))
        Assert.Equal(1, CInt(corr(0)(1)("A")))
        Assert.Equal(2, CInt(corr(0)(1)("C")))
        Assert.Equal(0, CInt(corr(0)(1)("D")))
        Assert.Equal(5D, Funciones.Puntaje({matriz}, corr, 1, "bc", 0, 0))
        Assert.Equal(1D, Funciones.Puntaje({matriz}, corr, 1, "oa", 0, 0))
        Assert.Equal(1.25D, Funciones.Puntaje({matriz}, corr, 1, "bb", 4, 0))
    End Sub

    Private Shared Function Pauta(ParamArray filas As Integer()()) As DataTable
        Dim matriz As New DataTable
        For Each c In {"Pregunta", "A", "B", "C", "D"}
            matriz.Columns.Add(c, GetType(Integer))
        Next
        For Each f In filas
            matriz.Rows.Add(f.Cast(Of Object).ToArray())
        Next
        Return matriz
    End Function

    ''' <summary>Open question 3 worth 2, as PregAbtas and loadInfoAbtas give it, and 1.5 scored.</summary>
    Private Shared Function Abiertas(anulada As Boolean, ByRef alumno As DataTable) As DataTable
        alumno = New DataTable
        alumno.Columns.Add("Pregunta", GetType(Integer))
        alumno.Columns.Add("Puntaje", GetType(Decimal))
        alumno.Rows.Add(3, 1.5D)
        Dim info As New DataTable
        For Each c In {"IdPrueba", "Pregunta", "Enunciado", "PMax", "Salto", "Anulada"}
            info.Columns.Add(c)
        Next
        info.Rows.Add(1, 3, "", 2, 0, anulada)
        Return info
    End Function

    <Fact>
    Public Sub PuntuaUnaHojaConPonderadasYAbierta()
        Dim matriz = Pauta({1, 0, 2, 0, 0}, {2, 1, 0, 3, 0}, {3, 1, 0, 0, 0})
        Dim corr = Funciones.Correctas({matriz})
        Dim alumno As DataTable = Nothing
        Dim info = Abiertas(False, alumno)
        Dim dist = Funciones.DistResp(corr, 1, "bax", {matriz}, alumno, info)
        Assert.Equal({4.5D, 2.5D, 0D, 3D, 0D, 1.5D}, dist.Rows(0).ItemArray.Select(Function(v) CDec(v)))
        Dim ptje = Funciones.Puntaje({matriz}, corr, 1, "bax", 0, 1.5D)
        Dim total = Funciones.PuntajeTotal({matriz}, corr, info.DefaultView.ToTable(False, "Pregunta", "PMax", "Anulada"))
        Assert.Equal(4.5D, ptje)
        Assert.Equal(7, total)
        Dim rend = Funciones.Rendimiento(ptje, total)
        Assert.Equal(64.3D, rend)
        Assert.Equal(4.4D, ConexionDB.NotaEdu(rend, 60, 100, 1))
        Assert.Equal(3, Funciones.maxtablapregunta(matriz, 1))
        Assert.Equal(3, Funciones.sumatablapregunta(corr(0), 1))
        Assert.True(Funciones.tienePonderadas({matriz}))
        Assert.False(Funciones.tienePonderadas({Pauta({1, 0, 2, 0, 0})}))
        Dim grilla As New DataGridView
        For i = 0 To 8
            grilla.Columns.Add("c" & i, "c" & i)
        Next
        Assert.True(Funciones.verificaPauta("bh", grilla))
        Assert.Equal("2 0 0 0 0 0 0 0 1", String.Join(" ", grilla.Rows(1).Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value)))
        ' A key letter outside a-h, uppercase included, is refused and leaves an empty row.
        Assert.False(Funciones.verificaPauta("aB", grilla))
        Assert.Equal("2 0 0 0 0 0 0 0 0", String.Join(" ", grilla.Rows(1).Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value)))
    End Sub

    <Fact>
    Public Sub DistRespCuentaMultiplesOmitidasYAnuladas()
        Dim matriz = Pauta({1, 0, 2, 0, 0}, {2, 1, 0, 3, 0}, {3, 1, 0, 0, 0}, {4, 0, 0, 0, 0})
        Dim corr = Funciones.Correctas({matriz})
        Dim alumno As DataTable = Nothing
        Dim info = Abiertas(True, alumno)
        ' A multiple mark counts as wrong, a blank as omitted; the annulled open question and the
        ' question with no scoring option count nowhere.
        Dim dist = Funciones.DistResp(corr, 1, "m xa", {matriz}, alumno, info)
        Assert.Equal({0D, 2D, 3D, 0D, 0D, 0D}, dist.Rows(0).ItemArray.Select(Function(v) CDec(v)))
        Assert.Equal(5, Funciones.PuntajeTotal({matriz}, corr, info.DefaultView.ToTable(False, "Pregunta", "PMax", "Anulada")))
        ' A multiple mark is always penalised: a quarter of question 1's 2 points off question 2's 3.
        Assert.Equal(2.5D, Funciones.Puntaje({matriz}, corr, 1, "mcx ", 4, 0))
    End Sub

    <Fact>
    Public Sub NotaEduTablasFijasYRecta()
        Assert.Equal(4D, ConexionDB.NotaEdu(60, 60, 100, 1))
        Assert.Equal(4D, ConexionDB.NotaEdu(65, 65, 100, 1))
        ' Any other p4: floor 1 under 18 %, truncated line up to p4, rounded line above it.
        Assert.Equal(1D, ConexionDB.NotaEdu(17.5D, 50, 100, 1))
        Assert.Equal(3.4D, ConexionDB.NotaEdu(44, 50, 100, 1))
        Assert.Equal(5.8D, ConexionDB.NotaEdu(80, 50, 100, 1))
        Assert.Equal(6D, ConexionDB.NotaEdu(40, 80, 100, 5))
        Assert.Equal(7D, ConexionDB.NotaEdu(90, 80, 100, 5))
    End Sub

    <Fact>
    Public Sub EscalasSimcePsuYMini()
        Assert.Equal(364, Funciones.ResSIMCE(100))
        Assert.Equal(256, Funciones.ResSIMCE(50))
        Dim conv As New DataTable
        For Each c In {"PC", "PS", "P"}
            conv.Columns.Add(c, GetType(Integer))
        Next
        conv.Rows.Add(10, 400, 20)
        conv.Rows.Add(20, 500, 40)
        Dim psu = Function(p As Decimal, t As DataTable) String.Join(" ", Funciones.ResPSU(p, t).Rows(0).ItemArray)
        Assert.Equal("450 30", psu(15, conv))
        Assert.Equal("500 40", psu(20, conv))
        Assert.Equal("850 99", psu(21, conv))
        ' The 80-question table rescaled to a 4-question test.
        conv.Rows.Clear()
        conv.Rows.Add(0, 150, 1)
        conv.Rows.Add(40, 500, 50)
        conv.Rows.Add(80, 850, 99)
        Dim mini = Funciones.ajusteMini(conv, 4)
        Assert.Equal({"0 150 1", "1 325 26", "2 500 50", "3 675 75", "4 850 99"}, mini.AsEnumerable.Select(Function(f) String.Join(" ", f.ItemArray)))
        Assert.Equal("675 75", psu(3, mini))
    End Sub
End Class
