' Private helpers of Lectura that pick extreme values out of fixed-length argument lists and keep
' no state between calls. DigitoVerificador takes eleven integer counts and returns a
' one-character label naming the argument that is strictly larger than every other. It returns "x"
' when no argument reaches 15 or when the top value is tied. The ValorMasAlto functions return the
' largest of five, eight or ten Singles, and ValorMasBajo returns the smallest of five. Each
' SegundoMasAlto function first calls the matching maximum function, drops the first argument
' equal to that maximum, and returns the largest of the rest as an Int32.
Imports Talnevio.Datos_fila_plantilla
Imports Talnevio.Datos
Imports System.Data.OleDb

Partial Public Class Lectura


    ''' <summary>
    ''' Maps the position of the single largest argument to a label: a through j give "0" through
    ''' "9", and v gives "k". A label is returned only when that argument is strictly greater than
    ''' all ten others and at least 15. For example, (3, 20, 7, 0, 0, 0, 0, 0, 0, 0, 14) returns
    ''' "1", and all zeros except v = 15 returns "k". Two arguments sharing the top value, as in
    ''' (15, 15, 0, ...), give "x".
    ''' </summary>
    Private Shared Function DigitoVerificador(ByVal a As Int32, ByVal b As Int32, ByVal c As Int32, ByVal d As Int32, _
                                             ByVal e As Int32, ByVal f As Int32, ByVal g As Int32, ByVal h As Int32, _
                                             ByVal i As Int32, ByVal j As Int32, ByVal v As Int32) As String


        ' "x" is the fallback result. It stays in place when every value is below the threshold,
        ' and also when no argument beats all the others.
        Dim respuesta As String = "x"
        ' The limit is inclusive on the winning side, because the test below is strictly less
        ' than. A count of exactly 15 is enough to produce a label.
        Dim minimo As Integer = 15
        ' This branch is taken only when all eleven values are below 15. If any value is 15 or
        ' more, the maximum is also at least 15, so a unique maximum in the Else branch always
        ' clears the threshold. And is used rather than AndAlso, so every comparison is evaluated,
        ' which changes nothing here because the comparisons have no side effects.
        If a < minimo And b < minimo And c < minimo And d < minimo And e < minimo And f < minimo And g < minimo And h < minimo And i < minimo And j < minimo And v < minimo Then
            respuesta = "x"
        Else
            ' The ten comparisons in each test are strict, so at most one of the eleven tests
            ' below can be true. The order of the tests therefore never matters, and a tie for the
            ' top value leaves respuesta at "x".
            If a > b And a > c And a > d And a > e And a > f And a > g And a > h And a > i And a > j And a > v Then
                respuesta = "0"
            End If

            If b > a And b > c And b > d And b > e And b > f And b > g And b > h And b > i And b > j And b > v Then
                respuesta = "1"
            End If

            If c > a And c > b And c > d And c > e And c > f And c > g And c > h And c > i And c > j And c > v Then
                respuesta = "2"
            End If

            If d > a And d > b And d > c And d > e And d > f And d > g And d > h And d > i And d > j And d > v Then
                respuesta = "3"
            End If

            If e > a And e > b And e > c And e > d And e > f And e > g And e > h And e > i And e > j And e > v Then
                respuesta = "4"
            End If

            If f > a And f > b And f > c And f > d And f > e And f > g And f > h And f > i And f > j And f > v Then
                respuesta = "5"
            End If

            If g > a And g > b And g > c And g > d And g > e And g > f And g > h And g > i And g > j And g > v Then
                respuesta = "6"
            End If

            If h > a And h > b And h > c And h > d And h > e And h > f And h > g And h > i And h > j And h > v Then
                respuesta = "7"
            End If

            If i > a And i > b And i > c And i > d And i > e And i > f And i > g And i > h And i > j And i > v Then
                respuesta = "8"
            End If

            If j > a And j > b And j > c And j > d And j > e And j > f And j > g And j > h And j > i And j > v Then
                respuesta = "9"
            End If

            ' v is checked last and uses the same strict test as the other ten, so it wins only
            ' under the same unique-maximum rule.
            If v > a And v > b And v > c And v > d And v > e And v > f And v > g And v > h And v > i And v > j Then
                respuesta = "k"
            End If
        End If

        ' The result is always one of twelve one-character strings: "0" to "9", "k" or "x".
        Return respuesta
    End Function

    ''' <summary>
    ''' Returns the largest of five Singles. Each test checks one argument against the other four
    ''' with &gt;=, so tied maxima pass more than one test. Every test that passes writes the same
    ''' value, so ties are harmless: (2.5, 7, 7, 1, 0) sets resultado to 7 twice and returns 7.
    ''' </summary>
    Private Shared Function ValorMasAlto(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, _
                                                ByVal e As Single) As Single
        ' The 0 default survives only when no test passes. That happens when an argument is NaN,
        ' because every comparison involving NaN is false, so such input returns 0.
        Dim resultado As Single = 0
        ' Each condition holds exactly when that argument equals the maximum. Later matches
        ' overwrite earlier ones with an equal value.
        If (a >= b And a >= c And a >= d And a >= e) Then resultado = a
        If (b >= a And b >= c And b >= d And b >= e) Then resultado = b
        If (c >= a And c >= b And c >= d And c >= e) Then resultado = c
        If (d >= a And d >= b And d >= c And d >= e) Then resultado = d
        If (e >= a And e >= b And e >= c And e >= d) Then resultado = e
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the largest value left after removing one occurrence of the maximum, converted to
    ''' Int32. A maximum that appears twice is therefore also returned as the second value. For
    ''' example, (1, 8, 3, 5, 2) gives 5, while (4, 9.6, 2, 9.6, 1) excludes b, finds 9.6 again at
    ''' d, and returns 10 after conversion.
    ''' </summary>
    Private Shared Function SegundoMasAlto(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, _
                                                ByVal e As Single) As Int32
        ' Assigning the chosen Single to this Int32 uses Visual Basic's implicit conversion. That
        ' conversion rounds to the nearest whole number, with halves going to the even neighbour,
        ' so 9.6 becomes 10 and 2.5 becomes 2.
        Dim resultado As Int32 = 0
        ' The maximum is found first so that the ElseIf chain below can tell which argument to
        ' leave out.
        Dim masAlto As Single = ValorMasAlto(a, b, c, d, e)

        ' The ElseIf chain excludes only the first argument, in the order a to e, whose value
        ' equals masAlto. Other arguments holding the same value stay among the candidates. If
        ' masAlto is the NaN fallback of 0 and no argument equals it, no branch runs and 0 is
        ' returned.
        If masAlto = a Then
            ' Inside each branch the same >= pattern as ValorMasAlto is run over the four
            ' remaining arguments. Ties again write identical values.
            If (b >= c And b >= d And b >= e) Then resultado = b
            If (c >= b And c >= d And c >= e) Then resultado = c
            If (d >= b And d >= c And d >= e) Then resultado = d
            If (e >= b And e >= c And e >= d) Then resultado = e
        ElseIf masAlto = b Then
            If (a >= c And a >= d And a >= e) Then resultado = a
            If (c >= a And c >= d And c >= e) Then resultado = c
            If (d >= a And d >= c And d >= e) Then resultado = d
            If (e >= a And e >= c And e >= d) Then resultado = e
        ElseIf masAlto = c Then
            If (a >= b And a >= d And a >= e) Then resultado = a
            If (b >= a And b >= d And b >= e) Then resultado = b
            If (d >= a And d >= b And d >= e) Then resultado = d
            If (e >= a And e >= b And e >= d) Then resultado = e
        ElseIf masAlto = d Then
            If (a >= b And a >= c And a >= e) Then resultado = a
            If (b >= a And b >= c And b >= e) Then resultado = b
            If (c >= a And c >= b And c >= e) Then resultado = c
            If (e >= a And e >= b And e >= c) Then resultado = e
        ElseIf masAlto = e Then
            If (a >= b And a >= c And a >= d) Then resultado = a
            If (b >= a And b >= c And b >= d) Then resultado = b
            If (c >= a And c >= b And c >= d) Then resultado = c
            If (d >= a And d >= b And d >= c) Then resultado = d
        End If

        ' The value is already an Int32, rounded at assignment, so any fractional part of the
        ' second-highest Single is lost here.
        Return resultado
    End Function

    ''' <summary>
    ''' Eight-argument form of ValorMasAlto, with the same &gt;= tests, tie behaviour and 0
    ''' fallback. SegundoMasAltoDeOcho calls it to locate the argument to exclude.
    ''' </summary>
    Private Shared Function ValorMasAltoDeOcho(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, _
                                              ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single) As Single
        ' This default is returned only if no argument passes its test, which requires a NaN among
        ' the eight.
        Dim resultado As Single = 0
        If (a >= b And a >= c And a >= d And a >= e And a >= f And a >= g And a >= h) Then resultado = a
        If (b >= a And b >= c And b >= d And b >= e And b >= f And b >= g And b >= h) Then resultado = b
        If (c >= a And c >= b And c >= d And c >= e And c >= f And c >= g And c >= h) Then resultado = c
        If (d >= a And d >= b And d >= c And d >= e And d >= f And d >= g And d >= h) Then resultado = d
        If (e >= a And e >= b And e >= c And e >= d And e >= f And e >= g And e >= h) Then resultado = e
        If (f >= a And f >= b And f >= c And f >= d And f >= e And f >= g And f >= h) Then resultado = f
        If (g >= a And g >= b And g >= c And g >= d And g >= e And g >= f And g >= h) Then resultado = g
        If (h >= a And h >= b And h >= c And h >= d And h >= e And h >= f And h >= g) Then resultado = h
        Return resultado
    End Function

    ''' <summary>
    ''' Ten-argument form of ValorMasAlto. Each of the ten tests compares one argument against the
    ''' nine others. SegundoMasAltoDeDiez relies on its result being exactly equal to one of the
    ''' arguments.
    ''' </summary>
    Private Shared Function ValorMasAltoDeDiez(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, _
                                              ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single, ByVal i As Single, ByVal j As Single) As Single
        ' A 0 here is either a genuine maximum of 0 or the fallback reached when a NaN makes every
        ' test fail. The caller cannot tell these two cases apart.
        Dim resultado As Single = 0
        If (a >= b And a >= c And a >= d And a >= e And a >= f And a >= g And a >= h And a >= i And a >= j) Then resultado = a
        If (b >= a And b >= c And b >= d And b >= e And b >= f And b >= g And b >= h And b >= i And b >= j) Then resultado = b
        If (c >= a And c >= b And c >= d And c >= e And c >= f And c >= g And c >= h And c >= i And c >= j) Then resultado = c
        If (d >= a And d >= b And d >= c And d >= e And d >= f And d >= g And d >= h And d >= i And d >= j) Then resultado = d
        If (e >= a And e >= b And e >= c And e >= d And e >= f And e >= g And e >= h And e >= i And e >= j) Then resultado = e
        If (f >= a And f >= b And f >= c And f >= d And f >= e And f >= g And f >= h And f >= i And f >= j) Then resultado = f
        If (g >= a And g >= b And g >= c And g >= d And g >= e And g >= f And g >= h And g >= i And g >= j) Then resultado = g
        If (h >= a And h >= b And h >= c And h >= d And h >= e And h >= f And h >= g And h >= i And h >= j) Then resultado = h
        If (i >= a And i >= b And i >= c And i >= d And i >= e And i >= f And i >= g And i >= h And i >= j) Then resultado = i
        If (j >= a And j >= b And j >= c And j >= d And j >= e And j >= f And j >= g And j >= h And j >= i) Then resultado = j
        Return resultado
    End Function

    ''' <summary>
    ''' Ten-argument version of SegundoMasAlto. For example, (5, 1, 1, 1, 1, 1, 1, 1, 1, 9) finds
    ''' the maximum 9 at j, takes the last branch, and returns 5 from a to i. (0, 3, 12, 7, 12, 1,
    ''' 0, 0, 0, 2) excludes c, finds the other 12 at e, and returns 12.
    ''' </summary>
    Private Shared Function SegundoMasAltoDeDiez(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, _
                                              ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single, ByVal i As Single, ByVal j As Single) As Int32
        Dim resultado As Int32 = 0
        ' masAlto is compared with = against each argument in turn. This works because
        ' ValorMasAltoDeDiez returns one of the argument values unchanged rather than a computed
        ' one.
        Dim masAlto As Single = ValorMasAltoDeDiez(a, b, c, d, e, f, g, h, i, j)

        ' Branches are tried in parameter order, so when several arguments share the maximum only
        ' the earliest is removed. Each branch then finds the maximum of the nine others, using >=
        ' so that ties still produce a value.
        If masAlto = a Then
            ' Each condition lists the eight arguments other than itself and the excluded a. This
            ' pattern repeats in every branch, with the excluded letter changing.
            If (b >= c And b >= d And b >= e And b >= f And b >= g And b >= h And b >= i And b >= j) Then resultado = b
            If (c >= b And c >= d And c >= e And c >= f And c >= g And c >= h And c >= i And c >= j) Then resultado = c
            If (d >= b And d >= c And d >= e And d >= f And d >= g And d >= h And d >= i And d >= j) Then resultado = d
            If (e >= b And e >= c And e >= d And e >= f And e >= g And e >= h And e >= i And e >= j) Then resultado = e
            If (f >= b And f >= c And f >= d And f >= e And f >= g And f >= h And f >= i And f >= j) Then resultado = f
            If (g >= b And g >= c And g >= d And g >= e And g >= f And g >= h And g >= i And g >= j) Then resultado = g
            If (h >= b And h >= c And h >= d And h >= e And h >= f And h >= g And h >= i And h >= j) Then resultado = h
            If (i >= b And i >= c And i >= d And i >= e And i >= f And i >= g And i >= h And i >= j) Then resultado = i
            If (j >= b And j >= c And j >= d And j >= e And j >= f And j >= g And j >= h And j >= i) Then resultado = j
        ElseIf masAlto = b Then
            If (a >= c And a >= d And a >= e And a >= f And a >= g And a >= h And a >= i And a >= j) Then resultado = a
            If (c >= a And c >= d And c >= e And c >= f And c >= g And c >= h And c >= i And c >= j) Then resultado = c
            If (d >= a And d >= c And d >= e And d >= f And d >= g And d >= h And d >= i And d >= j) Then resultado = d
            If (e >= a And e >= c And e >= d And e >= f And e >= g And e >= h And e >= i And e >= j) Then resultado = e
            If (f >= a And f >= c And f >= d And f >= e And f >= g And f >= h And f >= i And f >= j) Then resultado = f
            If (g >= a And g >= c And g >= d And g >= e And g >= f And g >= h And g >= i And g >= j) Then resultado = g
            If (h >= a And h >= c And h >= d And h >= e And h >= f And h >= g And h >= i And h >= j) Then resultado = h
            If (i >= a And i >= c And i >= d And i >= e And i >= f And i >= g And i >= h And i >= j) Then resultado = i
            If (j >= a And j >= c And j >= d And j >= e And j >= f And j >= g And j >= h And j >= i) Then resultado = j
        ElseIf masAlto = c Then
            If (a >= b And a >= d And a >= e And a >= f And a >= g And a >= h And a >= i And a >= j) Then resultado = a
            If (b >= a And b >= d And b >= e And b >= f And b >= g And b >= h And b >= i And b >= j) Then resultado = b
            If (d >= a And d >= b And d >= e And d >= f And d >= g And d >= h And d >= i And d >= j) Then resultado = d
            If (e >= a And e >= b And e >= d And e >= f And e >= g And e >= h And e >= i And e >= j) Then resultado = e
            If (f >= a And f >= b And f >= d And f >= e And f >= g And f >= h And f >= i And f >= j) Then resultado = f
            If (g >= a And g >= b And g >= d And g >= e And g >= f And g >= h And g >= i And g >= j) Then resultado = g
            If (h >= a And h >= b And h >= d And h >= e And h >= f And h >= g And h >= i And h >= j) Then resultado = h
            If (i >= a And i >= b And i >= d And i >= e And i >= f And i >= g And i >= h And i >= j) Then resultado = i
            If (j >= a And j >= b And j >= d And j >= e And j >= f And j >= g And j >= h And j >= i) Then resultado = j
        ElseIf masAlto = d Then
            If (a >= b And a >= c And a >= e And a >= f And a >= g And a >= h And a >= i And a >= j) Then resultado = a
            If (b >= a And b >= c And b >= e And b >= f And b >= g And b >= h And b >= i And b >= j) Then resultado = b
            If (c >= a And c >= b And c >= e And c >= f And c >= g And c >= h And c >= i And c >= j) Then resultado = c
            If (e >= a And e >= b And e >= c And e >= f And e >= g And e >= h And e >= i And e >= j) Then resultado = e
            If (f >= a And f >= b And f >= c And f >= e And f >= g And f >= h And f >= i And f >= j) Then resultado = f
            If (g >= a And g >= b And g >= c And g >= e And g >= f And g >= h And g >= i And g >= j) Then resultado = g
            If (h >= a And h >= b And h >= c And h >= e And h >= f And h >= g And h >= i And h >= j) Then resultado = h
            If (i >= a And i >= b And i >= c And i >= e And i >= f And i >= g And i >= h And i >= j) Then resultado = i
            If (j >= a And j >= b And j >= c And j >= e And j >= f And j >= g And j >= h And j >= i) Then resultado = j
        ElseIf masAlto = e Then
            If (a >= b And a >= c And a >= d And a >= f And a >= g And a >= h And a >= i And a >= j) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= f And b >= g And b >= h And b >= i And b >= j) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= f And c >= g And c >= h And c >= i And c >= j) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= f And d >= g And d >= h And d >= i And d >= j) Then resultado = d
            If (f >= a And f >= b And f >= c And f >= d And f >= g And f >= h And f >= i And f >= j) Then resultado = f
            If (g >= a And g >= b And g >= c And g >= d And g >= f And g >= h And g >= i And g >= j) Then resultado = g
            If (h >= a And h >= b And h >= c And h >= d And h >= f And h >= g And h >= i And h >= j) Then resultado = h
            If (i >= a And i >= b And i >= c And i >= d And i >= f And i >= g And i >= h And i >= j) Then resultado = i
            If (j >= a And j >= b And j >= c And j >= d And j >= f And j >= g And j >= h And j >= i) Then resultado = j
        ElseIf masAlto = f Then
            If (a >= b And a >= c And a >= d And a >= e And a >= g And a >= h And a >= i And a >= j) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= e And b >= g And b >= h And b >= i And b >= j) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= e And c >= g And c >= h And c >= i And c >= j) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= e And d >= g And d >= h And d >= i And d >= j) Then resultado = d
            If (e >= a And e >= b And e >= c And e >= d And e >= g And e >= h And e >= i And e >= j) Then resultado = e
            If (g >= a And g >= b And g >= c And g >= d And g >= e And g >= h And g >= i And g >= j) Then resultado = g
            If (h >= a And h >= b And h >= c And h >= d And h >= e And h >= g And h >= i And h >= j) Then resultado = h
            If (i >= a And i >= b And i >= c And i >= d And i >= e And i >= g And i >= h And i >= j) Then resultado = i
            If (j >= a And j >= b And j >= c And j >= d And j >= e And j >= g And j >= h And j >= i) Then resultado = j
        ElseIf masAlto = g Then
            If (a >= b And a >= c And a >= d And a >= e And a >= f And a >= h And a >= i And a >= j) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= e And b >= f And b >= h And b >= i And b >= j) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= e And c >= f And c >= h And c >= i And c >= j) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= e And d >= f And d >= h And d >= i And d >= j) Then resultado = d
            If (e >= a And e >= b And e >= c And e >= d And e >= f And e >= h And e >= i And e >= j) Then resultado = e
            If (f >= a And f >= b And f >= c And f >= d And f >= e And f >= h And f >= i And f >= j) Then resultado = f
            If (h >= a And h >= b And h >= c And h >= d And h >= e And h >= f And h >= i And h >= j) Then resultado = h
            If (i >= a And i >= b And i >= c And i >= d And i >= e And i >= f And i >= h And i >= j) Then resultado = i
            If (j >= a And j >= b And j >= c And j >= d And j >= e And j >= f And j >= h And j >= i) Then resultado = j
        ElseIf masAlto = h Then
            If (a >= b And a >= c And a >= d And a >= e And a >= f And a >= g And a >= i And a >= j) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= e And b >= f And b >= g And b >= i And b >= j) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= e And c >= f And c >= g And c >= i And c >= j) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= e And d >= f And d >= g And d >= i And d >= j) Then resultado = d
            If (e >= a And e >= b And e >= c And e >= d And e >= f And e >= g And e >= i And e >= j) Then resultado = e
            If (f >= a And f >= b And f >= c And f >= d And f >= e And f >= g And f >= i And f >= j) Then resultado = f
            If (g >= a And g >= b And g >= c And g >= d And g >= e And g >= f And g >= i And g >= j) Then resultado = g
            If (i >= a And i >= b And i >= c And i >= d And i >= e And i >= f And i >= g And i >= j) Then resultado = i
            If (j >= a And j >= b And j >= c And j >= d And j >= e And j >= f And j >= g And j >= i) Then resultado = j
        ElseIf masAlto = i Then
            If (a >= b And a >= c And a >= d And a >= e And a >= f And a >= g And a >= h And a >= j) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= e And b >= f And b >= g And b >= h And b >= j) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= e And c >= f And c >= g And c >= h And c >= j) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= e And d >= f And d >= g And d >= h And d >= j) Then resultado = d
            If (e >= a And e >= b And e >= c And e >= d And e >= f And e >= g And e >= h And e >= j) Then resultado = e
            If (f >= a And f >= b And f >= c And f >= d And f >= e And f >= g And f >= h And f >= j) Then resultado = f
            If (g >= a And g >= b And g >= c And g >= d And g >= e And g >= f And g >= h And g >= j) Then resultado = g
            If (h >= a And h >= b And h >= c And h >= d And h >= e And h >= f And h >= g And h >= j) Then resultado = h
            If (j >= a And j >= b And j >= c And j >= d And j >= e And j >= f And j >= g And j >= h) Then resultado = j
        ElseIf masAlto = j Then
            If (a >= b And a >= c And a >= d And a >= e And a >= f And a >= g And a >= h And a >= i) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= e And b >= f And b >= g And b >= h And b >= i) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= e And c >= f And c >= g And c >= h And c >= i) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= e And d >= f And d >= g And d >= h And d >= i) Then resultado = d
            If (e >= a And e >= b And e >= c And e >= d And e >= f And e >= g And e >= h And e >= i) Then resultado = e
            If (f >= a And f >= b And f >= c And f >= d And f >= e And f >= g And f >= h And f >= i) Then resultado = f
            If (g >= a And g >= b And g >= c And g >= d And g >= e And g >= f And g >= h And g >= i) Then resultado = g
            If (h >= a And h >= b And h >= c And h >= d And h >= e And h >= f And h >= g And h >= i) Then resultado = h
            ' In the last branch j is the excluded argument, so i is tested against a to h only.
            If (i >= a And i >= b And i >= c And i >= d And i >= e And i >= f And i >= g And i >= h) Then resultado = i
        End If
        ' The Single chosen in the branch was rounded to a whole number when assigned to
        ' resultado. A second value of 0.5 comes back as 0, and 1.5 comes back as 2.
        Return resultado
    End Function

    ''' <summary>
    ''' Eight-argument version of SegundoMasAlto: it excludes the first argument equal to the
    ''' maximum, then returns the largest of the other seven as a rounded Int32. When all eight are
    ''' equal, as in eight 2s, the a branch runs and 2 is returned. (0.4, 0.2, 0, 0, 0, 0, 0, 0)
    ''' removes a and returns 0.2 rounded to 0.
    ''' </summary>
    Private Shared Function SegundoMasAltoDeOcho(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, _
                                              ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single) As Int32
        Dim resultado As Int32 = 0
        ' The maximum comes from the eight-argument helper, so it matches this function's
        ' parameter list. Using the five- or ten-argument helper here would not fit the signature.
        Dim masAlto As Single = ValorMasAltoDeOcho(a, b, c, d, e, f, g, h)

        ' At most one branch runs because of ElseIf. Each branch holds seven tests, one for each
        ' remaining argument, each comparing it with the other six.
        If masAlto = a Then
            If (b >= c And b >= d And b >= e And b >= f And b >= g And b >= h) Then resultado = b
            If (c >= b And c >= d And c >= e And c >= f And c >= g And c >= h) Then resultado = c
            If (d >= b And d >= c And d >= e And d >= f And d >= g And d >= h) Then resultado = d
            If (e >= b And e >= c And e >= d And e >= f And e >= g And e >= h) Then resultado = e
            If (f >= b And f >= c And f >= d And f >= e And f >= g And f >= h) Then resultado = f
            If (g >= b And g >= c And g >= d And g >= e And g >= f And g >= h) Then resultado = g
            If (h >= b And h >= c And h >= d And h >= e And h >= f And h >= g) Then resultado = h
        ElseIf masAlto = b Then
            If (a >= c And a >= d And a >= e And a >= f And a >= g And a >= h) Then resultado = a
            If (c >= a And c >= d And c >= e And c >= f And c >= g And c >= h) Then resultado = c
            If (d >= a And d >= c And d >= e And d >= f And d >= g And d >= h) Then resultado = d
            If (e >= a And e >= c And e >= d And e >= f And e >= g And e >= h) Then resultado = e
            If (f >= a And f >= c And f >= d And f >= e And f >= g And f >= h) Then resultado = f
            If (g >= a And g >= c And g >= d And g >= e And g >= f And g >= h) Then resultado = g
            If (h >= a And h >= c And h >= d And h >= e And h >= f And h >= g) Then resultado = h
        ElseIf masAlto = c Then
            If (a >= b And a >= d And a >= e And a >= f And a >= g And a >= h) Then resultado = a
            If (b >= a And b >= d And b >= e And b >= f And b >= g And b >= h) Then resultado = b
            If (d >= a And d >= b And d >= e And d >= f And d >= g And d >= h) Then resultado = d
            If (e >= a And e >= b And e >= d And e >= f And e >= g And e >= h) Then resultado = e
            If (f >= a And f >= b And f >= d And f >= e And f >= g And f >= h) Then resultado = f
            If (g >= a And g >= b And g >= d And g >= e And g >= f And g >= h) Then resultado = g
            If (h >= a And h >= b And h >= d And h >= e And h >= f And h >= g) Then resultado = h

        ElseIf masAlto = d Then
            If (a >= b And a >= c And a >= e And a >= f And a >= g And a >= h) Then resultado = a
            If (b >= a And b >= c And b >= e And b >= f And b >= g And b >= h) Then resultado = b
            If (c >= a And c >= b And c >= e And c >= f And c >= g And c >= h) Then resultado = c
            If (e >= a And e >= b And e >= c And e >= f And e >= g And e >= h) Then resultado = e
            If (f >= a And f >= b And f >= c And f >= e And f >= g And f >= h) Then resultado = f
            If (g >= a And g >= b And g >= c And g >= e And g >= f And g >= h) Then resultado = g
            If (h >= a And h >= b And h >= c And h >= e And h >= f And h >= g) Then resultado = h

        ElseIf masAlto = e Then
            If (a >= b And a >= c And a >= d And a >= f And a >= g And a >= h) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= f And b >= g And b >= h) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= f And c >= g And c >= h) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= f And d >= g And d >= h) Then resultado = d
            If (f >= a And f >= b And f >= c And f >= d And f >= g And f >= h) Then resultado = f
            If (g >= a And g >= b And g >= c And g >= d And g >= f And g >= h) Then resultado = g
            If (h >= a And h >= b And h >= c And h >= d And h >= f And h >= g) Then resultado = h

        ElseIf masAlto = f Then
            If (a >= b And a >= c And a >= d And a >= e And a >= g And a >= h) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= e And b >= g And b >= h) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= e And c >= g And c >= h) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= e And d >= g And d >= h) Then resultado = d
            If (e >= a And e >= b And e >= c And e >= d And e >= g And e >= h) Then resultado = e
            If (g >= a And g >= b And g >= c And g >= d And g >= e And g >= h) Then resultado = g
            If (h >= a And h >= b And h >= c And h >= d And h >= e And h >= g) Then resultado = h
        ElseIf masAlto = g Then
            If (a >= b And a >= c And a >= d And a >= e And a >= f And a >= h) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= e And b >= f And b >= h) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= e And c >= f And c >= h) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= e And d >= f And d >= h) Then resultado = d
            If (e >= a And e >= b And e >= c And e >= d And e >= f And e >= h) Then resultado = e
            If (f >= a And f >= b And f >= c And f >= d And f >= e And f >= h) Then resultado = f
            If (h >= a And h >= b And h >= c And h >= d And h >= e And h >= f) Then resultado = h
        ElseIf masAlto = h Then
            If (a >= b And a >= c And a >= d And a >= e And a >= f And a >= g) Then resultado = a
            If (b >= a And b >= c And b >= d And b >= e And b >= f And b >= g) Then resultado = b
            If (c >= a And c >= b And c >= d And c >= e And c >= f And c >= g) Then resultado = c
            If (d >= a And d >= b And d >= c And d >= e And d >= f And d >= g) Then resultado = d
            If (e >= a And e >= b And e >= c And e >= d And e >= f And e >= g) Then resultado = e
            If (f >= a And f >= b And f >= c And f >= d And f >= e And f >= g) Then resultado = f
            ' In the h branch only a to g remain, so g is compared against a to f.
            If (g >= a And g >= b And g >= c And g >= d And g >= e And g >= f) Then resultado = g
        End If
        ' 0 comes back both for a genuine second-highest value that rounds to 0 and for the NaN
        ' case, where no branch or inner test succeeds.
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the smallest of five Singles, mirroring ValorMasAlto with &lt;= in place of &gt;=.
    ''' Tied minima all write the same value, so (3, -1, 4, -1, 5) returns -1.
    ''' </summary>
    Private Shared Function ValorMasBajo(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, _
                                         ByVal e As Single) As Single
        ' As with the maximum helpers, 0 remains only when every test fails, which a NaN argument
        ' causes.
        Dim resultado As Single = 0
        ' Each test checks one argument against the other four. The last argument in order a to e
        ' that passes sets the result, but every argument that passes holds the same minimum
        ' value.
        If (a <= b And a <= c And a <= d And a <= e) Then resultado = a
        If (b <= a And b <= c And b <= d And b <= e) Then resultado = b
        If (c <= a And c <= b And c <= d And c <= e) Then resultado = c
        If (d <= a And d <= b And d <= c And d <= e) Then resultado = d
        If (e <= a And e <= b And e <= c And e <= d) Then resultado = e
        ' The result is returned as a Single without rounding, unlike the SegundoMasAlto
        ' functions, which return Int32.
        Return resultado
    End Function

End Class
