''' <summary>
''' Gives each call its own MainCode.TwainHandler, used to pick a scan source, scan to a list of
''' strings, or scan to in-memory images. Every function closes and then disposes its handler on
''' both success and failure. Any exception becomes an empty list or empty string, so callers cannot
''' tell a failure from a scan that returned nothing.
''' </summary>
Public Module TwainOperations
    Public Function ScanImages(Optional ImageType As String = ".jpg", Optional CloseScannerUIAfterImageTransfer As Boolean = True, Optional ScannerInfo As String = "") As List(Of String)
        ' Built outside the Try, so a constructor failure reaches the caller instead of an empty
        ' list.
        Dim ScanManager = New MainCode.TwainHandler
        Try
            Dim ImagesLocation = ScanManager.SelectSourceAndScan(ImageType, CloseScannerUIAfterImageTransfer, ScannerInfo)
            ScanManager.Close()
            ScanManager.Dispose()
            Return ImagesLocation
        Catch ex As Exception
            ScanManager.Close()
            ScanManager.Dispose()
            Return New List(Of String)
        End Try
    End Function
    Public Function ScanImage(imageType As String, CloseUI As Boolean, ScannerInfo As String) As List(Of Image)
        Dim ScanManager As MainCode.TwainHandler = Nothing
        Try
            ' Built inside the Try, so the Catch must check for Nothing.
            ScanManager = New MainCode.TwainHandler
            Dim Imagenes = ScanManager.ScanAndReturnImages(imageType, CloseUI, ScannerInfo)
            ScanManager.Close()
            ScanManager.Dispose()
            Return Imagenes
        Catch ex As Exception
            If ScanManager IsNot Nothing Then
                ScanManager.Close()
                ScanManager.Dispose()
            End If
            Return New List(Of Image)
        End Try
    End Function
    Public Function GetScanSource() As String
        Dim ScanManager As MainCode.TwainHandler = Nothing
        Try
            ScanManager = New MainCode.TwainHandler
            Dim ScanObj As MainCode.Twain = ScanManager.GetScanObj()
            ScanObj.SelectImageSource()
            ' Scanner.Scan later passes this string back to ScanImages as ScannerInfo.
            Dim Scanner As String = ScanObj.GetSelectedSourceInfo()
            ScanManager.Close()
            ScanManager.Dispose()
            Return Scanner
        Catch ex As Exception
            If ScanManager IsNot Nothing Then
                ScanManager.Close()
                ScanManager.Dispose()
            End If
            Return ""
        End Try
    End Function

End Module
