' Scores a comma-separated list of responses against semicolon-separated answer expressions, each
' paired with a semicolon-separated weight. ScoreAnswer walks the expressions in order and picks a
' scorer for each. Expressions containing NOTIN go to count_notin, those containing ONLY go to
' eval_exp plus count_only, and the rest go to the recursive eval_exp. It then sums weight times
' outcome. MaxScore and CountAnswers read the same lazily split expression and weight arrays, so
' AnswerExpressions and Weights must be set before the first call to any of them. Exceptions are
' swallowed throughout, and the affected method returns 0, False or the sum gathered so far.
Imports BRIDATOR.Utilities.EnumerationExtensions
Imports BRIDATOR.Utilities.Extensions

Public Class ExpressionScoring

    ''' <summary>
    ''' Raw semicolon-separated expressions such as "A AND B;C". They are read only through
    ''' AnswerExpressionArray.
    ''' </summary>
    Private mstrAnswerExpressions As String
    Private mstrWeights As String
    ''' <summary>
    ''' Comma-separated response tokens. ScoreAnswer wraps them in commas before matching.
    ''' </summary>
    Private mstrResponses As String

    ''' <summary>
    ''' Cache for the split expressions. It stays Nothing until first read and is never reset, so
    ''' later changes to AnswerExpressions are not seen once it is filled.
    ''' </summary>
    Private mstrAnswerExpressionArray As String() = Nothing
    Private ReadOnly Property AnswerExpressionArray() As String()
        Get
            If mstrAnswerExpressionArray Is Nothing Then
                ' Empty segments from doubled or trailing semicolons are dropped, so "A;;B;" gives
                ' two expressions.
                mstrAnswerExpressionArray = mstrAnswerExpressions.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            End If
            Return mstrAnswerExpressionArray
        End Get
    End Property

    Private mstrWeightArray As String() = Nothing
    ''' <summary>
    ''' Pads the weight list to one entry per expression by repeating the last given weight. For
    ''' example, weights "2;3" with three expressions gives 2, 3, 3. Surplus weights are kept but
    ''' never indexed. Like the expression array, the result is cached on first read.
    ''' </summary>
    Private ReadOnly Property WeightArray() As String()
        Get
            Dim intqCount As Integer
            Dim iCount As Integer

            If mstrWeightArray Is Nothing Then

                intqCount = Me.AnswerExpressionArray.Length
                mstrWeightArray = mstrWeights.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

                iCount = mstrWeightArray.Length
                ' No weights at all means every expression weighs 1.
                If iCount = 0 Then
                    mstrWeightArray = {"1"}
                    iCount = 1
                End If
                If iCount < intqCount Then
                    ' Grows the array and copies each previous slot forward, which carries the
                    ' last real weight into every new slot.
                    ReDim Preserve mstrWeightArray(intqCount - 1)
                    For iOrdinal = iCount To intqCount - 1
                        mstrWeightArray(iOrdinal) = mstrWeightArray(iOrdinal - 1)
                    Next
                End If
            End If

            Return mstrWeightArray
        End Get
    End Property

    Public Property AnswerExpressions() As String
        Get
            AnswerExpressions = mstrAnswerExpressions
        End Get
        Set(value As String)
            mstrAnswerExpressions = value
        End Set
    End Property
    Public Property Weights() As String
        Get
            Weights = mstrWeights
        End Get
        Set(value As String)
            mstrWeights = value
        End Set
    End Property

    Public Property Responses() As String
        Get
            Responses = mstrResponses
        End Get
        Set(value As String)
            mstrResponses = value
        End Set
    End Property

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets all three inputs at once, the same as setting the properties before scoring.
    ''' </summary>
    Public Sub New(answerExpressionList As String, weightList As String, answerList As String)
        AnswerExpressions = answerExpressionList
        Weights = weightList
        Responses = answerList
    End Sub


    ''' <summary>
    ''' Sums weight times outcome over every expression and clamps a negative total to 0, matching
    ''' MinScore. A plain expression adds its weight when true. An ONLY expression adds its weight
    ''' when both its required part and its allowed-list test pass. A NOTIN expression adds its
    ''' weight times the number of responses outside its list.
    ''' </summary>
    Public Function ScoreAnswer() As Decimal
        Try
            Dim iCount As Integer
            Dim iAnswerOrdinal As Integer
            Dim sAnsExpression As String = String.Empty
            Dim sngWeight As Decimal
            Dim sUserAns As String = String.Empty
            Dim sngAnswerScore As Decimal = 0
            Dim sngAnsScore As Decimal = 0
            ' Responses must be set, because a Nothing value throws here and the method returns 0.
            Dim intqAnswers As Integer = Responses.Split(",".ToCharArray()).Length

            ' Wrapping in commas lets eval_exp test a token X as the substring ",X,", so "A"
            ' cannot match inside "AB". Responses "A,B" become ",A,B,".
            sUserAns = "," & Responses & ","

            iCount = AnswerExpressionArray.Length
            If iCount > 0 Then

                For iAnswerOrdinal = 0 To iCount - 1

                    ' Val reads the leading number of the weight text, and text not starting with
                    ' a number gives 0.
                    sngWeight = Val(WeightArray(iAnswerOrdinal))
                    sAnsExpression = AnswerExpressionArray(iAnswerOrdinal)
                    ' The keyword tests ignore case and run in this order, so an expression
                    ' holding both NOTIN and ONLY is scored as NOTIN.
                    If sAnsExpression.IndexOf("NOTIN", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        sngAnsScore = count_notin(sUserAns, sAnsExpression) * sngWeight
                    ElseIf sAnsExpression.IndexOf("ONLY", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ' The required part ends one character before "AND ONLY", dropping the
                        ' separating space, so "A AND ONLY(A,B)" splits into "A" and "AND
                        ' ONLY(A,B)". This keyword search is case-sensitive. If it finds nothing,
                        ' the negative length throws and the method returns 0.
                        Dim sAnsTrueExp = sAnsExpression.Substring(0, sAnsExpression.IndexOf("AND ONLY", StringComparison.Ordinal) - 1)
                        Dim sAnsOnlyExp = sAnsExpression.Substring(sAnsExpression.IndexOf("AND ONLY", StringComparison.Ordinal))
                        If eval_exp(sUserAns, sAnsTrueExp) Then
                            sngAnsScore = 1 * sngWeight
                            ' The allowed-list test matters only after the required part passes,
                            ' and its failure zeroes the weight rather than subtracting it.
                            If Not count_only(sUserAns, sAnsOnlyExp) Then
                                sngAnsScore = 0
                            End If
                        Else
                            sngAnsScore = 0
                        End If
                    Else
                        If eval_exp(sUserAns, sAnsExpression) Then
                            sngAnsScore = 1 * sngWeight
                        Else
                            sngAnsScore = 0
                        End If
                    End If

                    sngAnswerScore += sngAnsScore

                Next

            End If

            If sngAnswerScore > 0 Then
                Return sngAnswerScore
            Else
                Return 0
            End If

        Catch ex As Exception
        End Try

        ' Reached only after a caught exception, and any partial sum is discarded.
        Return 0

    End Function

    ''' <summary>
    ''' Scores one expression by the same rules as the loop body of ScoreAnswer, with the caller
    ''' supplying the responses and the weight. sUserAns must already be comma-wrapped, because
    ''' eval_exp matches tokens as ",X,". Because eval_exp takes ByRef arguments, the caller's
    ''' strings can come back upper-cased and trimmed. A negative NOTIN result is returned
    ''' unclamped.
    ''' </summary>
    Public Function Score_Expression(ByRef sUserAns As String, ByRef sAnsExpression As String, ByRef sngWeight As Decimal) As Decimal

        Try

            If sAnsExpression.IndexOf("NOTIN", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return count_notin(sUserAns, sAnsExpression) * sngWeight
            ElseIf sAnsExpression.IndexOf("ONLY", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim sAnsTrueExp = sAnsExpression.Substring(0, sAnsExpression.IndexOf("AND ONLY", StringComparison.Ordinal) - 1)
                Dim sAnsOnlyExp = sAnsExpression.Substring(sAnsExpression.IndexOf("AND ONLY", StringComparison.Ordinal))
                If eval_exp(sUserAns, sAnsTrueExp) AndAlso count_only(sUserAns, sAnsOnlyExp) Then
                    Return 1 * sngWeight
                Else
                    Return 0
                End If
            Else
                If eval_exp(sUserAns, sAnsExpression) Then
                    Return 1 * sngWeight
                Else
                    Return 0
                End If
            End If

        Catch ex As Exception
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Adds the positive weights of every expression that lacks NOTIN. Zero and negative weights
    ''' and NOTIN expressions add nothing. An exception returns the sum reached so far.
    ''' </summary>
    Public Function MaxScore() As Decimal

        Dim sngAnswerScore As Decimal = 0

        Try

            Dim iOrdinal As Integer
            Dim iCount As Integer
            Dim sAnsExpression As String = String.Empty
            Dim sngWeight As Decimal

            iCount = AnswerExpressionArray.Length
            If iCount > 0 Then

                For iOrdinal = 0 To iCount - 1

                    If AnswerExpressionArray(iOrdinal).IndexOf("NOTIN", StringComparison.OrdinalIgnoreCase) = -1 Then
                        sngWeight = Val(WeightArray(iOrdinal))
                        If sngWeight > 0 Then
                            sngAnswerScore += sngWeight
                        End If
                    End If

                Next

            End If

        Catch ex As Exception
        End Try

        Return sngAnswerScore

    End Function

    ''' <summary>
    ''' Always 0, in line with ScoreAnswer never returning a negative total.
    ''' </summary>
    Public Function MinScore() As Decimal
        Return 0
    End Function

    ''' <summary>
    ''' Counts distinct answer tokens across all expressions. sFoundtags is shared by every
    ''' CountAnswersInExpression call, so "A AND B;A OR C" counts A once and gives 3.
    ''' </summary>
    Public Function CountAnswers() As Integer

        Dim sFoundtags As String
        Dim iCount As Integer
        Dim iOrdinal As Integer
        Dim sAnsExpression As String
        Dim intqAnswers As Integer = 0

        Try

            sFoundtags = String.Empty

            iCount = AnswerExpressionArray.Length
            If iCount > 0 Then

                For iOrdinal = 0 To iCount - 1
                    intqAnswers += CountAnswersInExpression(sFoundtags, AnswerExpressionArray(iOrdinal))
                Next

            End If

        Catch ex As Exception
        End Try

        Return intqAnswers

    End Function

    ''' <summary>
    ''' Returns True when every response token appears in the list after ONLY. It does not require
    ''' any listed token to be present, so an empty response list passes. Comparison is exact on
    ''' upper-cased, trimmed text.
    ''' </summary>
    Private Function count_only(ByRef ua As String, ByRef ae As String) As Boolean
        Dim intPosition As Integer
        Dim sAnsExpression As String
        Dim sResponses As String
        Dim sTempToken As String = String.Empty
        Dim colTokens As New Collection
        Dim colResponses As New Collection
        Dim strTempString As String

        intPosition = ae.IndexOf("ONLY", StringComparison.OrdinalIgnoreCase)
        ' Skips the keyword and the one character after it, then upper-cases the rest, so "AND
        ' ONLY(A,b)" leaves "A,B)".
        sAnsExpression = ae.Substring(intPosition + 5).Trim.ToUpperInvariant()

        ' All parentheses are deleted, closing ones first, so nesting has no effect on the list.
        Do While sAnsExpression.IndexOf(")", StringComparison.Ordinal) >= 0
            strTempString = sAnsExpression.Substring(0, sAnsExpression.IndexOf(")", StringComparison.Ordinal))
            strTempString &= sAnsExpression.Substring(sAnsExpression.IndexOf(")", StringComparison.Ordinal) + 1)
            sAnsExpression = strTempString
        Loop

        Do While sAnsExpression.IndexOf("(", StringComparison.Ordinal) >= 0
            strTempString = sAnsExpression.Substring(0, sAnsExpression.IndexOf("(", StringComparison.Ordinal))
            strTempString &= sAnsExpression.Substring(sAnsExpression.IndexOf("(", StringComparison.Ordinal) + 1)
            sAnsExpression = strTempString
        Loop

        Do While sAnsExpression.Length > 0
            ' Splits on commas into trimmed tokens, so "A, B" yields A and B.
            intPosition = sAnsExpression.IndexOf(",", 1, StringComparison.Ordinal)
            If intPosition > 0 Then
                If sAnsExpression.Substring(0, intPosition).Trim().Length > 0 Then
                    colTokens.Add(sAnsExpression.Substring(0, intPosition).Trim())
                    sAnsExpression = sAnsExpression.Substring(intPosition + 1).Trim()
                End If
            Else
                If intPosition <= 0 And sAnsExpression.Trim().Length > 0 Then
                    colTokens.Add(sAnsExpression.Trim())
                    sAnsExpression = String.Empty
                Else
                    sAnsExpression = String.Empty
                End If
            End If
        Loop

        sResponses = ua.ToUpperInvariant()

        ' ua must hold at least one character. The leading comma of the wrapped form is removed,
        ' and empty pieces between commas are skipped below.
        If sResponses.Substring(0, 1).Equals(",", StringComparison.Ordinal) Then
            sResponses = sResponses.Substring(1)
        End If
        Do Until sResponses.Length = 0
            intPosition = sResponses.IndexOf(",", StringComparison.Ordinal)
            If intPosition >= 0 Then
                sTempToken = sResponses.Substring(0, intPosition).Trim()
                If Not String.IsNullOrEmpty(sTempToken) Then
                    colResponses.Add(sTempToken)
                End If
                sResponses = sResponses.Substring(intPosition + 1).Trim()
            Else
                If intPosition < 0 And sResponses.Trim().Length > 0 Then
                    colResponses.Add(sResponses.Trim())
                    sResponses = String.Empty
                Else
                    sResponses = String.Empty
                End If
            End If
        Loop

        ' Collection indexes start at 1. The method returns False at the first response that
        ' matches no allowed token.
        For intPosition = 1 To colResponses.Count
            sTempToken = colResponses(intPosition).ToString()
            Dim blnFoundToken As Boolean = False
            For tokenPosition As Integer = 1 To colTokens.Count
                If sTempToken.Equals(colTokens(tokenPosition).ToString(), StringComparison.Ordinal) Then
                    blnFoundToken = True
                End If
            Next
            If Not blnFoundToken Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Counts responses missing from the list after NOTIN. The list is the text after the keyword
    ''' and one more character, with its last character replaced by a comma. So "X NOTIN(A,B)"
    ''' yields ",A,B,", and responses ",A,C," return 1, for C. Text before NOTIN is not evaluated.
    ''' </summary>
    Private Function count_notin(ByRef ua As String, ByRef ae As String) As Integer

        Dim iResult As Integer = 0
        Dim sExpression As String
        Dim iEndList As Integer
        Dim SearchAnswer As String
        Dim sUserAns As String

        iEndList = ae.IndexOf("NOTIN", StringComparison.OrdinalIgnoreCase)
        sExpression = "," & ae.Substring(iEndList + 6).Trim.ToUpperInvariant()
        sExpression = sExpression.Substring(0, sExpression.Length - 1) & ","
        sUserAns = ua.ToUpperInvariant()
        While True
            sUserAns = sUserAns.Trim()
            ' The lone comma left after the last token ends the loop.
            If sUserAns.Length <= 1 Then Exit While
            ' Searching from index 2 keeps the leading comma and at least one character in the
            ' current token, giving SearchAnswer the form ",A," for whole-token matching.
            iEndList = sUserAns.IndexOf(",", 2, StringComparison.Ordinal)
            If iEndList > 0 Then
                SearchAnswer = sUserAns.Substring(0, iEndList).Trim & ","
                ' The separating comma is kept so the next token again starts with one.
                sUserAns = sUserAns.Substring(iEndList + 0)
            Else
                SearchAnswer = sUserAns.Trim
                sUserAns = String.Empty
            End If
            If sExpression.IndexOf(SearchAnswer, StringComparison.Ordinal) = -1 Then
                iResult += 1
            End If

        End While

        Return iResult

    End Function

    ''' <summary>
    ''' Evaluates a boolean expression against the comma-wrapped responses by recursive rewriting.
    ''' The first parenthesised group is evaluated and replaced by .TRUE. or .FALSE. Otherwise the
    ''' text is split at the first OR, then AND, then BEFORE, then a leading NOT, so "A OR B AND C"
    ''' means A OR (B AND C).
    ''' </summary>
    Private Function eval_exp(ByRef ua As String, ByRef ae As String) As Boolean

        Dim blnContinue As Boolean
        Dim iDepth As Integer
        Dim iClose As Integer
        Dim iOrdinal As Integer
        Dim sFirstPart As String
        Dim sLastPart As String
        Dim blnResult As Boolean = False

        Try

            ' Both parameters are ByRef, so these upper-cased, trimmed forms also replace the
            ' caller's strings.
            ae = ae.ToUpperInvariant().Trim()
            ua = ua.ToUpperInvariant().Trim()

            blnContinue = True
            If blnContinue Then

                iOrdinal = ae.IndexOf("(", StringComparison.Ordinal)
                If iOrdinal >= 0 Then
                    sFirstPart = ae.Substring(0, iOrdinal).Trim()

                    ' Counts depth to find the parenthesis matching the first "(". If it never
                    ' closes, Substring runs past the end, the exception is caught and the result
                    ' is False.
                    iDepth = 1
                    iClose = iOrdinal
                    Do While iDepth > 0
                        iClose += 1
                        If ae.Substring(iClose, 1).Equals("(", StringComparison.Ordinal) Then
                            iDepth += 1
                        ElseIf ae.Substring(iClose, 1).Equals(")", StringComparison.Ordinal) Then
                            iDepth -= 1
                        End If
                    Loop

                    sLastPart = ae.Substring(iClose + 1).Trim()
                    If eval_exp(ua, ae.Substring(iOrdinal + 1, iClose - iOrdinal - 1)) Then
                        ' For "(A OR B) AND C", the inner "A OR B" is evaluated, then ".TRUE. AND
                        ' C" or ".FALSE. AND C" is evaluated in its place.
                        blnResult = eval_exp(ua, sFirstPart & " .TRUE. " & sLastPart)
                    Else
                        blnResult = eval_exp(ua, sFirstPart & " .FALSE. " & sLastPart)
                    End If
                    blnContinue = False

                End If

            End If

            If blnContinue Then

                iOrdinal = ae.IndexOf(" OR ", StringComparison.Ordinal)
                If iOrdinal > 0 Then
                    ' Splitting at the first OR makes OR the loosest operator. Or does not
                    ' short-circuit, so both sides are evaluated.
                    blnResult = eval_exp(ua, ae.Substring(0, iOrdinal)) Or eval_exp(ua, ae.Substring(iOrdinal + Len(" OR ")))
                    blnContinue = False
                End If

            End If

            If blnContinue Then

                iOrdinal = ae.IndexOf(" AND ", StringComparison.Ordinal)
                If iOrdinal > 0 Then
                    blnResult = eval_exp(ua, ae.Substring(0, iOrdinal)) And eval_exp(ua, ae.Substring(iOrdinal + Len(" AND ")))
                    blnContinue = False
                End If

            End If

            If blnContinue Then

                iOrdinal = ae.IndexOf(" BEFORE ", StringComparison.Ordinal)
                If iOrdinal > 0 Then

                    sFirstPart = ae.Substring(0, iOrdinal).Trim()
                    sLastPart = ae.Substring(iOrdinal + Len(" BEFORE "))

                    ' BEFORE needs both sides true and the left text to first occur earlier in the
                    ' response string than the right, so responses ",B,A," make "A BEFORE B"
                    ' false.
                    blnResult = eval_exp(ua, sFirstPart) And eval_exp(ua, sLastPart) And ua.IndexOf(sFirstPart) < ua.IndexOf(sLastPart, StringComparison.Ordinal)
                    blnContinue = False

                End If

            End If

            If blnContinue Then

                ' NOT is seen only after the operators above are split off, so "NOT A AND B" means
                ' (NOT A) AND B.
                If ae.StartsWith("NOT ", StringComparison.Ordinal) Then
                    blnResult = Not eval_exp(ua, ae.Substring("NOT ".Length))
                    blnContinue = False
                End If

            End If

            If blnContinue Then

                ' An empty expression counts as true, so "()" evaluates to true.
                If ae.Length = 0 Then
                    blnResult = True
                Else
                    If ae.IndexOf("?", StringComparison.Ordinal) >= 0 Then
                        ' A leaf containing "?" is matched with Like against the whole response
                        ' string, where each "?" stands for one character. The pattern is not
                        ' comma-bounded, so "A?" is true for ",AB," and also for ",A,".
                        blnResult = ua Like "*" & ae.Trim & "*"
                    Else
                        ' .TRUE. and .FALSE. are the placeholders written by the parenthesis step.
                        If ae = ".TRUE." Then
                            blnResult = True
                        Else
                            If ae = ".FALSE." Then
                                blnResult = False
                            Else
                                ' Whole-token test: leaf "A" becomes ",A,", which matches ",A,B,"
                                ' but not ",AB,".
                                ae = "," & ae & ","
                                blnResult = ua.Contains(ae.Trim())
                            End If
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Counts leaf tokens in one expression not yet recorded in ft, splitting in the same order as
    ''' eval_exp. ft is a space-separated record passed ByRef, so it grows across recursive calls
    ''' and across expressions.
    ''' </summary>
    Private Function CountAnswersInExpression(ByRef ft As String, ae As String) As Integer

        Dim blnContinue As Boolean
        Dim iDepth As Integer
        Dim iClose As Integer
        Dim iOrdinal As Integer
        Dim sFirstPart As String
        Dim sLastPart As String
        Dim intqCount As Integer = 0

        Try

            ' Upper-casing makes the duplicate check case-insensitive.
            ae = Trim(UCase(ae))

            blnContinue = True
            If blnContinue Then

                iOrdinal = ae.IndexOf("(", StringComparison.Ordinal)
                If iOrdinal >= 0 Then
                    sFirstPart = ae.Substring(0, iOrdinal).Trim()

                    iDepth = 1
                    iClose = iOrdinal
                    Do While iDepth > 0
                        iClose = iClose + 1
                        If ae.Substring(iClose, 1).Equals("(", StringComparison.Ordinal) Then
                            iDepth = iDepth + 1
                        ElseIf ae.Substring(iClose, 1).Equals(")", StringComparison.Ordinal) Then
                            iDepth = iDepth - 1
                        End If
                    Loop

                    sLastPart = Trim(ae.Substring(iClose + 1))

                    ' The group's contents are counted once. The rest is counted with the .PARENS.
                    ' placeholder, which adds 0, standing in for the group.
                    intqCount = CountAnswersInExpression(ft, ae.Substring(iOrdinal + 1, iClose - iOrdinal - 1)) + CountAnswersInExpression(ft, sFirstPart & " .PARENS. " & sLastPart)
                    blnContinue = False

                End If

            End If

            If blnContinue Then

                iOrdinal = ae.IndexOf(" OR ", StringComparison.Ordinal)
                If iOrdinal > 0 Then
                    intqCount = CountAnswersInExpression(ft, ae.Substring(0, iOrdinal)) + CountAnswersInExpression(ft, ae.Substring(iOrdinal + Len(" OR ")))
                    blnContinue = False
                End If

            End If

            If blnContinue Then

                iOrdinal = ae.IndexOf(" AND ", StringComparison.Ordinal)
                If iOrdinal > 0 Then
                    intqCount = CountAnswersInExpression(ft, ae.Substring(0, iOrdinal)) + CountAnswersInExpression(ft, ae.Substring(iOrdinal + Len(" AND ")))
                    blnContinue = False
                End If

            End If

            If blnContinue Then

                iOrdinal = ae.IndexOf(" BEFORE ", StringComparison.Ordinal)
                If iOrdinal > 0 Then

                    sFirstPart = ae.Substring(0, iOrdinal).Trim()
                    sLastPart = ae.Substring(iOrdinal + Len(" BEFORE ")).Trim()

                    ' BEFORE and NOT add no tokens of their own, and only their operands count.
                    intqCount = CountAnswersInExpression(ft, sFirstPart) + CountAnswersInExpression(ft, sLastPart)
                    blnContinue = False

                End If

            End If

            If blnContinue Then

                If ae.StartsWith("NOT ", StringComparison.Ordinal) Then
                    intqCount = CountAnswersInExpression(ft, ae.Substring("NOT ".Length))
                    blnContinue = False
                End If

            End If


            If blnContinue Then

                If ae.Length = 0 Then
                    intqCount = 0
                Else
                    If ae = ".PARENS." Then
                        Return 0
                    ElseIf (ft & " ").IndexOf(" " & ae.Trim() & " ", StringComparison.Ordinal) = -1 Then
                        intqCount = 1
                        ft &= " " & ae.Trim()
                    End If
                End If
                blnContinue = False

            End If

        Catch ex As Exception
        End Try

        Return intqCount

    End Function


End Class
