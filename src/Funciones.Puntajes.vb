' Scores answer strings against per-form answer tables and converts the resulting scores to other
' scales. Puntaje reads one answer character per row of the chosen form. It adds the value of a
' credited option and, when a deduction divisor is given, subtracts a fraction of the keyed
' option's value for wrong or "m" answers. PuntajeTotal computes the highest reachable total from
' the first form, letting a table of per-question maxima override the keyed values. ResPSU
' interpolates a score within an ascending conversion table, ResSIMCE applies a fixed linear map,
' and the methods share no state.
Partial Public Class Funciones
    ''' <summary>
    ''' matriz and corr are indexed by forma - 1, so forma is one-based, and columns 1 to 8 of both
    ''' line up with options "a" to "h". respuesta must hold at least as many characters as the form
    ''' has rows, since character i is read for row i.
    ''' </summary>
    Public Shared Function Puntaje(ByVal matriz() As DataTable, ByVal corr() As DataTable, ByVal forma As Integer, ByVal respuesta As String, ByVal descuento As Integer, ByVal ptjeabtas As Decimal) As Decimal
        ' The starting value ptjeabtas is carried into the sum, so it is also subject to the final
        ' clamp and rounding.
        Puntaje = ptjeabtas
        For i As Integer = 0 To matriz(forma - 1).Rows.Count - 1
            ' Each character is matched case-sensitively. Any character other than "a" to "h" or
            ' "m", such as a blank, leaves the score unchanged for that row.
            Select Case respuesta(i).ToString
                Case "a"
                    ' A corr value of 0 in the chosen column marks a wrong option. Any other
                    ' value, not only 2, earns the matriz value in that column.
                    If CInt(corr(forma - 1).Rows(i).Item(1)) = 0 Then
                        If descuento > 0 Then
                            Dim valor As Integer = 0
                            ' The deduction comes from the keyed option, the first of columns 1 to
                            ' 8 whose corr value is 2. If no column has 2, valor stays 0 and
                            ' nothing is subtracted.
                            For j As Integer = 1 To 8
                                If CInt(corr(forma - 1).Rows(i).Item(j)) = 2 Then
                                    valor = CInt(matriz(forma - 1).Rows(i).Item(j))
                                    Exit For
                                End If
                            Next
                            ' The / operator on two Integers yields a Double, so the fraction is
                            ' kept: a keyed value of 3 with descuento 4 subtracts 0.75.
                            Puntaje -= CDec(valor / descuento)
                        End If
                    Else
                        Puntaje += CInt(matriz(forma - 1).Rows(i).Item(1))
                    End If

                ' The cases "b" to "h" repeat the "a" logic, each checking and crediting its own
                ' column, 2 through 8.
                Case "b"
                    If CInt(corr(forma - 1).Rows(i).Item(2)) = 0 Then
                        If descuento > 0 Then
                            Dim valor As Integer = 0
                            For j As Integer = 1 To 8
                                If CInt(corr(forma - 1).Rows(i).Item(j)) = 2 Then
                                    valor = CInt(matriz(forma - 1).Rows(i).Item(j))
                                    Exit For
                                End If
                            Next
                            Puntaje -= CDec(valor / descuento)
                        End If
                    Else
                        Puntaje += CInt(matriz(forma - 1).Rows(i).Item(2))
                    End If

                Case "c"
                    If CInt(corr(forma - 1).Rows(i).Item(3)) = 0 Then
                        If descuento > 0 Then
                            Dim valor As Integer = 0
                            For j As Integer = 1 To 8
                                If CInt(corr(forma - 1).Rows(i).Item(j)) = 2 Then
                                    valor = CInt(matriz(forma - 1).Rows(i).Item(j))
                                    Exit For
                                End If
                            Next
                            Puntaje -= CDec(valor / descuento)
                        End If
                    Else
                        Puntaje += CInt(matriz(forma - 1).Rows(i).Item(3))
                    End If

                Case "d"
                    If CInt(corr(forma - 1).Rows(i).Item(4)) = 0 Then
                        If descuento > 0 Then
                            Dim valor As Integer = 0
                            For j As Integer = 1 To 8
                                If CInt(corr(forma - 1).Rows(i).Item(j)) = 2 Then
                                    valor = CInt(matriz(forma - 1).Rows(i).Item(j))
                                    Exit For
                                End If
                            Next
                            Puntaje -= CDec(valor / descuento)
                        End If
                    Else
                        Puntaje += CInt(matriz(forma - 1).Rows(i).Item(4))
                    End If

                Case "e"
                    If CInt(corr(forma - 1).Rows(i).Item(5)) = 0 Then
                        If descuento > 0 Then
                            Dim valor As Integer = 0
                            For j As Integer = 1 To 8
                                If CInt(corr(forma - 1).Rows(i).Item(j)) = 2 Then
                                    valor = CInt(matriz(forma - 1).Rows(i).Item(j))
                                    Exit For
                                End If
                            Next
                            Puntaje -= CDec(valor / descuento)
                        End If
                    Else
                        Puntaje += CInt(matriz(forma - 1).Rows(i).Item(5))
                    End If

                Case "f"
                    If CInt(corr(forma - 1).Rows(i).Item(6)) = 0 Then
                        If descuento > 0 Then
                            Dim valor As Integer = 0
                            For j As Integer = 1 To 8
                                If CInt(corr(forma - 1).Rows(i).Item(j)) = 2 Then
                                    valor = CInt(matriz(forma - 1).Rows(i).Item(j))
                                    Exit For
                                End If
                            Next
                            Puntaje -= CDec(valor / descuento)
                        End If
                    Else
                        Puntaje += CInt(matriz(forma - 1).Rows(i).Item(6))
                    End If

                Case "g"
                    If CInt(corr(forma - 1).Rows(i).Item(7)) = 0 Then
                        If descuento > 0 Then
                            Dim valor As Integer = 0
                            For j As Integer = 1 To 8
                                If CInt(corr(forma - 1).Rows(i).Item(j)) = 2 Then
                                    valor = CInt(matriz(forma - 1).Rows(i).Item(j))
                                    Exit For
                                End If
                            Next
                            Puntaje -= CDec(valor / descuento)
                        End If
                    Else
                        Puntaje += CInt(matriz(forma - 1).Rows(i).Item(7))
                    End If

                Case "h"
                    If CInt(corr(forma - 1).Rows(i).Item(8)) = 0 Then
                        If descuento > 0 Then
                            Dim valor As Integer = 0
                            For j As Integer = 1 To 8
                                If CInt(corr(forma - 1).Rows(i).Item(j)) = 2 Then
                                    valor = CInt(matriz(forma - 1).Rows(i).Item(j))
                                    Exit For
                                End If
                            Next
                            Puntaje -= CDec(valor / descuento)
                        End If
                    Else
                        Puntaje += CInt(matriz(forma - 1).Rows(i).Item(8))
                    End If

                ' "m" has no column to credit, so it only ever subtracts, and only when descuento
                ' is positive.
                Case "m"
                    If descuento > 0 Then
                        Dim valor As Integer = 0
                        For j As Integer = 1 To 8
                            If CInt(corr(forma - 1).Rows(i).Item(j)) = 2 Then
                                valor = CInt(matriz(forma - 1).Rows(i).Item(j))
                                Exit For
                            End If
                        Next
                        Puntaje -= CDec(valor / descuento)
                    End If
            End Select
        Next

        ' A negative total becomes exactly 0. Otherwise halves at the third decimal round away
        ' from zero, so 2.125 becomes 2.13.
        If Puntaje < 0 Then
            Puntaje = 0
        Else
            Puntaje = Math.Round(Puntaje, 2, MidpointRounding.AwayFromZero)
        End If
    End Function

    ''' <summary>
    ''' Only form 0 is read, so the maximum is taken as the same for every form. ptjesabtas must
    ''' have the columns "Pregunta", "PMax" and "Anulada".
    ''' </summary>
    Public Shared Function PuntajeTotal(ByVal matriz() As DataTable, ByVal corr() As DataTable, ByVal ptjesabtas As DataTable) As Integer
        Dim i, j As Integer
        ' An empty ptjesabtas skips the lookup entirely, and every question then contributes its
        ' keyed value.
        Dim buscaptje As Boolean = ptjesabtas.Rows.Count > 0
        PuntajeTotal = 0
        Dim sumaPMax As Decimal = 0
        For i = 0 To matriz(0).Rows.Count - 1
            If buscaptje Then
                Dim ptje As Decimal = 0
                Dim encontrada As Boolean = False
                For j = 0 To ptjesabtas.Rows.Count - 1
                    ' A question is identified by column 0 of its corr row and compared with
                    ' "Pregunta"; the first matching row wins.
                    If ptjesabtas.Rows(j).Item("Pregunta") = corr(0).Rows(i).Item(0) Then
                        encontrada = True
                        ptje = ptjesabtas.Rows(j).Item("PMax")
                        ' A question marked Anulada still counts as found, so it adds 0 rather
                        ' than falling back to its keyed value.
                        If CBool(ptjesabtas.Rows(j).Item("Anulada")) Then
                            ptje = 0
                        End If
                        Exit For
                    End If
                Next
                If encontrada Then
                    sumaPMax += ptje
                Else
                    ' Questions without a ptjesabtas row fall back to the matriz value of their
                    ' first column with corr 2. A row with no 2 adds nothing.
                    For j = 1 To 8
                        If CInt(corr(0).Rows(i).Item(j)) = 2 Then
                            PuntajeTotal += CInt(matriz(0).Rows(i).Item(j))
                            Exit For
                        End If
                    Next
                End If
            Else
                For j = 1 To 8
                    If CInt(corr(0).Rows(i).Item(j)) = 2 Then
                        PuntajeTotal += CInt(matriz(0).Rows(i).Item(j))
                        Exit For
                    End If
                Next
            End If
        Next
        ' The Decimal maxima are summed separately and added once here, where storing into the
        ' Integer result rounds half to even. Keyed value 1 plus PMax 2 and 1.5 gives 4.5, stored
        ' as 4.
        PuntajeTotal += sumaPMax
    End Function

    ''' <summary>
    ''' conv is read as rows ordered by ascending column 0, with the values to interpolate in
    ''' columns 1 and 2. The returned table has one row holding the two converted values.
    ''' </summary>
    Public Shared Function ResPSU(ByVal puntaje As Decimal, ByVal conv As DataTable) As DataTable
        Dim tConv As New DataTable
        tConv.Rows.Add()
        ' Columns added without a type get the DataTable default String type, so the numbers
        ' assigned below are stored as text.
        tConv.Columns.Add()
        tConv.Columns.Add()
        ' These defaults remain when the score is above every column 0 value in conv, because the
        ' loop then finishes without a match.
        tConv.Rows(0).Item(0) = 850 ' Puntaje
        tConv.Rows(0).Item(1) = 99  ' Percentil

        For i As Integer = 0 To conv.Rows.Count - 1
            Select Case puntaje
                ' The first row whose column 0 exceeds the score bounds it from above, and the
                ' previous row bounds it from below. Interpolating needs that previous row, so the
                ' score is expected to be at least the first row's column 0.
                Case Is < CInt(conv.Rows(i).Item(0))
                    ' Linear interpolation, unrounded. With rows (10, 400, 20) and (20, 500, 40)
                    ' and a score of 15, column 1 gives 400 + (100 / 10) * 5 = 450.
                    tConv.Rows(0).Item(0) = CInt(conv.Rows(i - 1).Item(1)) + ((CInt(conv.Rows(i).Item(1)) - CInt(conv.Rows(i - 1).Item(1))) / (CInt(conv.Rows(i).Item(0)) - CInt(conv.Rows(i - 1).Item(0)))) * Convert.ToDouble(puntaje - CInt(conv.Rows(i - 1).Item(0)))
                    ' Same slope formula over column 2; the example above gives 20 + (20 / 10) * 5
                    ' = 30.
                    tConv.Rows(0).Item(1) = CInt(conv.Rows(i - 1).Item(2)) + ((CInt(conv.Rows(i).Item(2)) - CInt(conv.Rows(i - 1).Item(2))) / (CInt(conv.Rows(i).Item(0)) - CInt(conv.Rows(i - 1).Item(0)))) * Convert.ToDouble(puntaje - CInt(conv.Rows(i - 1).Item(0)))
                    Exit For
                ' An exact match copies columns 1 and 2 without interpolation. A row below the
                ' score matches neither case, so the loop moves on.
                Case CInt(conv.Rows(i).Item(0))
                    tConv.Rows(0).Item(0) = conv.Rows(i).Item(1)
                    tConv.Rows(0).Item(1) = conv.Rows(i).Item(2)
                    Exit For
            End Select

        Next

        ResPSU = tConv
    End Function

    Public Shared Function ResSIMCE(ByVal rendimiento As Decimal) As Integer
        ' The Double result is narrowed to Integer by rounding to the nearest value, so a
        ' rendimiento of 20 gives 149 + 43 = 192.
        ResSIMCE = 149 + 2.15 * Convert.ToDouble(rendimiento)
    End Function

End Class
