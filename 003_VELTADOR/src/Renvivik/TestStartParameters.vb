' Carries the testlet id and the starting proficiency for a test start, and refuses a missing or
' meaningless proficiency both at construction and on later assignment.
Namespace Renvivik
<Serializable>
Public Class TestStartParameters

    Private ReadOnly _testletId As Integer
    Private _initialProficiency As Logit

    ''' <summary>
    ''' The parameters shadow the field names, so Me. selects the field. The proficiency goes
    ''' through the property setter so that it gets the same checks.
    ''' </summary>
    Public Sub New(ByVal _testletId As Integer, ByVal _initialProficiency As Logit)

        Me._testletId = _testletId

        Me.InitialProficiency = _initialProficiency

    End Sub

    Public ReadOnly Property TestletId() As Integer
        Get
            Return _testletId
        End Get
    End Property

    Public Property InitialProficiency() As Logit
        Get
            Return _initialProficiency
        End Get
        Set(ByVal value As Logit)

            If value Is Nothing Then

                Throw New Exception("value")

            End If

            If value.IsMeaningless Then

                Throw New Exception("value cannot be meaningless")

            End If

            _initialProficiency = value
        End Set
    End Property
End Class
End Namespace
