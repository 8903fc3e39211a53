' Watches a student's last five responses and flags three kinds of suspect answering: the same
' letter every time with mostly wrong answers, many wrong answers given quickly, or any five
' answers given quickly. Detect is the only entry point. It records the response into three
' parallel arrays, filling them in order until five are held and then shifting out the oldest.
' Once the window is full, it runs the rule the caller chose using the private summary properties.
' A match is reported by throwing an exception whose message describes it. The arrays persist on
' the instance, so one tracker must see a session's responses in order.
Imports System.Globalization

Imports VELTADOR.Models


Namespace Renvivik
Public Class IrregularityTracker
    ''' <summary>
    ''' Sets the size of all three arrays and the number of responses each rule looks at.
    ''' </summary>
    Private Const HistoryLength As Integer = 5
    Private Const MaxCorrectAnswers As Integer = 2
    ''' <summary>
    ''' Answer times are summed and compared with this value times 1000, so they are treated as
    ''' milliseconds.
    ''' </summary>
    Private Const TimeThreshold As Integer = 15 ' 15 seconds
    Private Const MaxReasonLength As Integer = 200

    ''' <summary>
    ''' Counts filled slots. It rises only while the window is filling and stays at five afterwards.
    ''' </summary>
    Public Property AnswerListLength As Integer
    ''' <summary>
    ''' Slot 0 holds the oldest response and the highest slot the newest, once shifting has begun.
    ''' </summary>
    Public Property AnswerLetter() As Char() = New Char(HistoryLength - 1) {}
    Public Property TimeToAnswer() As Integer() = New Integer(HistoryLength - 1) {}
    Public Property IsCorrect() As Boolean() = New Boolean(HistoryLength - 1) {}

    ''' <summary>
    ''' Returns the number of times the most recent letter choice is repeated
    ''' </summary>
    Private ReadOnly Property SameAnswerLetterCount() As Integer
        Get
            ' Get the number of times the last letter is repeated
            Dim currentLetter As Char = Nothing
            ' Returns the length of the final run of equal letters. For example, A,A,B,B,B gives 3
            ' and A,A,A,A,A gives 5. The starting letter is the default character, so the first
            ' slot always starts a new run unless it also holds that character.
            Dim repeatCount As Integer = 0
            For i As Integer = 0 To HistoryLength - 1
                If AnswerLetter(i) <> currentLetter Then
                    ' If the current letter does not match, start counting a new letter
                    currentLetter = AnswerLetter(i)
                    repeatCount = 1
                Else
                    repeatCount += 1
                End If
            Next
            Return repeatCount
        End Get
    End Property

    Private ReadOnly Property AnswerPattern() As String
        Get
            ' Nine characters hold five letters at even positions with hyphens between them, for
            ' example "A-A-A-A-A".
            Dim pattern() As Char = New Char(2 * HistoryLength - 2) {}

            For i As Integer = 0 To HistoryLength - 1
                pattern(2 * i) = AnswerLetter(i)
                If i < (HistoryLength - 1) Then
                    pattern(2 * i + 1) = "-"c
                End If
            Next

            Return New String(pattern)
        End Get
    End Property

    Private ReadOnly Property IncorrectAnswerCount() As Integer
        Get
            ' Unfilled slots default to False and would count as wrong, but this is only read once
            ' all five slots are filled.
            Dim incorrectCount As Integer = 0
            For i As Integer = 0 To HistoryLength - 1
                If Not IsCorrect(i) Then
                    incorrectCount += 1
                End If
            Next
            Return incorrectCount
        End Get
    End Property
    Private ReadOnly Property CumulativeAnswerTime() As Integer
        Get
            Dim cumulativeTime As Integer = 0
            For i As Integer = 0 To HistoryLength - 1
                cumulativeTime += TimeToAnswer(i)
            Next

            Return cumulativeTime
        End Get
    End Property


    ''' <summary>
    ''' The response is stored before any rule runs. If an exception is thrown, the offending
    ''' response is already in the window and stays there for later calls.
    ''' </summary>
    Public Sub Detect(session As ISession, behaviorOption As IrregularityDetectionOption, answerChoice As Char, answeredCorrectly As Boolean, answerTime As Integer?)
        session.RecordSessionEvent("DetectIrregularity", "Checking for " + behaviorOption.ToString())

        ' Under the two other rules, a response with no letter is not recorded at all. Under the
        ' same-letter rule, it is stored as the default character.
        If (behaviorOption = IrregularityDetectionOption.DetectSameLetterPattern OrElse answerChoice <> Nothing) Then

            ' Add the answer information from the most recent response
            If (Not answerTime.HasValue OrElse answerTime.Value <= 0) Then
                ' TimetoAnswer comes from the client.
                Return
            End If
            ' Filling phase: the response goes into the next free slot. Example: with three
            ' stored, it lands in slot 3 and the count becomes 4.
            If (AnswerListLength < HistoryLength) Then
                session.RecordSessionEvent("DetectIrregularity", ("History length = " + AnswerListLength.ToString()))
                AnswerLetter(AnswerListLength) = answerChoice
                TimeToAnswer(AnswerListLength) = answerTime.Value
                IsCorrect(AnswerListLength) = answeredCorrectly
                AnswerListLength += 1
            Else
                session.RecordSessionEvent("DetectIrregularity", ("History length = " + AnswerListLength.ToString() + ", adding response to end"))
                ' Shift answers and prepare the last one for the most recent response
                For i As Integer = 0 To HistoryLength - 2
                    AnswerLetter(i) = AnswerLetter(i + 1)
                    TimeToAnswer(i) = TimeToAnswer(i + 1)
                    IsCorrect(i) = IsCorrect(i + 1)
                Next

                AnswerLetter(HistoryLength - 1) = answerChoice
                TimeToAnswer(HistoryLength - 1) = answerTime.Value
                IsCorrect(HistoryLength - 1) = answeredCorrectly
            End If


            ' Do irregularity detection on the answer information
            If (AnswerListLength >= HistoryLength) Then
                Dim incorrectCount As Integer
                Dim cumulativeTime As Integer
                Select Case (behaviorOption)
                    Case IrregularityDetectionOption.DetectSameLetterPattern
                        incorrectCount = IncorrectAnswerCount
                        cumulativeTime = CumulativeAnswerTime
                        session.RecordSessionEvent("DetectIrregularity", "Detect same letter pattern for incorrect count " & incorrectCount.ToString() & ", answer time " & cumulativeTime.ToString() & ", same letter count " & SameAnswerLetterCount.ToString())

                        ' All five letters must match, at least three answers must be wrong, and
                        ' the total time must be under 15000. Example: five A answers, three
                        ' wrong, totalling 12000, throw with the pattern "A-A-A-A-A" and "12.00
                        ' seconds".
                        If (SameAnswerLetterCount = HistoryLength AndAlso incorrectCount >= 3 AndAlso cumulativeTime < TimeThreshold * 1000) Then
                            Throw New Exception(String.Format(CultureInfo.InvariantCulture, "For the {0} most recent item(s), there were {1} incorrect answer(s) with the pattern ""{2}"", all within {3:F2} seconds.", HistoryLength, incorrectCount, AnswerPattern, CSng(cumulativeTime / 1000)))
                        End If

                        Exit Select

                    Case IrregularityDetectionOption.DetectRapidWrongAnswers
                        incorrectCount = IncorrectAnswerCount
                        cumulativeTime = CumulativeAnswerTime
                        session.RecordSessionEvent("DetectIrregularity", "Detect rapid wrong answers for incorrect count " & incorrectCount.ToString() & ", answer time " & cumulativeTime.ToString() & ", same letter count " & SameAnswerLetterCount.ToString())

                        ' The letters are ignored here. Three or more wrong answers within a total
                        ' under 15000 are enough.
                        If (incorrectCount >= 3 AndAlso cumulativeTime < TimeThreshold * 1000) Then
                            Throw New Exception(String.Format(CultureInfo.InvariantCulture, "For the {0} most recent item(s), there were {1} incorrect answer(s), all within {2:F2} seconds.", HistoryLength, incorrectCount, CSng(cumulativeTime / 1000)))
                        End If
                        Exit Select

                    Case IrregularityDetectionOption.DetectRapidAnswers
                        cumulativeTime = CumulativeAnswerTime
                        session.RecordSessionEvent("DetectIrregularity", "Detect rapid answers for answer time " & cumulativeTime.ToString())

                        ' Correctness is ignored. Five answers of 2000 each (total 10000) throw,
                        ' while five of 3000 (total 15000) do not, because the comparison is
                        ' strict.
                        If (cumulativeTime < TimeThreshold * 1000) Then
                            Throw New Exception(String.Format(CultureInfo.InvariantCulture, "The {0} most recent item(s) were answered within {1:F2} seconds.", HistoryLength, CSng(cumulativeTime / 1000)))
                        End If

                        Exit Select
                End Select
            End If
        End If
    End Sub

End Class
End Namespace
