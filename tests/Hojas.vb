Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Draws an answer sheet at about 200 dpi (1700 x 2600, white, black marks): top marks at y 60,
''' eleven RUT marks (x 50-79, tops 140 + 39k), the RUT and form bubbles, answer row marks at the
''' given tops, and filled bubbles r = 8 at row mark right edge + offset * Kx. dy moves it all down.
''' </summary>
Public Class Hoja
    Public Const Kx As Double = 78.706
    Private ReadOnly bmp As New Bitmap(1700, 2600, PixelFormat.Format24bppRgb)
    Private ReadOnly g As Graphics = Graphics.FromImage(bmp)
    Private ReadOnly dy As Integer
    Private ReadOnly tops As New List(Of Integer)

    ''' <param name="rut">8 digit columns and the check digit, e.g. "12345678k"; a space leaves a column blank.</param>
    Public Sub New(rut As String, Optional forma As Integer = 0, Optional dy As Integer = 0, Optional superior As Boolean = True)
        Me.dy = dy
        g.Clear(Color.White)
        If superior Then
            g.FillRectangle(Brushes.Black, 40, 60 + dy, 40, 25)
            g.FillRectangle(Brushes.Black, 710, 60 + dy, 40, 25)
        End If
        For k = 0 To 10
            g.FillRectangle(Brushes.Black, 50, 140 + 39 * k + dy, 30, 16)
        Next
        Dim columnas = {0, 0.5, 1.25, 1.75, 2.25, 3, 3.5, 4, 4.75}
        For j = 0 To 8
            If rut(j) <> " "c Then Burbuja(79 + (1.25 + columnas(j)) * Kx, 148 + 39 * If(rut(j) = "k"c, 10, Val(rut(j))))
        Next
        If forma > 0 Then Burbuja(79 + (7.85 + 0.5 * (forma - 1)) * Kx, 148)
    End Sub

    ''' <summary>Answer row marks: n rows from y 680 at this pitch; with bloques, 39 more after every 5 rows.</summary>
    Public Function Filas(n As Integer, paso As Integer, Optional bloques As Boolean = False, Optional x As Integer = 50) As Hoja
        tops.Clear()
        For i = 0 To n - 1
            tops.Add(680 + paso * i + If(bloques, 39 * (i \ 5), 0))
            g.FillRectangle(Brushes.Black, x, tops(i) + dy, 30, 16)
        Next
        Return Me
    End Function

    ''' <summary>
    ''' Fills answers: question q sits on row ((q-1) mod filas)+1, column (q-1)\filas, which moves
    ''' paso units right. "o" leaves it blank, "m" fills the first two options. Offsets are in units
    ''' right of the mark edge x0 (negative: left of it). cuadro fills the SIMCE box instead.
    ''' </summary>
    Public Function Contestar(resp As String, filas As Integer, paso As Double, offsets As Double(), Optional x0 As Integer = 79, Optional cuadro As Boolean = False) As Hoja
        For q = 0 To resp.Length - 1
            Dim elegidas = If(resp(q) = "m"c, {0, 1}, If(resp(q) = "o"c, New Integer() {}, {AscW(resp(q)) - AscW("a"c)}))
            For Each o In elegidas
                Dim x = x0 + (offsets(o) + paso * (q \ filas)) * Kx
                Dim y = tops(q Mod filas) + 8
                If cuadro Then g.FillRectangle(Brushes.Black, CSng(x + 9), y - 14 + dy, 29, 30) Else Burbuja(x, y)
            Next
        Next
        Return Me
    End Function

    Private Sub Burbuja(x As Double, y As Double)
        g.FillEllipse(Brushes.Black, CSng(x - 8), CSng(y - 8 + dy), 16, 16)
    End Sub

    ''' <summary>
    ''' The sheet reloaded from PNG (Mono aborts on RotateFlip of a bitmap drawn with Graphics),
    ''' turned by grados about its centre as a sheet fed askew.
    ''' </summary>
    Public Function Imagen(Optional grados As Single = 0) As Bitmap
        Dim hoja = bmp
        If grados <> 0 Then
            hoja = New Bitmap(1700, 2600, PixelFormat.Format24bppRgb)
            Using gi = Graphics.FromImage(hoja)
                gi.Clear(Color.White)
                gi.TranslateTransform(850, 1300)
                gi.RotateTransform(grados)
                gi.TranslateTransform(-850, -1300)
                gi.DrawImage(bmp, 0, 0, 1700, 2600)
            End Using
        End If
        Dim ms As New MemoryStream
        hoja.Save(ms, ImageFormat.Png)
        Return New Bitmap(ms)
    End Function
End Class
