' Picks out, from five, eight or ten Single values passed as separate arguments, the lowest value,
' the second-lowest value, or the letter of the lowest or highest one, where "a" is the first
' argument and "j" the tenth. Every function is Shared and keeps no state, so they can be called
' in any order. Each one tests every argument against all the others with non-short-circuit And,
' and later passing tests overwrite earlier ones. The second-lowest functions build on the
' lowest-value functions: they take the branch for the first argument equal to that result, then
' run the same all-pairs test over the arguments that remain. When no argument passes, the value
' functions fall back to 0 and the letter functions to an empty string; NaN input causes this, and
' so does a tie for highest in the LetraMasAlta functions.
Option Explicit On
Imports MySql.Data.MySqlClient
Imports System
Imports System.Drawing.Imaging
Imports System.Management
Imports System.Math
Imports System.Array

Partial Public Class Lectura
    ''' <summary>
    ''' Returns, converted to Integer, the lowest of the four arguments left after setting aside the
    ''' first argument, in order a to e, that equals the result of ValorMasBajo. Only one argument
    ''' is set aside, so a value shared by two arguments comes back as the second value. With a = 1,
    ''' b = 1, c = 4, d = 6, e = 3 and ValorMasBajo giving 1, the a branch runs and returns b's 1,
    ''' not 3.
    ''' </summary>
    Private Shared Function SegundoMasBajo(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single) As Integer
        ' r starts at 0 and changes only inside a matched branch. It stays 0 when menor equals
        ' none of the five, or when a NaN remains among the four being scanned. A NaN can never be
        ' the branch taken, because NaN = x is always false. Since r is Integer, assigning a
        ' Single rounds to the nearest whole number with halves going to the even neighbour: 2.5
        ' gives 2 and 3.5 gives 4. Under the default overflow checking, a value outside the
        ' Integer range raises OverflowException.
        Dim r As Integer = 0
        ' The If chain below compares this result with each argument by exact equality.
        ' ValorMasBajo must therefore return one of the five values unchanged for any branch to
        ' match; otherwise r stays 0.
        Dim menor As Single = ValorMasBajo(a, b, c, d, e)

        ' Branches are tried in argument order and only the first match runs. When several
        ' arguments equal menor, only the earliest is excluded, and the later duplicates stay in
        ' the scan.
        If (menor = a) Then
            ' Each remaining argument is tested with <= against the other three that remain, and
            ' every passing test overwrites r. With a tie the last tied argument wins, which does
            ' not change the value. Example with a = 1 as menor and b = 6, c = 2.4, d = 9, e = 5:
            ' only c passes, and 2.4 is stored as 2.
            If (b <= c And b <= d And b <= e) Then
                r = b
            End If
            If (c <= b And c <= d And c <= e) Then
                r = c
            End If
            If (d <= b And d <= c And d <= e) Then
                r = d
            End If
            If (e <= b And e <= c And e <= d) Then
                r = e
            End If

        ElseIf (menor = b) Then

            ' Same scan with b set aside. Example a = 4, b = 0, c = 7, d = 4, e = 8 with b as the
            ' branch: a and d both pass at 4, so r ends at 4.
            If (a <= c And a <= d And a <= e) Then
                r = a
            End If
            If (c <= a And c <= d And c <= e) Then
                r = c
            End If
            If (d <= a And d <= c And d <= e) Then
                r = d
            End If
            If (e <= a And e <= c And e <= d) Then
                r = e
            End If

        ElseIf (menor = c) Then

            ' Same scan with c set aside; a, b, d and e are each compared only with the other
            ' three, never with c.
            If (a <= b And a <= d And a <= e) Then
                r = a
            End If
            If (b <= a And b <= d And b <= e) Then
                r = b
            End If
            If (d <= a And d <= b And d <= e) Then
                r = d
            End If
            If (e <= a And e <= b And e <= d) Then
                r = e
            End If
        ElseIf (menor = d) Then

            ' Same scan with d set aside, over a, b, c and e.
            If (a <= b And a <= c And a <= e) Then
                r = a
            End If
            If (b <= a And b <= c And b <= e) Then
                r = b
            End If
            If (c <= a And c <= b And c <= e) Then
                r = c
            End If
            If (e <= a And e <= b And e <= c) Then
                r = e
            End If

        ElseIf (menor = e) Then

            ' Last branch, with e set aside. If menor matched none of a to e, control falls
            ' through to the return with r still 0.
            If (a <= b And a <= c And a <= d) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c) Then
                r = d
            End If

        End If
        ' The comparisons above used the full Single values, but the returned value is the rounded
        ' Integer. Values of 2.4 and 2.6 are ordered correctly, and the winner then comes back as
        ' 2.
        Return r
    End Function

    ''' <summary>
    ''' Returns the smallest of eight values by testing each argument against the seven others with
    ''' &lt;= and keeping the last one that passes. Example: 5, 2, 7, 2, 9, 3, 8, 6 gives 2; b and d
    ''' both pass, and d writes last. Unlike the second-lowest functions, the result stays a Single
    ''' and is not rounded.
    ''' </summary>
    Private Shared Function ValorMasBajoDeOcho(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single) As Single
        ' The 0 default survives only if no argument passes. A NaN anywhere causes this: NaN fails
        ' its own test and makes every other argument's comparison against it false. The result is
        ' then the same as a genuine minimum of 0.
        Dim r As Single = 0

        ' VB And evaluates both sides, so all 56 comparisons run. The order of the lines only
        ' decides which of several tied arguments is written last.
        If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= g And a <= h) Then r = a
        If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= g And b <= h) Then r = b
        If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= g And c <= h) Then r = c
        If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= g And d <= h) Then r = d
        If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= g And e <= h) Then r = e
        If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= g And f <= h) Then r = f
        If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= f And g <= h) Then r = g
        If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= f And h <= g) Then r = h

        ' A returned value is always one of the eight arguments copied unchanged or the 0 default.
        ' SegundoMasBajodeOcho relies on this when it tests for equality.
        Return r
    End Function

    ''' <summary>
    ''' Ten-argument form of the all-pairs minimum: each of a to j is checked against the nine
    ''' others, 90 comparisons in all, and the last one that passes is returned as a Single.
    ''' Example: 3, 8, 1.5, 6, 1.5, 9, 4, 7, 2, 5 yields 1.5, written first by c and then again by
    ''' e.
    ''' </summary>
    Private Shared Function ValorMasBajoDeDiez(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single, ByVal i As Single, ByVal j As Single) As Single
        ' As in the eight-argument form, 0 is returned when a NaN is present, because no argument
        ' can then satisfy all nine of its comparisons.
        Dim r As Single = 0

        If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= g And a <= h And a <= i And a <= j) Then r = a
        If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= g And b <= h And b <= i And b <= j) Then r = b
        If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= g And c <= h And c <= i And c <= j) Then r = c
        If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= g And d <= h And d <= i And d <= j) Then r = d
        If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= g And e <= h And e <= i And e <= j) Then r = e
        If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= g And f <= h And f <= i And f <= j) Then r = f
        If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= f And g <= h And g <= i And g <= j) Then r = g
        If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= f And h <= g And h <= i And h <= j) Then r = h
        If (i <= a And i <= b And i <= c And i <= d And i <= e And i <= f And i <= g And i <= h And i <= j) Then r = i
        If (j <= a And j <= b And j <= c And j <= d And j <= e And j <= f And j <= g And j <= h And j <= i) Then r = j

        ' The result is an argument copied unchanged unless a NaN forced the default. This lets
        ' SegundoMasBajodeDiez find its branch with exact equality.
        Return r
    End Function

    ''' <summary>
    ''' Returns, as an Integer, the lowest of the seven arguments left after excluding the first of
    ''' a to h that equals the eight-argument minimum. Example: 5, 2, 7, 4, 9, 3, 8, 6 has minimum 2
    ''' at b, and the scan over the rest finds f = 3, so 3 is returned. With d = 2 instead, d passes
    ''' in the b branch and 2 is returned again.
    ''' </summary>
    Private Shared Function SegundoMasBajodeOcho(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single) As Integer
        ' With a NaN argument, ValorMasBajoDeOcho gives 0. Either no argument equals 0 and no
        ' branch runs, or a branch runs but the NaN is still among the seven and spoils every
        ' comparison. Both paths return 0. Each assignment below converts Single to Integer with
        ' round-half-to-even.
        Dim r As Integer = 0
        ' menor is always one of the eight arguments or the 0 default, so the exact equality tests
        ' below are reliable for ordinary numbers.
        Dim menor As Single = ValorMasBajoDeOcho(a, b, c, d, e, f, g, h)

        ' Only the first argument equal to menor is excluded; ElseIf stops later branches from
        ' running, so any further copy of the minimum stays in the scan.
        If (menor = a) Then
            ' Each of b to h is checked with <= against the six others still in play. a is left
            ' out of these tests, so its being the minimum blocks none of them.
            If (b <= c And b <= d And b <= e And b <= f And b <= g And b <= h) Then
                r = b
            End If
            If (c <= b And c <= d And c <= e And c <= f And c <= g And c <= h) Then
                r = c
            End If
            If (d <= b And d <= c And d <= e And d <= f And d <= g And d <= h) Then
                r = d
            End If
            If (e <= b And e <= c And e <= d And e <= f And e <= g And e <= h) Then
                r = e
            End If
            If (f <= b And f <= c And f <= d And f <= e And f <= g And f <= h) Then
                r = f
            End If
            If (g <= b And g <= c And g <= d And g <= e And g <= f And g <= h) Then
                r = g
            End If
            If (h <= b And h <= c And h <= d And h <= e And h <= f And h <= g) Then
                r = h
            End If
        ElseIf (menor = b) Then

            ' b branch: a and c to h are compared with each other, and b is skipped in every
            ' condition.
            If (a <= c And a <= d And a <= e And a <= f And a <= g And a <= h) Then
                r = a
            End If
            If (c <= a And c <= d And c <= e And c <= f And c <= g And c <= h) Then
                r = c
            End If
            If (d <= a And d <= c And d <= e And d <= f And d <= g And d <= h) Then
                r = d
            End If
            If (e <= a And e <= c And e <= d And e <= f And e <= g And e <= h) Then
                r = e
            End If
            If (f <= a And f <= c And f <= d And f <= e And f <= g And f <= h) Then
                r = f
            End If
            If (g <= a And g <= c And g <= d And g <= e And g <= f And g <= h) Then
                r = g
            End If
            If (h <= a And h <= c And h <= d And h <= e And h <= f And h <= g) Then
                r = h
            End If

        ElseIf (menor = c) Then

            ' c branch: the same scan over a, b and d to h.
            If (a <= b And a <= d And a <= e And a <= f And a <= g And a <= h) Then
                r = a
            End If
            If (b <= a And b <= d And b <= e And b <= f And b <= g And b <= h) Then
                r = b
            End If
            If (d <= a And d <= b And d <= e And d <= f And d <= g And d <= h) Then
                r = d
            End If
            If (e <= a And e <= b And e <= d And e <= f And e <= g And e <= h) Then
                r = e
            End If
            If (f <= a And f <= b And f <= d And f <= e And f <= g And f <= h) Then
                r = f
            End If
            If (g <= a And g <= b And g <= d And g <= e And g <= f And g <= h) Then
                r = g
            End If
            If (h <= a And h <= b And h <= d And h <= e And h <= f And h <= g) Then
                r = h
            End If
        ElseIf (menor = d) Then

            ' d branch: the same scan over a to c and e to h.
            If (a <= b And a <= c And a <= e And a <= f And a <= g And a <= h) Then
                r = a
            End If
            If (b <= a And b <= c And b <= e And b <= f And b <= g And b <= h) Then
                r = b
            End If
            If (c <= a And c <= b And c <= e And c <= f And c <= g And c <= h) Then
                r = c
            End If
            If (e <= a And e <= b And e <= c And e <= f And e <= g And e <= h) Then
                r = e
            End If
            If (f <= a And f <= b And f <= c And f <= e And f <= g And f <= h) Then
                r = f
            End If
            If (g <= a And g <= b And g <= c And g <= e And g <= f And g <= h) Then
                r = g
            End If
            If (h <= a And h <= b And h <= c And h <= e And h <= f And h <= g) Then
                r = h
            End If
        ElseIf (menor = e) Then

            ' e branch: the same scan over a to d and f to h.
            If (a <= b And a <= c And a <= d And a <= f And a <= g And a <= h) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= f And b <= g And b <= h) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= f And c <= g And c <= h) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= f And d <= g And d <= h) Then
                r = d
            End If
            If (f <= a And f <= b And f <= c And f <= d And f <= g And f <= h) Then
                r = f
            End If
            If (g <= a And g <= b And g <= c And g <= d And g <= f And g <= h) Then
                r = g
            End If
            If (h <= a And h <= b And h <= c And h <= d And h <= f And h <= g) Then
                r = h
            End If
        ElseIf (menor = f) Then

            ' f branch: the same scan over a to e, g and h.
            If (a <= b And a <= c And a <= d And a <= e And a <= g And a <= h) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= e And b <= g And b <= h) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= e And c <= g And c <= h) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= e And d <= g And d <= h) Then
                r = d
            End If
            If (e <= a And e <= b And e <= c And e <= d And e <= g And e <= h) Then
                r = e
            End If
            If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= h) Then
                r = g
            End If
            If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= g) Then
                r = h
            End If
        ElseIf (menor = g) Then

            ' g branch: the same scan over a to f and h.
            If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= h) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= h) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= h) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= h) Then
                r = d
            End If
            If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= h) Then
                r = e
            End If
            If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= h) Then
                r = f
            End If
            If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= f) Then
                r = h
            End If
        ElseIf (menor = h) Then

            ' Last branch. If menor matched none of a to h, which can happen only when NaN input
            ' gave the 0 default and no argument is 0, control reaches the return with r at 0.
            If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= g) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= g) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= g) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= g) Then
                r = d
            End If
            If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= g) Then
                r = e
            End If
            If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= g) Then
                r = f
            End If
            If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= f) Then
                r = g
            End If
        End If

        ' Rounding happens when r is assigned, so second-lowest values of 3.5 and 4.5 both come
        ' back as 4.
        Return r

    End Function

    ''' <summary>
    ''' Ten-argument form: excludes the first of a to j that equals the ValorMasBajoDeDiez result
    ''' and returns the lowest of the other nine as an Integer. Example: 6, 4, 9, 1, 7, 2.6, 8, 5,
    ''' 3, 10 has minimum 1 at d; in the d branch f passes at 2.6, which is stored as 3.
    ''' </summary>
    Private Shared Function SegundoMasBajodeDiez(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single, ByVal i As Single, ByVal j As Single) As Integer
        ' r stays 0 when no branch matches or no remaining argument passes. Any NaN argument leads
        ' there, by the same reasoning as in the eight-argument form.
        Dim r As Integer = 0
        ' menor equals one of the arguments exactly whenever no NaN is present, so one branch
        ' below always runs for ordinary numbers.
        Dim menor As Single = ValorMasBajoDeDiez(a, b, c, d, e, f, g, h, i, j)

        ' The ElseIf order a to j decides which copy of the minimum is dropped. With b = d = 1 as
        ' the lowest, only b is dropped, and d's 1 is returned.
        If (menor = a) Then
            ' In the a branch each of b to j must be <= the eight others besides a. Every
            ' comparison in a condition is evaluated, since And does not short-circuit.
            If (b <= c And b <= d And b <= e And b <= f And b <= g And b <= h And b <= i And b <= j) Then
                r = b
            End If
            If (c <= b And c <= d And c <= e And c <= f And c <= g And c <= h And c <= i And c <= j) Then
                r = c
            End If
            If (d <= b And d <= c And d <= e And d <= f And d <= g And d <= h And d <= i And d <= j) Then
                r = d
            End If
            If (e <= b And e <= c And e <= d And e <= f And e <= g And e <= h And e <= i And e <= j) Then
                r = e
            End If
            If (f <= b And f <= c And f <= d And f <= e And f <= g And f <= h And f <= i And f <= j) Then
                r = f
            End If
            If (g <= b And g <= c And g <= d And g <= e And g <= f And g <= h And g <= i And g <= j) Then
                r = g
            End If
            If (h <= b And h <= c And h <= d And h <= e And h <= f And h <= g And h <= i And h <= j) Then
                r = h
            End If
            If (i <= b And i <= c And i <= d And i <= e And i <= f And i <= g And i <= h And i <= j) Then
                r = i
            End If
            If (j <= b And j <= c And j <= d And j <= e And j <= f And j <= g And j <= h And j <= i) Then
                r = j
            End If
        ElseIf (menor = b) Then

            ' b branch: nine candidates, each compared with the other eight, none of them b.
            If (a <= c And a <= d And a <= e And a <= f And a <= g And a <= h And a <= i And a <= j) Then
                r = a
            End If
            If (c <= a And c <= d And c <= e And c <= f And c <= g And c <= h And c <= i And c <= j) Then
                r = c
            End If
            If (d <= a And d <= c And d <= e And d <= f And d <= g And d <= h And d <= i And d <= j) Then
                r = d
            End If
            If (e <= a And e <= c And e <= d And e <= f And e <= g And e <= h And e <= i And e <= j) Then
                r = e
            End If
            If (f <= a And f <= c And f <= d And f <= e And f <= g And f <= h And f <= i And f <= j) Then
                r = f
            End If
            If (g <= a And g <= c And g <= d And g <= e And g <= f And g <= h And g <= i And g <= j) Then
                r = g
            End If
            If (h <= a And h <= c And h <= d And h <= e And h <= f And h <= g And h <= i And h <= j) Then
                r = h
            End If
            If (i <= a And i <= c And i <= d And i <= e And i <= f And i <= g And i <= h And i <= j) Then
                r = i
            End If
            If (j <= a And j <= c And j <= d And j <= e And j <= f And j <= g And j <= h And j <= i) Then
                r = j
            End If

        ElseIf (menor = c) Then

            ' c branch: the same scan with c removed from every condition.
            If (a <= b And a <= d And a <= e And a <= f And a <= g And a <= h And a <= i And a <= j) Then
                r = a
            End If
            If (b <= a And b <= d And b <= e And b <= f And b <= g And b <= h And b <= i And b <= j) Then
                r = b
            End If
            If (d <= a And d <= b And d <= e And d <= f And d <= g And d <= h And d <= i And d <= j) Then
                r = d
            End If
            If (e <= a And e <= b And e <= d And e <= f And e <= g And e <= h And e <= i And e <= j) Then
                r = e
            End If
            If (f <= a And f <= b And f <= d And f <= e And f <= g And f <= h And f <= i And f <= j) Then
                r = f
            End If
            If (g <= a And g <= b And g <= d And g <= e And g <= f And g <= h And g <= i And g <= j) Then
                r = g
            End If
            If (h <= a And h <= b And h <= d And h <= e And h <= f And h <= g And h <= i And h <= j) Then
                r = h
            End If
            If (i <= a And i <= b And i <= d And i <= e And i <= f And i <= g And i <= h And i <= j) Then
                r = i
            End If
            If (j <= a And j <= b And j <= d And j <= e And j <= f And j <= g And j <= h And j <= i) Then
                r = j
            End If
        ElseIf (menor = d) Then

            ' d branch: the same scan over a to c and e to j.
            If (a <= b And a <= c And a <= e And a <= f And a <= g And a <= h And a <= i And a <= j) Then
                r = a
            End If
            If (b <= a And b <= c And b <= e And b <= f And b <= g And b <= h And b <= i And b <= j) Then
                r = b
            End If
            If (c <= a And c <= b And c <= e And c <= f And c <= g And c <= h And c <= i And c <= j) Then
                r = c
            End If
            If (e <= a And e <= b And e <= c And e <= f And e <= g And e <= h And e <= i And e <= j) Then
                r = e
            End If
            If (f <= a And f <= b And f <= c And f <= e And f <= g And f <= h And f <= i And f <= j) Then
                r = f
            End If
            If (g <= a And g <= b And g <= c And g <= e And g <= f And g <= h And g <= i And g <= j) Then
                r = g
            End If
            If (h <= a And h <= b And h <= c And h <= e And h <= f And h <= g And h <= i And h <= j) Then
                r = h
            End If
            If (i <= a And i <= b And i <= c And i <= e And i <= f And i <= g And i <= h And i <= j) Then
                r = i
            End If
            If (j <= a And j <= b And j <= c And j <= e And j <= f And j <= g And j <= h And j <= i) Then
                r = j
            End If
        ElseIf (menor = e) Then

            ' e branch: the same scan over a to d and f to j.
            If (a <= b And a <= c And a <= d And a <= f And a <= g And a <= h And a <= i And a <= j) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= f And b <= g And b <= h And b <= i And b <= j) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= f And c <= g And c <= h And c <= i And c <= j) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= f And d <= g And d <= h And d <= i And d <= j) Then
                r = d
            End If
            If (f <= a And f <= b And f <= c And f <= d And f <= g And f <= h And f <= i And f <= j) Then
                r = f
            End If
            If (g <= a And g <= b And g <= c And g <= d And g <= f And g <= h And g <= i And g <= j) Then
                r = g
            End If
            If (h <= a And h <= b And h <= c And h <= d And h <= f And h <= g And h <= i And h <= j) Then
                r = h
            End If
            If (i <= a And i <= b And i <= c And i <= d And i <= f And i <= g And i <= h And i <= j) Then
                r = i
            End If
            If (j <= a And j <= b And j <= c And j <= d And j <= f And j <= g And j <= h And j <= i) Then
                r = j
            End If
        ElseIf (menor = f) Then

            ' f branch: the same scan over a to e and g to j.
            If (a <= b And a <= c And a <= d And a <= e And a <= g And a <= h And a <= i And a <= j) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= e And b <= g And b <= h And b <= i And b <= j) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= e And c <= g And c <= h And c <= i And c <= j) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= e And d <= g And d <= h And d <= i And d <= j) Then
                r = d
            End If
            If (e <= a And e <= b And e <= c And e <= d And e <= g And e <= h And e <= i And e <= j) Then
                r = e
            End If
            If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= h And g <= i And g <= j) Then
                r = g
            End If
            If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= g And h <= i And h <= j) Then
                r = h
            End If
            If (i <= a And i <= b And i <= c And i <= d And i <= e And i <= g And i <= h And i <= j) Then
                r = i
            End If
            If (j <= a And j <= b And j <= c And j <= d And j <= e And j <= g And j <= h And j <= i) Then
                r = j
            End If
        ElseIf (menor = g) Then

            ' g branch: the same scan over a to f and h to j.
            If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= h And a <= i And a <= j) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= h And b <= i And b <= j) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= h And c <= i And c <= j) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= h And d <= i And d <= j) Then
                r = d
            End If
            If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= h And e <= i And e <= j) Then
                r = e
            End If
            If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= h And f <= i And f <= j) Then
                r = f
            End If
            If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= f And h <= i And h <= j) Then
                r = h
            End If
            If (i <= a And i <= b And i <= c And i <= d And i <= e And i <= f And i <= h And i <= j) Then
                r = i
            End If
            If (j <= a And j <= b And j <= c And j <= d And j <= e And j <= f And j <= h And j <= i) Then
                r = j
            End If
        ElseIf (menor = h) Then

            ' h branch: the same scan over a to g, i and j.
            If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= g And a <= i And a <= j) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= g And b <= i And b <= j) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= g And c <= i And c <= j) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= g And d <= i And d <= j) Then
                r = d
            End If
            If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= g And e <= i And e <= j) Then
                r = e
            End If
            If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= g And f <= i And f <= j) Then
                r = f
            End If
            If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= f And g <= i And g <= j) Then
                r = g
            End If
            If (i <= a And i <= b And i <= c And i <= d And i <= e And i <= f And i <= g And i <= j) Then
                r = i
            End If
            If (j <= a And j <= b And j <= c And j <= d And j <= e And j <= f And j <= g And j <= i) Then
                r = j
            End If
        ElseIf (menor = i) Then

            ' i branch: the same scan over a to h and j.
            If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= g And a <= h And a <= j) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= g And b <= h And b <= j) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= g And c <= h And c <= j) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= g And d <= h And d <= j) Then
                r = d
            End If
            If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= g And e <= h And e <= j) Then
                r = e
            End If
            If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= g And f <= h And f <= j) Then
                r = f
            End If
            If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= f And g <= h And g <= j) Then
                r = g
            End If
            If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= f And h <= g And h <= j) Then
                r = h
            End If
            If (j <= a And j <= b And j <= c And j <= d And j <= e And j <= f And j <= g And j <= h) Then
                r = j
            End If
        ElseIf (menor = j) Then

            ' Last branch, with j set aside. The candidates are a to i, compared only with each
            ' other.
            If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= g And a <= h And a <= i) Then
                r = a
            End If
            If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= g And b <= h And b <= i) Then
                r = b
            End If
            If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= g And c <= h And c <= i) Then
                r = c
            End If
            If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= g And d <= h And d <= i) Then
                r = d
            End If
            If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= g And e <= h And e <= i) Then
                r = e
            End If
            If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= g And f <= h And f <= i) Then
                r = f
            End If
            If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= f And g <= h And g <= i) Then
                r = g
            End If
            If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= f And h <= g And h <= i) Then
                r = h
            End If
            If (i <= a And i <= b And i <= c And i <= d And i <= e And i <= f And i <= g And i <= h) Then
                r = i
            End If
        End If

        ' The comparisons used unrounded Singles and rounding happens only on assignment, so 2.4
        ' still beats 2.6 and is returned as 2.
        Return r

    End Function

    ''' <summary>
    ''' Returns the letter "a" to "e" for the position of the lowest of five values. Each later
    ''' passing test overwrites letra, so a tie goes to the last tied letter, and a NaN anywhere
    ''' leaves the empty string. Example: 3, 1, 1, 4, 2 sets "b" and then "c", and returns "c".
    ''' </summary>
    Private Shared Function LetraMasBaja(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single) As String
        ' With ordinary numbers the lowest argument always passes its test, so the empty string
        ' comes back only for NaN input, never for ties.
        Dim letra As String = ""

        If (a <= b And a <= c And a <= d And a <= e) Then
            letra = "a"
        End If
        If (b <= a And b <= c And b <= d And b <= e) Then
            letra = "b"
        End If
        If (c <= a And c <= b And c <= d And c <= e) Then
            letra = "c"
        End If
        If (d <= a And d <= b And d <= c And d <= e) Then
            letra = "d"
        End If
        If (e <= a And e <= b And e <= c And e <= d) Then
            letra = "e"
        End If

        Return letra
    End Function

    ''' <summary>
    ''' Eight-argument form, returning "a" to "h". Example: 4, 2, 6, 2, 5, 3, 7, 2 passes b, d and h
    ''' in turn, so "h" is returned. The letter reflects only the position of the argument in the
    ''' call.
    ''' </summary>
    Private Shared Function LetraMasBajaDeOcho(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single) As String
        ' Stays empty only when a NaN fails its own test and spoils every other comparison; with
        ' ordinary numbers at least one argument always passes.
        Dim letra As String = ""

        If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= g And a <= h) Then
            letra = "a"
        End If
        If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= g And b <= h) Then
            letra = "b"
        End If
        If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= g And c <= h) Then
            letra = "c"
        End If
        If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= g And d <= h) Then
            letra = "d"
        End If
        If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= g And e <= h) Then
            letra = "e"
        End If
        If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= g And f <= h) Then
            letra = "f"
        End If
        If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= f And g <= h) Then
            letra = "g"
        End If
        If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= f And h <= g) Then
            letra = "h"
        End If

        Return letra
    End Function

    ''' <summary>
    ''' The ten-option form of LetraMasBaja, returning "a" to "j". A tie for lowest yields the
    ''' last tied letter, and any NaN argument yields an empty string.
    ''' </summary>
    Private Shared Function LetraMasBajaDeDiez(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single, ByVal i As Single, ByVal j As Single) As String
        ' Example: 5, 3, 8, 3, 9, 4, 6, 7, 3, 10 lets b, d and i pass in turn, so "i" is returned.
        ' A single lowest value, such as c = 1 with all others higher, gives "c" directly.
        Dim letra As String = ""

        If (a <= b And a <= c And a <= d And a <= e And a <= f And a <= g And a <= h And a <= i And a <= j) Then
            letra = "a"
        End If
        If (b <= a And b <= c And b <= d And b <= e And b <= f And b <= g And b <= h And b <= i And b <= j) Then
            letra = "b"
        End If
        If (c <= a And c <= b And c <= d And c <= e And c <= f And c <= g And c <= h And c <= i And c <= j) Then
            letra = "c"
        End If
        If (d <= a And d <= b And d <= c And d <= e And d <= f And d <= g And d <= h And d <= i And d <= j) Then
            letra = "d"
        End If
        If (e <= a And e <= b And e <= c And e <= d And e <= f And e <= g And e <= h And e <= i And e <= j) Then
            letra = "e"
        End If
        If (f <= a And f <= b And f <= c And f <= d And f <= e And f <= g And f <= h And f <= i And f <= j) Then
            letra = "f"
        End If
        If (g <= a And g <= b And g <= c And g <= d And g <= e And g <= f And g <= h And g <= i And g <= j) Then
            letra = "g"
        End If
        If (h <= a And h <= b And h <= c And h <= d And h <= e And h <= f And h <= g And h <= i And h <= j) Then
            letra = "h"
        End If
        If (i <= a And i <= b And i <= c And i <= d And i <= e And i <= f And i <= g And i <= h And i <= j) Then
            letra = "i"
        End If
        If (j <= a And j <= b And j <= c And j <= d And j <= e And j <= f And j <= g And j <= h And j <= i) Then
            letra = "j"
        End If

        Return letra
    End Function

    ''' <summary>
    ''' Returns the letter "a" to "e" for the value strictly greater than each of the other four.
    ''' LetraMasBaja uses &lt;= and gives ties to the last letter; these tests use &gt;, so a tie
    ''' for highest makes every test false and returns the empty string. Example: 2, 9, 4, 9, 1
    ''' returns "", while 2, 9, 4, 8, 1 returns "b".
    ''' </summary>
    Private Shared Function LetraMasAlta(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single) As String
        ' At most one test can pass, because two arguments cannot each be strictly greater than
        ' the other. The empty default remains for a tie at the top or any NaN.
        Dim letra As String = ""

        If (a > b And a > c And a > d And a > e) Then
            letra = "a"
        End If
        If (b > a And b > c And b > d And b > e) Then
            letra = "b"
        End If
        If (c > a And c > b And c > d And c > e) Then
            letra = "c"
        End If
        If (d > a And d > b And d > c And d > e) Then
            letra = "d"
        End If
        If (e > a And e > b And e > c And e > d) Then
            letra = "e"
        End If

        Return letra
    End Function

    ''' <summary>
    ''' Eight-argument form with strict &gt;, returning "a" to "h", or the empty string when the
    ''' highest value is shared or a NaN is present. Example: 3, 7, 1, 5, 7, 2, 6, 4 has 7 at both b
    ''' and e, so neither passes and "" is returned.
    ''' </summary>
    Private Shared Function LetraMasAltaDeOcho(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single) As String
        ' Only one argument can beat all seven others, so the order of the tests below does not
        ' affect the result.
        Dim letra As String = ""

        If (a > b And a > c And a > d And a > e And a > f And a > g And a > h) Then
            letra = "a"
        End If
        If (b > a And b > c And b > d And b > e And b > f And b > g And b > h) Then
            letra = "b"
        End If
        If (c > a And c > b And c > d And c > e And c > f And c > g And c > h) Then
            letra = "c"
        End If
        If (d > a And d > b And d > c And d > e And d > f And d > g And d > h) Then
            letra = "d"
        End If
        If (e > a And e > b And e > c And e > d And e > f And e > g And e > h) Then
            letra = "e"
        End If
        If (f > a And f > b And f > c And f > d And f > e And f > g And f > h) Then
            letra = "f"
        End If
        If (g > a And g > b And g > c And g > d And g > e And g > f And g > h) Then
            letra = "g"
        End If
        If (h > a And h > b And h > c And h > d And h > e And h > f And h > g) Then
            letra = "h"
        End If

        Return letra
    End Function

    ''' <summary>
    ''' Ten-argument form with strict &gt;, returning "a" to "j". Example: 1, 2, 3, 4, 5, 6, 7, 8,
    ''' 9, 10 returns "j"; raising a to 10 makes a and j tie, and "" is returned. The result is
    ''' therefore one of ten letters or the empty string.
    ''' </summary>
    Private Shared Function LetraMasAltaDeDiez(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single, ByVal e As Single, ByVal f As Single, ByVal g As Single, ByVal h As Single, ByVal i As Single, ByVal j As Single) As String
        ' Each condition holds nine strict comparisons, all evaluated since And does not
        ' short-circuit. A NaN in any argument makes every condition false.
        Dim letra As String = ""

        If (a > b And a > c And a > d And a > e And a > f And a > g And a > h And a > i And a > j) Then
            letra = "a"
        End If
        If (b > a And b > c And b > d And b > e And b > f And b > g And b > h And b > i And b > j) Then
            letra = "b"
        End If
        If (c > a And c > b And c > d And c > e And c > f And c > g And c > h And c > i And c > j) Then
            letra = "c"
        End If
        If (d > a And d > b And d > c And d > e And d > f And d > g And d > h And d > i And d > j) Then
            letra = "d"
        End If
        If (e > a And e > b And e > c And e > d And e > f And e > g And e > h And e > i And e > j) Then
            letra = "e"
        End If
        If (f > a And f > b And f > c And f > d And f > e And f > g And f > h And f > i And f > j) Then
            letra = "f"
        End If
        If (g > a And g > b And g > c And g > d And g > e And g > f And g > h And g > i And g > j) Then
            letra = "g"
        End If
        If (h > a And h > b And h > c And h > d And h > e And h > f And h > g And h > i And h > j) Then
            letra = "h"
        End If
        If (i > a And i > b And i > c And i > d And i > e And i > f And i > g And i > h And i > j) Then
            letra = "i"
        End If
        If (j > a And j > b And j > c And j > d And j > e And j > f And j > g And j > h And j > i) Then
            letra = "j"
        End If
        Return letra
    End Function


End Class
