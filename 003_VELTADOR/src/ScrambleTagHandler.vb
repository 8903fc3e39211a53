Imports System.Linq
Imports System.Text
Imports VELTADOR.Storage
Imports ITS.Extensions
Imports ITS.Text
Imports ITS.TagParsing

''' <summary>
''' Scrambles all visible characters in BODY tag of an XML document so they cannot be viewed by a person not administering a test.
''' </summary>
''' <remarks>
''' This class exists in a COM object to prevent the file from being viewed when displaying a web page by SecuredView property
''' of the web form.
''' </remarks>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class ScrambleTagHandler
  Implements ITagHandler

  ''' <summary>The scrambled html stream</summary>
  Private msbScrambledHtml As StringBuilder = Nothing

  Private mobjParser As TagParser = Nothing

  ''' <summary>
  ''' The scrambler adds characters to the stream to characters that do not exist in the original stream. This could have the effect of
  ''' confusing the parsing process. Within script and style tags, therefore, the scrambler actually does not scramble the characters
  ''' within. The scrambler does, however, handle comments within script and style areas.  With each new start tag that is not INPUT or
  ''' IMG tag, a check is made for the SCRIPT or STYLE tag that indicates that characters should NOT be scrambled - the text between those
  ''' tags does not occur.  This is turned off (set False) by the closing SCRIPT or STYLE tag.
  ''' </summary>
  Private mblnInNonScrambleTag As Boolean = False

  ''' <summary>
  ''' The variable will be set by Equation tag handler to 'true' when in MathML notations on the page
  ''' </summary>
  Public InMathMLEquation As Boolean = False

  ''' <summary>
  ''' The variable will be set by Equation tag handler to 'true' when LaTeX markups are present
  ''' </summary>
  Public InLatexEquation As Boolean = False

  ''' <summary>
  ''' Reference to the tag parser that calls this handler.
  ''' </summary>
  Public WriteOnly Property TagParserReference As TagParser Implements ITagHandler.TagParserReference
    Set(ByVal value As TagParser)
      Me.mobjParser = value
    End Set
  End Property

  ''' <summary>
  ''' Get the scrambled HTML string.
  ''' </summary>
  ''' <value>Scrambled html text</value>
  ''' <returns>Scrambled html text</returns>
  ''' <remarks>Exposed as a public read only property for declared type of COM compliant class.</remarks>
  Public ReadOnly Property ScrambledHtml() As String
    Get
      ' Before BeginDocument has run there is no buffer, so an empty string is returned.
      If msbScrambledHtml IsNot Nothing Then
        Return Me.msbScrambledHtml.ToString()
      Else
        Return String.Empty
      End If
    End Get
  End Property

  ''' <summary>
  ''' Initializes variables in the class
  ''' </summary>
  Public Sub BeginDocument() Implements ITagHandler.BeginDocument
    ' Must run before BeginTag, Characters or EndTag, which append to this buffer without checking
    ' it. Each call discards earlier output.
    Me.msbScrambledHtml = New StringBuilder()
  End Sub

  ''' <summary>
  ''' Check to see if the start tag should cause blocking the scrambling of the text rather then simply pass the start tag to output stream.
  ''' </summary>
  ''' <param name="strTagname">Name of the tag</param>
  ''' <param name="strHTML">Full HTML of the tag and attributes</param>
  Public Sub BeginTag(ByVal strTagname As String, ByVal strHTML As String) Implements ITagHandler.BeginTag
    ' Tag names are matched case-insensitively, and the tag markup itself is always passed through
    ' unchanged.
    Select Case strTagname.ToUpperInvariant()
      Case "SCRIPT", "STYLE"
        Me.mblnInNonScrambleTag = True
    End Select
    Me.msbScrambledHtml.Append(strHTML)
  End Sub

  ''' <summary>
  ''' Pass characters directly through that are found within script or style tags. Scramble other characters by swapping out a randomly picked
  ''' character from a selected range of characters for the character being scrambled. The character must come from the same group
  ''' such as digits, uppercase letters, lower case letters, accented characters etc
  ''' </summary>
  ''' <param name="strCharacters">String of characters to be processed appended to the output stream </param>
  Public Sub Characters(ByVal strCharacters As String) Implements ITagHandler.Characters
    If Not (Me.mblnInNonScrambleTag) Then
      Dim commentTag As String = String.Empty
      Dim siStart As Integer = 0

      Dim crypRnd As New CryptoRandom()
      ' Reset on every call, so a LaTeX command name is not tracked across two Characters calls.
      Dim InLatexPart As Boolean = False

      While (siStart < strCharacters.Length)

        Dim cch As Char = strCharacters(siStart)
        Select Case cch
          Case "<"c
            'Bypass comments when scrambling characters
            If (siStart + 3 < strCharacters.Length) AndAlso (strCharacters.Substring(siStart, 4).Equals("<!--", StringComparison.Ordinal)) Then
              msbScrambledHtml.Append("<!--")
              siStart += 4
              ' In order to prevent accidentally expanding a comment into the tag buffer that ends with "--" but does not end with "-->"
              ' As a result, the passed through comment must include < ! - - >). We do not want to look arbitrarily far into the buffer
              ' for the tail of the comment because that means we will be searching for the end of the comment when in fact we are not
              ' actually in a comment.  If any text beyond the length of the comment (4) is a valid starting sequence, the string
              ' will be evaluated before going on the find the end of the comment.
              Dim siComStart As Integer = siStart
              Dim siEnd As Integer = strCharacters.IndexOf("-->", siComStart, StringComparison.Ordinal)
              If (siEnd > siComStart) Then
                'The entire comment is in the buffer - the tail was found
                msbScrambledHtml.Append(strCharacters.Substring(siComStart, siEnd - siComStart))
                ' siStart is left on the '>' of "-->", and the increment at the bottom steps past
                ' it. For "<!--ab-->" at 0 the body starts at 4 and siEnd is 6, so "ab" is copied
                ' and siStart becomes 8.
                siStart = siEnd + 2 '<< the end of this loop increments by one, so no need to increment here
              End If
              msbScrambledHtml.Append("-->")
            Else
              'Just a normal block of characters, so scramble in the loop.
              msbScrambledHtml.Append(cch)
            End If
          Case " "c
            If Not InLatexPart Then InLatexPart = False
            msbScrambledHtml.Append(cch)
          Case "+"c
            If Not InLatexPart Then InLatexPart = False
            ' Each of +, - and = is always replaced by one of the other two, never by itself, so
            ' equations read differently.
            If Equals(crypRnd.Next(2), 0) Then
              msbScrambledHtml.Append("-")
            Else
              msbScrambledHtml.Append("=")
            End If
          Case "-"c
            If Not InLatexPart Then InLatexPart = False
            If Equals(crypRnd.Next(2), 0) Then
              msbScrambledHtml.Append("+")
            Else
              msbScrambledHtml.Append("=")
            End If
          Case "="c
            If Not InLatexPart Then InLatexPart = False
            If Equals(crypRnd.Next(2), 0) Then
              msbScrambledHtml.Append("+")
            Else
              msbScrambledHtml.Append("-")
            End If
          Case "\"c
            ' A backslash opens a LaTeX command name only when the equation handler set
            ' InLatexEquation. The letters that follow are copied unchanged until a digit or an
            ' opening bracket ends it. For "\frac{12}" the name "frac" survives and the digits are
            ' scrambled.
            If InLatexEquation Then InLatexPart = True
            msbScrambledHtml.Append(cch)
          Case "("c, "["c, "{"c
            If InLatexPart Then InLatexPart = False
            msbScrambledHtml.Append(cch)
          Case ")"c, "]"c, "}"c, "^"c
            msbScrambledHtml.Append(cch)
          Case "&"c
            If Not InLatexEquation Then
              ' Any later ';' in the string closes the run, so text between a bare '&' and the
              ' next ';' is copied unscrambled.
              Dim siEnd As Integer = strCharacters.IndexOf(";", siStart, StringComparison.Ordinal)
              If (siEnd >= siStart) Then
                msbScrambledHtml.Append("&")
                Dim strCharacterCode As String = strCharacters.Substring(siStart + 1, siEnd - siStart - 1)
                ' Outside MathML a numeric reference is re-emitted in hex with its code raised by
                ' 2, so "&#65;" and "&#x41;" both become "&#x43;". Named references are copied
                ' unchanged. A non-numeric body after '#' makes Convert.ToInt32 throw
                ' FormatException.
                If Not InMathMLEquation AndAlso strCharacterCode.StartsWith("#", StringComparison.Ordinal) Then
                  msbScrambledHtml.Append("#x")
                  Dim iCharacterCode As Integer = 0
                  If strCharacterCode.StartsWith("#x", StringComparison.Ordinal) Then
                    iCharacterCode = Convert.ToInt32(strCharacterCode.Substring(2), 16)
                  Else
                    iCharacterCode = Convert.ToInt32(strCharacterCode.Substring(1), 10)
                  End If

                  msbScrambledHtml.Append((iCharacterCode + 2).ToString("X"))
                Else
                  msbScrambledHtml.Append(strCharacterCode)
                End If
                msbScrambledHtml.Append(";")
                ' Leaves siStart on the ';' so the loop increment moves past it.
                siStart = siEnd
              Else
                msbScrambledHtml.Append("&")
              End If
            Else
              msbScrambledHtml.Append("&")
            End If
          ' Characters from &H3B1 up are also above &HFF, but Select Case takes the first matching
          ' case, so they are handled here and not by the shift-by-2 case.
          Case "0"c To "9"c, "A"c To "Z"c, "a"c To "z"c, ChrW(&HC7) To ChrW(&HBA), ChrW(&H3B1) To ChrW(&H2229) 'Add more character ranges if needed
            'If the character is a digit (0 to 9), an uppercase letter (A to Z), or a lower case letter (a to z), or accented characters c7-ba, or Greek letters and math symbols 3b1-2229
            Dim cValue As Integer = Convert.ToInt32(cch)
            Dim cBase As Integer = 48
            Dim iScrambledValue As Integer = 0

            ' A digit ends a LaTeX command name.
            If cValue < 65 AndAlso InLatexPart Then InLatexPart = False

            If Not InLatexPart Then
              'Add more character ranges if needed
              'compute a string from the range of characters starting with char(48) that there cValue fits into
              If (cValue < 65) Then
                'Within 9 digits
                cBase = 48
                iScrambledValue = crypRnd.Next(0, 9)
              ElseIf (cValue < 97) Then
                'Up to 25 uppercase letters A to Z
                cBase = 65
                iScrambledValue = crypRnd.Next(0, 25)
              ElseIf (cValue < 128) Then
                'Up to 25 lowercase letters a to z
                cBase = 97
                iScrambledValue = crypRnd.Next(0, 25)
              ElseIf (cValue < 168) Then
                'words with accents C7-BA
                cBase = &H80
                iScrambledValue = crypRnd.Next(0, 49)
              Else
                'letters and math
                cBase = &HE0
                iScrambledValue = crypRnd.Next(0, 15)
              End If

              'normalized character value
              cValue -= cBase
              ' Shifting draws at or above the original's offset up by one keeps the original
              ' character out of the result. For '5' (offset 5) a draw of 5 becomes 6, while a
              ' draw of 4 stays 4.
              If (iScrambledValue >= cValue) Then
                iScrambledValue += 1
              End If

              msbScrambledHtml.Append(Convert.ToChar(iScrambledValue + cBase))
            Else
              msbScrambledHtml.Append(cch)
            End If

          Case Is > Convert.ToChar(&HFF)
            'All other characters above 256 are shifted by 2 (could place a range of characters here - but that's a lot of work)
            Dim cValue As Integer = Convert.ToInt32(cch)
            ' The bound keeps the result inside the 16-bit range: U+4E00 becomes U+4E02, while
            ' U+FFFE and U+FFFF move down to U+FFFC and U+FFFD.
            If (cValue <= &HFFFD) Then
              cValue += 2
            Else
              cValue -= 2
            End If
            msbScrambledHtml.Append(Convert.ToChar(cValue))
          ' Remaining characters up to U+00FF, such as punctuation, are copied unchanged.
          Case Else
            'just append the original punctuation char
            msbScrambledHtml.Append(cch)
        End Select
        siStart += 1
      End While
    Else
      'In a script or style tag,so just emit the character string
      msbScrambledHtml.Append(strCharacters)
    End If
  End Sub

  Public Sub EndDocument() Implements ITagHandler.EndDocument

  End Sub

  ''' <summary>
  ''' Check to see if the end tag should reset the block that prevents the scrambling of the text.
  ''' </summary>
  ''' <param name="strTagname">End tag name</param>
  ''' <param name="strHTML">Full HTML of the tag</param>
  Public Sub EndTag(ByVal strTagname As String, ByVal strHTML As String) Implements ITagHandler.EndTag
    Select Case strTagname.ToUpperInvariant()
      ' Only names carrying a leading slash match. The flag is cleared before the closing tag is
      ' appended, and that tag is copied unchanged.
      Case "/SCRIPT", "/STYLE"
        Me.mblnInNonScrambleTag = False
    End Select

    Me.msbScrambledHtml.Append(strHTML)
  End Sub
End Class
