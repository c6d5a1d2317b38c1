Imports System.IO

''' <summary>File helpers used around the workbook imports.</summary>
Public Class ArchivosTests

    <Fact>
    Public Sub IsFileOpenYCerrarExcel()
        Dim ruta = Path.Combine(Path.GetTempPath(), "t_i15_libro.xlsx")
        File.WriteAllText(ruta, "x")
        Assert.False(Funciones.isFileOpen(ruta))
        Using tomado As New FileStream(ruta, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.True(Funciones.isFileOpen(ruta))
        End Using
        File.Delete(ruta)
        ' A missing file counts as open too.
        Assert.True(Funciones.isFileOpen(ruta))

        ' A process named Excel (a copy of sleep): cerrarExcel ends it when it has no window title.
        ' Mono reports the title of a windowless process as "null", so here it is left running.
        Dim exe = Path.Combine(Path.GetTempPath(), "t_i15_bin", "Excel")
        Directory.CreateDirectory(Path.GetDirectoryName(exe))
        If Not File.Exists(exe) Then File.Copy("/bin/sleep", exe)
        Using p = Process.Start(New ProcessStartInfo(exe, "30") With {.UseShellExecute = False})
            Threading.Thread.Sleep(200)
            Dim sinVentana = Process.GetProcessById(p.Id).MainWindowTitle = ""
            Funciones.cerrarExcel()
            Assert.Equal(sinVentana, p.WaitForExit(2000))
            If Not p.HasExited Then p.Kill()
        End Using
    End Sub
End Class
