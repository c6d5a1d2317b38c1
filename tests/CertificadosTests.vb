Imports System.IO

''' <summary>Teacher certificate and file encryption, with the key the code carries.</summary>
Public Class CertificadosTests

    ''' <summary>
    ''' Deletes and recreates the temp folder, so each test starts from an empty directory.
    ''' </summary>
    Private Shared Function Carpeta() As String
        Dim ruta = Path.Combine(Path.GetTempPath(), "t_i15_cert")
        If Directory.Exists(ruta) Then Directory.Delete(ruta, True)
        Directory.CreateDirectory(ruta)
        Return ruta
    End Function

    <Fact>
    Public Sub CertificadoYArchivoCifradoVanYVuelven()
        Dim dir = Carpeta()
        Dim cert = Path.Combine(dir, "profesor.cert")
        Funciones.crearCert(cert, "SERIE-0042")
        ' crearCert writes the serial so that its text does not appear in the file, and leerCert
        ' still returns it intact.
        Assert.DoesNotContain("SERIE", File.ReadAllText(cert))
        Assert.Equal("SERIE-0042", Funciones.leerCert(cert))

        Dim rtf = Path.Combine(dir, "7_Pregunta.rtf")
        File.WriteAllText(rtf, "{\rtf1 ¿cuánto es 2+2?}")
        ' encriptarRTF leaves the .rtf in place and writes the encrypted bytes beside it, under
        ' the same name with the extension .000.
        Funciones.encriptarRTF(rtf)
        Dim cifrado = File.ReadAllBytes(Path.Combine(dir, "7_Pregunta.000"))
        Assert.NotEqual(File.ReadAllBytes(rtf), cifrado)
        Assert.Equal("{\rtf1 ¿cuánto es 2+2?}", Funciones.Desencriptar(cifrado))
        Assert.Equal("hola", Funciones.Desencriptar(Funciones.Encriptar(Text.Encoding.UTF8.GetBytes("hola"))))
    End Sub

    <Fact>
    Public Sub LeerCertDeOtroArchivoDaError()
        Dim otro = Path.Combine(Carpeta(), "otro.txt")
        File.WriteAllText(otro, "no soy un certificado")
        ' When a file was not written by crearCert, leerCert returns the string Error instead of
        ' throwing.
        Assert.Equal("Error", Funciones.leerCert(otro))
    End Sub
End Class
