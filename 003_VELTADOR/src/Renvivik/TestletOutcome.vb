Option Explicit On
Option Infer Off
Option Strict On

Namespace Renvivik
    ''' <summary>
    ''' This enumeration defines the outcomes (if any) of an adaptive test.
    ''' </summary>
    <Serializable()>
    Public Enum TestletOutcome
        ''' <summary>
        ''' Undefined is the default value for an unset field, which is distinct from Undetermined,
        ''' the value for a testlet that is still in progress.
        ''' </summary>
        Undefined = 0

        ''' <summary>
        ''' The current testlet state represents an ongoing test that has not yet reached an outcome.
        ''' </summary>
        Undetermined = 1

        ''' <summary>
        ''' The desired standard error has been achieved.
        ''' </summary>
        DesiredStandardErrorMet = 2

        ''' <summary>
        ''' All tests in the method have been administered, but the minimum standard error has not been met.
        ''' </summary>
        RanOutOfItems = 3

        ''' <summary>
        ''' All passage tests have been administered, but the minimum standard error has not been met.
        ''' </summary>
        RanOutOfPassages = 4

        ''' <summary>
        ''' Maximum number of items per testlet exceeded.
        ''' </summary>
        ExceededMaximumNumberOfItems = 5

        ''' <summary>
        ''' Unlike the other outcomes, this one has no summary, so its exact trigger is defined only
        ''' where it is assigned.
        ''' </summary>
        ExceededTimeLimit = 6

    End Enum
End Namespace
