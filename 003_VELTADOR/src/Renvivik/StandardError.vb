' Holds a strictly positive decimal standard error, or a meaningless state reached only through
' the Meaningless property. The Single and Double constructors convert their argument and then
' reuse the decimal constructor's positivity check. The > and < operators, Compare built on them,
' ToString, ToSingle and ToDecimal all throw for a meaningless value, and the operators also throw
' for Nothing. IsDifferent compares the value with a plain number using a fixed tolerance of
' 0.0001.
Imports System.Globalization

Namespace Renvivik
  <Serializable()> Public Class StandardError
    Private _value As Decimal

    Private _isMeaningless As Boolean

    ''' <summary>
    ''' Construct from decimal
    ''' </summary>
    Public Sub New(value As Decimal)
      ' Zero is rejected along with negatives, so 0 and -0.2 throw while 0.35 is accepted.
      If value <= Decimal.Zero Then Throw New Exception("value parameter " _
                                                         + value.ToString() _
                                                         + " " _
                                                         + String.Format(CultureInfo.InvariantCulture _
                                                                                 , "Must be greater than zero. Attempted to set the value {0:F6}." _
                                                                                 , value))
      _value = value
    End Sub

    ''' <summary>
    ''' Construct from single
    ''' </summary>
    Public Sub New(value As Single)
      Me.New(CDec(value))
    End Sub

    ''' <summary>
    ''' Construct from double
    ''' </summary>
    Public Sub New(value As Double)
      Me.New(CDec(value))
    End Sub

    ''' <summary>
    ''' Meaningless value
    ''' </summary>
    Private Sub New()
      ' The value stays at its default of 0 and is never read while the flag is set.
      _isMeaningless = True
    End Sub

    Public ReadOnly Property IsMeaningless As Boolean
      Get
        Return _isMeaningless
      End Get
    End Property

    Public Shared ReadOnly Property Meaningless As StandardError
      Get
        ' Each call creates a new instance, so check IsMeaningless instead of comparing
        ' references.
        Return New StandardError()
      End Get
    End Property

    ''' <summary>
    ''' Is value1 greater than value2
    ''' </summary>
    Public Shared Operator >(value1 As StandardError, value2 As StandardError) As Boolean
      If value1 Is Nothing Then Throw New Exception("value1")
      If value2 Is Nothing Then Throw New Exception("value2")

      If value1.IsMeaningless Then Throw New Exception("value1 Parameter Cannot be Meaningless.")

      If value2.IsMeaningless Then Throw New Exception("value2 Parameter Cannot be Meaningless.")


      Return value1._value > value2._value
    End Operator

    ''' <summary>
    ''' Is value1 less than value2
    ''' </summary>
    Public Shared Operator <(value1 As StandardError, value2 As StandardError) As Boolean
      If value1 Is Nothing Then Throw New Exception("value1")
      If value2 Is Nothing Then Throw New Exception("value2")

      If value1.IsMeaningless Then Throw New Exception("value1 Parameter Cannot be Meaningless.")

      If value2.IsMeaningless Then Throw New Exception("value2 Parameter Cannot be Meaningless.")
      Return value1._value < value2._value
    End Operator


    ''' <summary>
    ''' ToString
    ''' </summary>
    Public Overrides Function ToString() As String
      If _isMeaningless Then Throw New Exception("value1 Parameter Cannot be Meaningless.")
      ' Uses the invariant culture, so 0.35 always prints as "0.35" whatever the current culture.
      Return _value.ToString(CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' To single
    ''' </summary>
    Public Function ToSingle() As Single
      If _isMeaningless Then Throw New Exception("value1 Parameter Cannot be Meaningless.")
      Return CSng(_value)
    End Function

    ''' <summary>
    ''' To decimal
    ''' </summary>
    Public Function ToDecimal() As Decimal
      If _isMeaningless Then Throw New Exception("value1 Parameter Cannot be Meaningless.")
      Return _value
    End Function


    Public Function IsDifferent(number As Single) As Boolean

      Const tolerance As Single = 0.0001F
      ' True only when the gap exceeds 0.0001. With a value of 0.3, the number 0.30005 is not
      ' different, but 0.3002 is.
      Return CSng(Math.Abs(CSng(_value) - number)) > tolerance
    End Function

    Public Function IsDifferent(number As Double) As Boolean

      Const tolerance As Double = 0.0001
      Return Math.Abs(CDbl(_value) - number) > tolerance
    End Function

    Public Function IsDifferent(number As Decimal) As Boolean

      Const tolerance As Double = 0.0001
      Return CDbl(Math.Abs(_value - number)) > tolerance
    End Function

    Public Function Compare(otherValue As StandardError) As Integer
      ' Built on > and <, so a Nothing or meaningless operand on either side throws rather than
      ' returning 0.
      If Me > otherValue Then Return 1

      If Me < otherValue Then Return -1

      Return 0
    End Function

  End Class
End Namespace
