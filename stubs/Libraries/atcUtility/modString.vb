' Stand-in for atcUtility.modString, an outside library that can't be had here.
' Written from this project's calls only: text helpers. Numbers are written with "." as decimal point.
Imports System.Globalization

Namespace atcUtility
    Public Module modString
        ''' <summary>
        ''' A compact text of aValue at most aMaxWidth characters long: the value rounded to
        ''' aSignificantDigits significant digits and written with aFormat (a .NET number format; general
        ''' when Nothing). When that is too wide, fewer digits are tried, then the exponent format
        ''' aExpFormat (default "0.####e0"; a "#" exponent such as "#.###e#" counts as "0"). When nothing
        ''' fits, aCantFit. NaN gives "NaN".
        ''' </summary>
        Public Function DoubleToString(ByVal aValue As Double, Optional ByVal aMaxWidth As Integer = 10, Optional ByVal aFormat As String = Nothing, Optional ByVal aExpFormat As String = Nothing, Optional ByVal aCantFit As String = "#", Optional ByVal aSignificantDigits As Integer = 5) As String
            If Double.IsNaN(aValue) OrElse Double.IsInfinity(aValue) Then Return aValue.ToString(CultureInfo.InvariantCulture)
            If String.IsNullOrEmpty(aFormat) Then aFormat = "G"
            If String.IsNullOrEmpty(aExpFormat) Then
                aExpFormat = "0." & New String("#"c, Math.Max(aSignificantDigits - 1, 1)) & "e0"
            Else
                aExpFormat = Text.RegularExpressions.Regex.Replace(aExpFormat, "([eE][+-]?)#+", "${1}0")
            End If
            For Each lFormat As String In {aFormat, aExpFormat}
                For lDigits As Integer = Math.Max(aSignificantDigits, 1) To 1 Step -1
                    Dim lRounded As Double
                    If Not Double.TryParse(aValue.ToString("E" & (lDigits - 1), CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, lRounded) Then
                        lRounded = aValue 'rounded past Double.MaxValue
                    End If
                    Dim lText As String = lRounded.ToString(lFormat, CultureInfo.InvariantCulture)
                    If lText.Length = 0 OrElse lText = "-" Then lText = "0"
                    If lText.Length <= aMaxWidth Then Return lText
                Next
            Next
            Return aCantFit
        End Function

        ''' <summary>Up to aLength characters from aStart; "" or fewer characters where the text is shorter.</summary>
        Public Function SafeSubstring(ByVal aString As String, ByVal aStart As Integer, ByVal aLength As Integer) As String
            If aString Is Nothing OrElse aStart >= aString.Length Then Return ""
            Return aString.Substring(aStart, Math.Min(aLength, aString.Length - aStart))
        End Function

        ''' <summary>aName with each character not allowed in a Windows file name replaced by aReplaceWith.</summary>
        Public Function SafeFilename(ByVal aName As String, ByVal aReplaceWith As String) As String
            Dim lSafe As New Text.StringBuilder
            For Each lChar As Char In aName
                If Char.IsControl(lChar) OrElse "<>:""/\|?*".IndexOf(lChar) >= 0 Then lSafe.Append(aReplaceWith) Else lSafe.Append(lChar)
            Next
            Return lSafe.ToString
        End Function

        ''' <summary>Returns the first word of aString (words separated by spaces or commas) and removes it and the separators after it.</summary>
        Public Function StrRetRem(ByRef aString As String) As String
            Dim lSeparators() As Char = {" "c, ","c}
            Dim lText As String = aString.TrimStart(lSeparators)
            Dim lEnd As Integer = lText.IndexOfAny(lSeparators)
            If lEnd < 0 Then
                aString = ""
                Return lText
            End If
            aString = lText.Substring(lEnd).TrimStart(lSeparators)
            Return lText.Substring(0, lEnd)
        End Function
    End Module
End Namespace
