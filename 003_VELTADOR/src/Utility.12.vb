Imports System.Globalization
Imports System.Text

''' <summary>
''' The JavaScript conversions and URI functions that the Utility pieces took from
''' Microsoft.JScript (Convert, GlobalObject), which Mono does not have, written over the
''' framework with the same results.
''' </summary>
Partial Friend Module Utility

    ' Characters that encodeURIComponent leaves as they are; encodeURI also leaves URI_RESERVED.
    Private Const URI_UNESCAPED As String = "-_.!~*'()"
    Private Const URI_RESERVED As String = ";/?:@&=+$,#"
    ' Characters besides letters and digits that escape leaves as they are.
    Private Const ESCAPE_UNESCAPED As String = "@*_+-./"

    ''' <summary>JavaScript ToInt32: a string is read as a number (0 when it is not one) and truncated, True is 1 and a character gives its code.</summary>
    Friend Function JScriptToInt32(ByVal value As Object) As Integer
        If TypeOf value Is Char Then Return AscW(CChar(value))
        If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
        If TypeOf value Is String Then
            Dim dblValue As Double
            If Not Double.TryParse(CStr(value).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, dblValue) Then Return 0
            value = dblValue
        End If
        Dim dblNumber As Double = System.Convert.ToDouble(value, CultureInfo.InvariantCulture)
        If Double.IsNaN(dblNumber) OrElse Double.IsInfinity(dblNumber) Then Return 0
        Return CInt(Math.Truncate(dblNumber))
    End Function

    ''' <summary>JavaScript ToString of a number: the shortest form that reads back the same.</summary>
    Friend Function JScriptToString(ByVal value As Double) As String
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>encodeURI / encodeURIComponent: UTF-8 bytes as %XX except letters, digits and strKeep.</summary>
    Private Function JScriptEncode(ByVal strText As String, ByVal strKeep As String) As String
        Dim sbEncoded As New StringBuilder(strText.Length)
        Dim intIndex As Integer = 0
        While intIndex < strText.Length
            Dim chrValue As Char = strText(intIndex)
            If (chrValue >= "a"c AndAlso chrValue <= "z"c) OrElse (chrValue >= "A"c AndAlso chrValue <= "Z"c) OrElse
               (chrValue >= "0"c AndAlso chrValue <= "9"c) OrElse strKeep.IndexOf(chrValue) >= 0 Then
                sbEncoded.Append(chrValue)
                intIndex += 1
            Else
                Dim intLength As Integer = If(Char.IsHighSurrogate(chrValue) AndAlso intIndex + 1 < strText.Length, 2, 1)
                For Each bytValue As Byte In Encoding.UTF8.GetBytes(strText.Substring(intIndex, intLength))
                    sbEncoded.Append("%"c).Append(bytValue.ToString("X2", CultureInfo.InvariantCulture))
                Next
                intIndex += intLength
            End If
        End While
        Return sbEncoded.ToString()
    End Function

    ''' <summary>escape: %XX below 256, %uXXXX above, letters, digits and @*_+-./ as they are.</summary>
    Private Function JScriptEscape(ByVal strText As String) As String
        Dim sbEscaped As New StringBuilder(strText.Length)
        For Each chrValue As Char In strText
            Dim intCode As Integer = AscW(chrValue)
            If (chrValue >= "a"c AndAlso chrValue <= "z"c) OrElse (chrValue >= "A"c AndAlso chrValue <= "Z"c) OrElse
               (chrValue >= "0"c AndAlso chrValue <= "9"c) OrElse ESCAPE_UNESCAPED.IndexOf(chrValue) >= 0 Then
                sbEscaped.Append(chrValue)
            ElseIf intCode < 256 Then
                sbEscaped.Append("%"c).Append(intCode.ToString("X2", CultureInfo.InvariantCulture))
            Else
                sbEscaped.Append("%u").Append(intCode.ToString("X4", CultureInfo.InvariantCulture))
            End If
        Next
        Return sbEscaped.ToString()
    End Function

    ''' <summary>unescape: %uXXXX and %XX back to their characters; anything else as it is.</summary>
    Private Function JScriptUnescape(ByVal strText As String) As String
        Dim sbText As New StringBuilder(strText.Length)
        Dim intIndex As Integer = 0
        Dim intCode As Integer
        While intIndex < strText.Length
            If strText(intIndex) = "%"c AndAlso intIndex + 6 <= strText.Length AndAlso strText(intIndex + 1) = "u"c AndAlso
               Integer.TryParse(strText.Substring(intIndex + 2, 4), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, intCode) Then
                sbText.Append(ChrW(intCode))
                intIndex += 6
            ElseIf strText(intIndex) = "%"c AndAlso intIndex + 3 <= strText.Length AndAlso
                   Integer.TryParse(strText.Substring(intIndex + 1, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, intCode) Then
                sbText.Append(ChrW(intCode))
                intIndex += 3
            Else
                sbText.Append(strText(intIndex))
                intIndex += 1
            End If
        End While
        Return sbText.ToString()
    End Function

End Module
