Option Explicit On
Option Infer Off
Option Strict On
Namespace Renvivik
    ''' <summary>
    ''' Represents the various screen accommodations
    ''' </summary>
    <Serializable()>
    Public Enum ScreenAccommodationType
        ''' <summary>
        ''' An unset value reads as Unknown, not None, because None is 24 rather than 0.
        ''' </summary>
        Unknown = 0
        ScreenReader = 21
        BrailleReader = 22
        Both = 23
        None = 24
    End Enum
End Namespace
