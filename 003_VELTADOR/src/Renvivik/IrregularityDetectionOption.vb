Option Explicit On
Option Infer Off
Option Strict On

Namespace Renvivik
    ''' <summary>
    ''' The TestTakerAtttributesView only uses the following values. When the
    ''' options are changed, modifications will have to be made to the security
    ''' system.
    ''' </summary>
    Public Enum IrregularityDetectionOption
        ''' <summary>
        ''' Keep these numbers fixed, since the summary above ties them to the security system. Zero
        ''' is also the default for an unset value.
        ''' </summary>
        DoNotDetect = 0
        DetectSameLetterPattern = 1
        DetectRapidWrongAnswers = 2
        DetectRapidAnswers = 3
    End Enum
End Namespace
