Option Explicit On
Option Infer Off
Option Strict On

Namespace Renvivik
    ''' <summary>
    ''' List of the Subject Areas for adaptive content.  Comments specify any
    ''' accompanying SCO values; also, there may be values not used for adaptive.
    ''' </summary>
    ''' <remarks>
    ''' Please see the frmSubject zRenvivik system form in the Adaptive 
    ''' solution for instances of this enumeration. This enumeration has 
    ''' the associated menu buttons. However, this enumeration could be 
    ''' removed easily in the future.
    ''' </remarks>
    <Serializable>
    Public Enum SubjectArea
        ''' <summary>
        ''' The members are declared out of numeric order. The numbers are the identifiers, so never
        ''' renumber them. Enum.GetValues returns the members sorted by value, not by declaration.
        ''' </summary>
        Unknown = 0
        Reading = 5 ' SCO = RD
        Math = 1 ' SCO = MA
        Science = 3
        LanguageArts = 2
        SpanishMath = 11 ' SCO = SM
        ReadingFoundations = 25
        Algebra = 31 ' SCO = AL
        Geometry = 41 ' SCO = GE
        ''' <summary>
        ''' DemoLab and Demo are separate values, so code that tests for Demo will not match
        ''' DemoLab.
        ''' </summary>
        DemoLab = 998 ' Not a real SA.  Actually points to Demo SA, but requires display of GL values
        Demo = 999 ' SCO = DE
        CompScience = 4
    End Enum
End Namespace
