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

    <Fact>
    Public Sub MsgBoxSeCierraYSeLee()
        Dim vistos = Dialogos.Cerrar(Sub() MsgBox("hola", MsgBoxStyle.Critical, "Error"))
        Assert.Equal({"Error: hola"}, vistos)
    End Sub
End Class
