' Compares two strings in natural order, so that embedded digit runs are compared by numeric value
' rather than character by character. Compare first strips minus signs that precede digits, then
' walks both strings with separate cursors. At each position it asks extractNumeric for a digit
' run, which may be ASCII or full-width. Two digit runs go to compareNumeric; any other pair of
' characters is compared through the alphabeticOrder table or the current culture. CompareApi is a
' separate path that hands the whole comparison to the Windows shell.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace BelvoRo.VB
Public Class NaturalSortOrder
    ''' <summary>
    ''' Windows-only P/Invoke into shlwapi; used only by CompareApi.
    ''' </summary>
    Private Declare Unicode Function StrCmpLogicalW Lib "shlwapi.dll" (ByVal x As String, ByVal y As String) As Integer
    Private Shared ReadOnly compareInfo As CompareInfo = CultureInfo.CurrentCulture.CompareInfo
    Private Shared ReadOnly compareOption As CompareOptions = CompareOptions.StringSort
    ''' <summary>
    ''' Matches one or more hyphens immediately followed by a digit, so "x--5" becomes "x5" and a
    ''' negative number compares like its absolute value.
    ''' </summary>
    Private Shared ReadOnly reMinusSign As Regex = New Regex("-+(?=\d)")
    ''' <summary>
    ''' Caps each extracted digit run at 18 characters, so the run always fits in a Long without
    ''' overflow.
    ''' </summary>
    Private Shared ReadOnly numberOfSignificantDigits As Integer = 18
    ''' <summary>
    ''' Maps ASCII digits to themselves and is used only as a membership test for half-width digits.
    ''' </summary>
    Private Shared ReadOnly numericHan As Dictionary(Of Char, Char) = New Dictionary(Of Char, Char) From {
        {"0"c, "0"c},
        {"1"c, "1"c},
        {"2"c, "2"c},
        {"3"c, "3"c},
        {"4"c, "4"c},
        {"5"c, "5"c},
        {"6"c, "6"c},
        {"7"c, "7"c},
        {"8"c, "8"c},
        {"9"c, "9"c}
    }
    ''' <summary>
    ''' Translates full-width digits to ASCII, so that "１２" parses the same as "12".
    ''' </summary>
    Private Shared ReadOnly numericZen2Han As Dictionary(Of Char, Char) = New Dictionary(Of Char, Char) From {
        {"０"c, "0"c},
        {"１"c, "1"c},
        {"２"c, "2"c},
        {"３"c, "3"c},
        {"４"c, "4"c},
        {"５"c, "5"c},
        {"６"c, "6"c},
        {"７"c, "7"c},
        {"８"c, "8"c},
        {"９"c, "9"c}
    }

    ''' <summary>
    ''' Letters are spaced ten apart, so the difference between two different letters sorts
    ''' alphabetically regardless of width. Within one letter, the order is lower, upper, full-width
    ''' lower, then full-width upper.
    ''' </summary>
    Private Shared ReadOnly alphabeticOrder As Dictionary(Of Char, Integer) = New Dictionary(Of Char, Integer) From {
        {"a"c, 2000},
        {"A"c, 2001},
        {"ａ"c, 2002},
        {"Ａ"c, 2003},
        {"b"c, 2010},
        {"B"c, 2011},
        {"ｂ"c, 2012},
        {"Ｂ"c, 2013},
        {"c"c, 2020},
        {"C"c, 2021},
        {"ｃ"c, 2022},
        {"Ｃ"c, 2023},
        {"d"c, 2030},
        {"D"c, 2031},
        {"ｄ"c, 2032},
        {"Ｄ"c, 2033},
        {"e"c, 2040},
        {"E"c, 2041},
        {"ｅ"c, 2042},
        {"Ｅ"c, 2043},
        {"f"c, 2050},
        {"F"c, 2051},
        {"ｆ"c, 2052},
        {"Ｆ"c, 2053},
        {"g"c, 2060},
        {"G"c, 2061},
        {"ｇ"c, 2062},
        {"Ｇ"c, 2063},
        {"h"c, 2070},
        {"H"c, 2071},
        {"ｈ"c, 2072},
        {"Ｈ"c, 2073},
        {"i"c, 2080},
        {"I"c, 2081},
        {"ｉ"c, 2082},
        {"Ｉ"c, 2083},
        {"j"c, 2090},
        {"J"c, 2091},
        {"ｊ"c, 2092},
        {"Ｊ"c, 2093},
        {"k"c, 2100},
        {"K"c, 2101},
        {"ｋ"c, 2102},
        {"Ｋ"c, 2103},
        {"l"c, 2110},
        {"L"c, 2111},
        {"ｌ"c, 2112},
        {"Ｌ"c, 2113},
        {"m"c, 2120},
        {"M"c, 2121},
        {"ｍ"c, 2122},
        {"Ｍ"c, 2123},
        {"n"c, 2130},
        {"N"c, 2131},
        {"ｎ"c, 2132},
        {"Ｎ"c, 2133},
        {"o"c, 2140},
        {"O"c, 2141},
        {"ｏ"c, 2142},
        {"Ｏ"c, 2143},
        {"p"c, 2150},
        {"P"c, 2151},
        {"ｐ"c, 2152},
        {"Ｐ"c, 2153},
        {"q"c, 2160},
        {"Q"c, 2161},
        {"ｑ"c, 2162},
        {"Ｑ"c, 2163},
        {"r"c, 2170},
        {"R"c, 2171},
        {"ｒ"c, 2172},
        {"Ｒ"c, 2173},
        {"s"c, 2180},
        {"S"c, 2181},
        {"ｓ"c, 2182},
        {"Ｓ"c, 2183},
        {"t"c, 2190},
        {"T"c, 2191},
        {"ｔ"c, 2192},
        {"Ｔ"c, 2193},
        {"u"c, 2200},
        {"U"c, 2201},
        {"ｕ"c, 2202},
        {"Ｕ"c, 2203},
        {"v"c, 2210},
        {"V"c, 2211},
        {"ｖ"c, 2212},
        {"Ｖ"c, 2213},
        {"w"c, 2220},
        {"W"c, 2221},
        {"ｗ"c, 2222},
        {"Ｗ"c, 2223},
        {"x"c, 2230},
        {"X"c, 2231},
        {"ｘ"c, 2232},
        {"Ｘ"c, 2233},
        {"y"c, 2240},
        {"Y"c, 2241},
        {"ｙ"c, 2242},
        {"Ｙ"c, 2243},
        {"z"c, 2250},
        {"Z"c, 2251},
        {"ｚ"c, 2252},
        {"Ｚ"c, 2253}
    }

    Public Sub New()
        ' do nothing.
    End Sub

    ''' <summary>
    ''' Returns the run of ASCII digits starting at pos, or an empty string if a.Chars(pos) is not
    ''' one.
    ''' </summary>
    Private Shared Function extractNumericHan(ByVal a As String, ByVal pos As Integer) As String
        Dim sb As StringBuilder = New StringBuilder()

        For i As Integer = pos To a.Length - 1
            If Not numericHan.ContainsKey(a.Chars(i)) Then
                Exit For
            End If

            sb.Append(a.Chars(i))

            ' A longer run is split, and the remainder is picked up as the next run on a later
            ' loop pass.
            If numberOfSignificantDigits <= sb.Length Then
                Exit For
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Works like extractNumericHan but converts each full-width digit to ASCII while collecting
    ''' it.
    ''' </summary>
    Private Shared Function extractNumericZen(ByVal a As String, ByVal pos As Integer) As String
        Dim sb As StringBuilder = New StringBuilder()

        For i As Integer = pos To a.Length - 1
            If Not numericZen2Han.ContainsKey(a.Chars(i)) Then
                Exit For
            End If

            sb.Append(numericZen2Han(a.Chars(i)))

            If numberOfSignificantDigits <= sb.Length Then
                Exit For
            End If
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A run is either all ASCII or all full-width, because full-width digits are tried only when
    ''' no ASCII digit is found at pos.
    ''' </summary>
    Private Shared Function extractNumeric(ByVal a As String, ByVal pos As Integer) As String
        Dim ret As String = extractNumericHan(a, pos)

        If ret.Length = 0 Then
            ret = extractNumericZen(a, pos)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' The sign of the result is what matters; -1, 0 or 1 is returned only on the Long path.
    ''' </summary>
    Private Shared Function compareNumeric(ByVal a As String, ByVal b As String) As Integer
        If a.Length <= numberOfSignificantDigits AndAlso b.Length <= numberOfSignificantDigits Then
            ' Subtraction cannot overflow, because both values are at most 18 nines.
            Dim v As Long = Long.Parse(a) - Long.Parse(b)

            If (0 < v) Then
                Return 1
            ElseIf (v < 0) Then
                Return -1
            Else
                Return 0
            End If

        ElseIf a.Length <> b.Length Then

            If (a.Length < b.Length) Then
                ' Left-pads the shorter run with zeros so the culture comparison of equal-length
                ' digit strings is numeric; for example "7" against "12" becomes "07" against
                ' "12".
                a = New StringBuilder(a).Insert(0, "0", (b.Length - a.Length)).ToString()
            ElseIf (b.Length < a.Length) Then
                b = New StringBuilder(b).Insert(0, "0", (a.Length - b.Length)).ToString()
            End If
        End If

        ' Also reached for equal-length runs longer than 18 digits.
        Return compareInfo.Compare(a, b, compareOption)
    End Function

    ''' <summary>
    ''' Returns a negative number, zero or a positive number, and the letter branch may return a raw
    ''' table difference such as -12.
    ''' </summary>
    Public Shared Function Compare(ByVal a As String, ByVal b As String) As Integer
        ' Only the local copies are changed; the caller's strings are untouched.
        If (reMinusSign.IsMatch(a)) Then
            a = reMinusSign.Replace(a, "")
        End If

        If (reMinusSign.IsMatch(b)) Then
            b = reMinusSign.Replace(b, "")
        End If

        Dim aCurrLen As Integer = 1
        Dim bCurrLen As Integer = 1
        Dim i As Integer = 0
        Dim j As Integer = 0

        ' i and j move independently, because matching digit runs can have different lengths, such
        ' as "007" against "7".
        While i < a.Length AndAlso j < b.Length
            aCurrLen = 1
            bCurrLen = 1

            ' A run of length zero means the character at the cursor is not a digit; the cursor
            ' then advances by one.
            Dim partA As String = extractNumeric(a, i)
            Dim partB As String = extractNumeric(b, j)

            If 0 < partA.Length Then
                aCurrLen = partA.Length
            End If

            If 0 < partB.Length Then
                bCurrLen = partB.Length
            End If

            ' Reached when at least one side is not a digit, so the comparison is done character
            ' by character.
            If partA.Length = 0 OrElse partB.Length = 0 Then
                Dim ca As Char = a.Chars(i)
                Dim cb As Char = b.Chars(j)

                If alphabeticOrder.ContainsKey(ca) AndAlso alphabeticOrder.ContainsKey(cb) Then
                    ' Case-insensitive equality, so "a" against "A" and "ａ" against "Ａ" count as
                    ' equal and the walk continues.
                    If ca.ToString().ToLower() = cb.ToString().ToLower() Then
                        i += aCurrLen
                        j += bCurrLen
                        Continue While
                    End If

                    ' For example, "a" against "ｂ" gives 2000 - 2012 = -12, so "a" sorts first.
                    Dim c As Integer = alphabeticOrder(ca) - alphabeticOrder(cb)

                    If c = 0 Then
                        i += aCurrLen
                        j += bCurrLen
                        Continue While
                    Else
                        Return c
                    End If
                End If

                Dim cca As Char = ca
                Dim ccb As Char = cb

                ' Treats an ideographic space as an ordinary space.
                If cca = "　" Then
                    cca = " "c
                End If

                If ccb = "　" Then
                    ccb = " "c
                End If

                ' If a digit is compared with a non-digit here and they compare equal, the digit
                ' side skips its whole run.
                Dim r As Integer = compareInfo.Compare(cca.ToString(), ccb.ToString(), compareOption)

                If r = 0 Then
                    i += aCurrLen
                    j += bCurrLen
                    Continue While
                Else
                    Return r
                End If
            End If

            ' For example, "file9" against "file10" gives 9 against 10, which returns -1.
            Dim ret As Integer = compareNumeric(partA, partB)
            If Not ret = 0 Then Return ret
            i += aCurrLen
            j += bCurrLen
        End While

        ' Reached when one string is exhausted or every segment tied, such as "007" against "7". A
        ' whole-string culture comparison then breaks the tie or orders a shorter prefix first.
        Return compareInfo.Compare(a, b, compareOption)
    End Function

    ''' <summary>
    ''' Delegates to the Windows shell's logical string comparison, so results can differ from
    ''' Compare.
    ''' </summary>
    Public Shared Function CompareApi(ByVal a As String, ByVal b As String) As Integer
        Return StrCmpLogicalW(a, b)
    End Function
End Class
End Namespace
