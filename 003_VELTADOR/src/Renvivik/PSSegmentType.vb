' Numbers the segments of a session from tutorial through assessment to exit, starting at 1, so 0
' is no member.
Option Explicit On
Option Infer Off
Option Strict On

Namespace Renvivik
    Public Enum PSSegmentType
        Tutorial = 1
        PracticeQuestions = 2
        AssessmentInstructions = 3
        WelcomeBack = 4
        Assessment = 5
        AssessmentResults = 6
        AssessmentFinished = 7
        ExitSession = 8
    End Enum
End Namespace
