' Immutable result of one adaptive test, in one of two shapes chosen by constructor. One is a
' scored summary with proficiency, standard error and item counts; the other is a spoiled summary
' carrying only the spoil reason. All fields are ReadOnly and set once in a constructor, and both
' constructors refuse a test id of zero.
Namespace Renvivik
    <Serializable()> _
    Public Class AdaptiveTestSummary

#Region "Class Variables"

        Private ReadOnly _testId As Integer

        Private ReadOnly _isSpoiled As Boolean

        Private ReadOnly _proficiency As Logit

        Private ReadOnly _standardError As StandardError

        Private ReadOnly _reason As AssessmentSpoilReason

        Private ReadOnly _totalItems As Integer

        Private ReadOnly _correctItems As Integer

#End Region

#Region "New Methods"

        ''' <summary>
        ''' Scored form: IsSpoiled is False and SpoilReason is NotSpoiled. Proficiency and standard
        ''' error are stored as given, without null checks. The counts are not checked against each
        ''' other, so correctItems above totalItems is kept.
        ''' </summary>
        Public Sub New(ByVal testId As Integer, ByVal proficiency As Logit, ByVal standardError As StandardError, ByVal totalItems As Integer, ByVal correctItems As Integer)

            ' Only zero is rejected; a negative id such as -5 is stored as is.
            If testId = 0 Then
                Throw New Exception("testId Parameter " & testId.ToString & " cannot be zero")
            End If
            Me._testId = testId
            Me._isSpoiled = False
            Me._proficiency = proficiency
            Me._standardError = standardError
            Me._reason = AssessmentSpoilReason.NotSpoiled
            Me._totalItems = totalItems
            Me._correctItems = correctItems

        End Sub

        ''' <summary>
        ''' Spoiled form: Proficiency and StandardError are Nothing and both counts are zero, so
        ''' readers should test IsSpoiled before using the scores.
        ''' </summary>
        Public Sub New(ByVal testId As Integer, ByVal reason As AssessmentSpoilReason)

            If testId = 0 Then
                Throw New Exception("testId Parameter " & testId.ToString & " cannot be zero")
            End If
            Me._testId = testId
            Me._isSpoiled = True
            Me._reason = reason
            Me._proficiency = Nothing
            Me._standardError = Nothing
            Me._totalItems = 0
            Me._correctItems = 0

        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property [TestId]() As Integer
            Get
                Return Me._testId
            End Get
        End Property

        Public ReadOnly Property [IsSpoiled]() As Boolean
            Get
                Return Me._isSpoiled
            End Get
        End Property

        Public ReadOnly Property [Proficiency]() As Logit
            Get
                Return Me._proficiency
            End Get
        End Property

        Public ReadOnly Property [StandardError]() As StandardError
            Get
                Return Me._standardError
            End Get
        End Property

        Public ReadOnly Property [SpoilReason]() As AssessmentSpoilReason
            Get
                Return Me._reason
            End Get
        End Property

        Public ReadOnly Property [TotalItems]() As Integer
            Get
                Return Me._totalItems
            End Get
        End Property

        Public ReadOnly Property [CorrectItems]() As Integer
            Get
                Return Me._correctItems
            End Get
        End Property

#End Region

    End Class
End Namespace
