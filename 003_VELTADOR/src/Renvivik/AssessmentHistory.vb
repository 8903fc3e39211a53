' Groups three item histories, for past items, past passages and past trial items, stored as given
' by the constructor and writable afterwards.
Imports System.Security.Permissions

Namespace Renvivik
    Public Class AssessmentHistory

#Region "New Methods"

        ''' <summary>
        ''' The link demand requires each immediate caller to hold unrestricted environment
        ''' permission when it links to this constructor.
        ''' </summary>
        <EnvironmentPermission(SecurityAction.LinkDemand, Unrestricted:=True)> _
        Public Sub New(ByVal pastItems As ItemHistoryCollection, _
              ByVal pastPassages As ItemHistoryCollection, _
              ByVal pastTrialItems As ItemHistoryCollection)

            Items = pastItems
            Passages = pastPassages
            TrialItems = pastTrialItems

        End Sub

#End Region

#Region "Properties"

        Public Property [Items]() As ItemHistoryCollection

        Public Property [Passages]() As ItemHistoryCollection

        Public Property [TrialItems]() As ItemHistoryCollection

#End Region

    End Class
End Namespace
