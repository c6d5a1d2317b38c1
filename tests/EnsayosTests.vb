''' <summary>Ensayos (SIMCE, PSU, PTU and PME exam families), their conversion tables, axes and cut-offs.</summary>
Public Class EnsayosTests
    Private Shared Function Filas(t As DataTable) As String
        Return String.Join("|", t.AsEnumerable().Select(Function(f) String.Join(" ", f.ItemArray)))
    End Function

    Private Shared Function Rels(valores As Integer()) As DataTable
        Dim t As New DataTable
        t.Columns.Add("Nombre")
        t.Columns.Add("Id")
        For Each v In valores
            t.Rows.Add("x", v)
        Next
        Return t
    End Function

    <Fact>
    Public Sub CrearEditarYBorrarEnsayos()
        Dim r = PruebasTests.Colegio("t_i7_ensayos")
        BaseDatos.Ejecutar(r, "INSERT INTO RelAsigGrad(IdRel,IdAsignatura,IdGrado) VALUES (4,2,12);")
        Dim simce, psu, repetido As Integer, lb As New ListBox, lista, listaPsu, asig, asigPsu As DataTable
        Dim sinConv = Rels({2})
        sinConv.Columns.RemoveAt(0)
        Dim vistos = Dialogos.Cerrar(Sub()
                                         simce = ConexionDB.addEnsayosSinConv(r, "SIMCE 2", 240, 290, sinConv, "SIMCE")
                                         repetido = ConexionDB.addEnsayosSinConv(r, "SIMCE 2", 1, 1, sinConv, "SIMCE")
                                         Dim asigs = Rels({2})
                                         asigs.Columns.RemoveAt(0)
                                         psu = ConexionDB.addEnsayosSinConv(r, "PSU 2", 0, 0, asigs, "PSU")
                                         For Each v As DataRowView In Rels({1}).DefaultView
                                             lb.Items.Add(v)
                                         Next
                                         ConexionDB.addEnsayos(r, "SIMCE 3", 230, 280, lb, "SIMCE", "")
                                         ConexionDB.updateEnsayos(r, "SIMCE Lenguaje", 245, 295, "SIMCE", simce)
                                         lista = ConexionDB.loadEnsayos(r, "SIMCE")
                                         listaPsu = ConexionDB.loadEnsayos(r, "PSU")
                                         asig = ConexionDB.getAsig(r, simce, "SIMCE")
                                         asigPsu = ConexionDB.getAsig(r, psu, "PSU")
                                         ConexionDB.delEnsayo(r, "PSU", 1)
                                     End Sub)
        Assert.Empty(vistos)
        Assert.Equal(-1, repetido)
        Assert.Equal($"{simce + 1} SIMCE 3 1° Básico 1 230 280|1 SIMCE Len 2° Básico 2 250 300|{simce} SIMCE Lenguaje 2° Básico 2 245 295", Filas(lista))
        Assert.Equal(psu & " PSU 2|1 PSU Mat", Filas(listaPsu))
        Assert.Equal("Lenguaje 1", Filas(asig))
        Assert.Equal("3|4", Filas(BaseDatos.Tabla(r, $"SELECT IdRel FROM DistEnsayosPSU WHERE IdEnsayo={psu} ORDER BY IdRel")))
        Assert.Equal("Matematica 2", Filas(asigPsu))
        Assert.Equal(0L, CLng(BaseDatos.Valor(r, "SELECT COUNT(*) FROM EnsayosPSU WHERE IdEnsayo=1")))
    End Sub
End Class
