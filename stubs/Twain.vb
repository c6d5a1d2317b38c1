' Stand-in for the TWAIN scanner library (MainCode.TwainHandler and MainCode.Twain; TWAIN is a
' Windows device driver). A "source" is a folder of page images, and its info is the folder's path.
' The sources are the folders under %TALNEVIO_TWAIN% (default: Documents\Twain). A scan copies the
' pages, in name order, to new files of the type asked for, as 24-bpp RGB at 200 dpi.
Imports System.Drawing.Imaging
Imports System.IO

Namespace MainCode

    Public Class Twain
        Private fuente As String = ""

        ''' <summary>
        ''' The "Select Source" dialog: a single source is taken as it is, otherwise the user picks
        ''' its folder. Cancelling leaves no source selected.
        ''' </summary>
        Public Sub SelectImageSource()
            Dim raiz As String = Environment.GetEnvironmentVariable("TALNEVIO_TWAIN")
            If String.IsNullOrEmpty(raiz) Then raiz = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Twain")
            Dim fuentes As String() = If(Directory.Exists(raiz), Directory.GetDirectories(raiz), New String() {})
            fuente = ""
            If fuentes.Length = 1 Then
                fuente = fuentes(0)
            Else
                Using dialogo As New FolderBrowserDialog With {.Description = "Select Source", .SelectedPath = raiz}
                    If dialogo.ShowDialog() = DialogResult.OK Then fuente = dialogo.SelectedPath
                End Using
            End If
        End Sub

        Public Function GetSelectedSourceInfo() As String
            Return fuente
        End Function
    End Class

    Public Class TwainHandler
        Implements IDisposable
        Private twain As New Twain

        Public Function GetScanObj() As Twain
            Return twain
        End Function

        ''' <summary>
        ''' Scans every page of the source (asking for one when scannerInfo is empty) and returns
        ''' them in memory. A missing source throws.
        ''' </summary>
        Public Function ScanAndReturnImages(imageType As String, closeUIAfterTransfer As Boolean, scannerInfo As String) As List(Of Image)
            If scannerInfo = "" Then
                twain.SelectImageSource()
                scannerInfo = twain.GetSelectedSourceInfo()
            End If
            If Not Directory.Exists(scannerInfo) Then Throw New IOException("Fuente de escaneo no disponible: " & scannerInfo)
            Dim paginas As New List(Of Image)
            For Each archivo In Directory.GetFiles(scannerInfo).OrderBy(Function(a) a, StringComparer.Ordinal)
                Try
                    Using leido As New Bitmap(New MemoryStream(File.ReadAllBytes(archivo)))
                        Dim pagina As Bitmap = leido.Clone(New Rectangle(0, 0, leido.Width, leido.Height), PixelFormat.Format24bppRgb)
                        pagina.SetResolution(200, 200)
                        paginas.Add(pagina)
                    End Using
                Catch ex As ArgumentException
                    ' Not an image: the feeder skips it.
                End Try
            Next
            Return paginas
        End Function

        ''' <summary>
        ''' Scans as ScanAndReturnImages and saves each page to a new folder under the temp folder,
        ''' as pagina1, pagina2... with the extension asked for. Returns the full paths in page order.
        ''' </summary>
        Public Function SelectSourceAndScan(imageType As String, closeUIAfterTransfer As Boolean, scannerInfo As String) As List(Of String)
            Dim carpeta As String = Path.Combine(Path.GetTempPath(), "Escaneo_" & Guid.NewGuid().ToString("N"))
            Dim formato As ImageFormat
            Select Case imageType.ToLowerInvariant()
                Case ".png" : formato = ImageFormat.Png
                Case ".bmp" : formato = ImageFormat.Bmp
                Case ".tif", ".tiff" : formato = ImageFormat.Tiff
                Case ".gif" : formato = ImageFormat.Gif
                Case Else : formato = ImageFormat.Jpeg
            End Select
            Dim rutas As New List(Of String)
            Dim paginas = ScanAndReturnImages(imageType, closeUIAfterTransfer, scannerInfo)
            Directory.CreateDirectory(carpeta)
            For Each pagina In paginas
                rutas.Add(Path.Combine(carpeta, "pagina" & (rutas.Count + 1) & imageType))
                pagina.Save(rutas.Last(), formato)
                pagina.Dispose()
            Next
            Return rutas
        End Function

        ''' <summary>Closes the session; nothing stays open between scans, so it may run any number of times.</summary>
        Public Sub Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
