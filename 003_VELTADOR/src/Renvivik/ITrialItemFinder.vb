' Declares the trial-item search; FindTrialItem returns only a Boolean, with session and testlet
' passed in.
Option Explicit On
Option Infer Off
Option Strict On

Namespace Renvivik
    Public Interface ITrialItemFinder
        Function FindTrialItem(testlet As AdaptiveTestletParameters, session As ISession, useCurrentPassage As Boolean) As Boolean
    End Interface
End Namespace
