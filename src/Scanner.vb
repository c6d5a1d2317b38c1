''' <summary>
''' Stores a picked scan source's description in the ByRef string, then scans JPEG images from it.
''' </summary>
Public Class Scanner
    Public Shared Sub selScanner(ByRef rutaScanner As String)
        rutaScanner = TwainOperations.GetScanSource()
    End Sub
    Public Shared Function Scan(ByRef rutascanner As String) As List(Of String)
        Return TwainOperations.ScanImages(".jpg", True, rutascanner)
    End Function
End Class
