Imports System.IO

''' <summary>
''' Backup and restore with the question files. The database step (ConexionDB.respaldaBase and
''' restauraBase) is SQL Server's BACKUP/RESTORE DATABASE behind an icacls .bat that Process.Start
''' cannot run here, so the tests follow the wrappers up to that step.
''' </summary>
Public Class RespaldoTests

    Private Shared Function Carpeta(nombre As String) As String
        Dim ruta = Path.Combine(Path.GetTempPath(), nombre)
        If Directory.Exists(ruta) Then Directory.Delete(ruta, True)
        Directory.CreateDirectory(ruta)
        Return ruta
    End Function

    <Fact>
    Public Sub RespaldaEnLaCarpetaElegidaHastaElPasoDeSQLServer()
        Dim rutacn = BaseDatos.Nueva("t_i15_resp")
        Dim destino = Carpeta("t_i15_resp")
        Assert.Throws(Of ComponentModel.Win32Exception)(
            Sub() Dialogos.Cerrar(Sub() Funciones.respaldaBase(rutacn, Carpeta("t_i15_rtf") & "/"), ruta:=destino))
        Assert.True(Directory.Exists(Path.Combine(destino, "Data")))
        ' The temporary folder goes at the "drive root" of the chosen path, and the .bat grants SQL Server's account on it.
        Assert.Equal("icacls /tmTalnevio /grant MSSQL$TALNEVIO:(F,WD)", File.ReadAllText(Path.Combine(Application.StartupPath, "Permisos.bat")))
        Directory.Delete("/tmTalnevio")
    End Sub

    <Fact>
    Public Sub RestauraSoloSiSeConfirmaYLaCarpetaTraeElRespaldo()
        Dim rutacn = BaseDatos.Nueva("t_i15_resp")
        Dim origen = Carpeta("t_i15_resp")
        Dim pregunta = "Precaución: Está a punto de reemplazar la base de datos existente. Es recomendable respaldar la base actual antes de reemplazarla, en caso de posible errores. ¿Desea continuar?"
        ' No: the folder dialog never opens.
        Assert.Equal({pregunta}, Dialogos.Cerrar(Sub() Funciones.restauraBase(rutacn, origen & "/"), DialogResult.No, origen))
        Dim vistos = Dialogos.Cerrar(Sub() Funciones.restauraBase(rutacn, origen & "/"), DialogResult.Yes, origen)
        Assert.Equal(3, vistos.Count)
        Assert.Equal("Error: No se pudo encontrar el archivo DB50.bak en la carpeta especificada. Por favor, seleccione otra carpeta.", vistos(2))
        File.WriteAllText(Path.Combine(origen, "DB50.bak"), "")
        vistos = Dialogos.Cerrar(Sub() Funciones.restauraBase(rutacn, origen & "/"), DialogResult.Yes, origen)
        Assert.Equal("Error: No se pudo encontrar la carpeta Data en la carpeta especificada. Por favor, seleccione otra carpeta.", vistos(2))
    End Sub
End Class
