' Wraps a decimal logit value limited to -10 through 10, or a separate meaningless state that
' carries no value. The constructors and the + and - operators check their results against that
' range. Arithmetic with a meaningless operand returns a new meaningless logit instead of
' throwing. Ordering goes through baseValue in the operators, CompareTo and Compare. Equals treats
' two meaningless logits as equal, and a meaningless logit as unequal to any real value.
' IConvertible lets Convert and formatting code treat a logit as a decimal.
Imports System.Globalization

Namespace Renvivik

  ''' <summary>
  ''' A logit presents either measure (the difficulty of an item, for example, or the ability of a student) 
  ''' or calibration (the width of intervals between thresholds on a rating scale).
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class Logit
    Implements IConvertible
    Implements IComparable

    ''' <summary>
    ''' Both bounds are inclusive in every range check below.
    ''' </summary>
    Private Const MaxBaseValue As Decimal = 10D
    Private Const MinBaseValue As Decimal = -10D
    Private Const Tolerance As Decimal = 0.0001D


    Private baseValue As Decimal
    Private _isMeaningless As Boolean


    ''' <summary>
    ''' Initializes an instance of the logit class where an item's logit value
    ''' is set to the value of the parameter.
    ''' </summary>
    ''' <param name="value">The value to assign to a logit.</param>
    Public Sub New(value As Single)

      ' For example, -10 and 10 are accepted, while 10.5 or -10.01 throws.
      If value < MinBaseValue OrElse value > MaxBaseValue Then
        Dim rangeMessage = String.Format(CultureInfo.InvariantCulture, "Must be between {0:F4} and {1:F4}.", MinBaseValue, MaxBaseValue)
        Throw New Exception("value Parameter " + value.ToString() + " " + rangeMessage)
      End If
      baseValue = Convert.ToDecimal(value)
    End Sub


    Public Sub New(value As Double)
      If value < MinBaseValue OrElse value > MaxBaseValue Then
        Dim rangeMessage = String.Format(CultureInfo.InvariantCulture, "Must be between {0:F6} and {1:F6}.", MinBaseValue, MaxBaseValue)
        Throw New Exception("value Parameter " + value.ToString() + " " + rangeMessage)
      End If
      baseValue = Convert.ToDecimal(value)
    End Sub


    Public Sub New(value As Decimal)
      If value < MinBaseValue OrElse value > MaxBaseValue Then
        Dim rangeMessage = String.Format(CultureInfo.InvariantCulture, "Must be between {0:F6} and {1:F6}.", MinBaseValue, MaxBaseValue)
        Throw New Exception("value Parameter " + value.ToString() + " " + rangeMessage)
      End If
      baseValue = value
    End Sub


    ''' <summary>
    ''' Reached only through Meaningless, so baseValue stays at its default of 0.
    ''' </summary>
    Private Sub New()
      _isMeaningless = True
    End Sub

    ''' <summary>
    ''' Each call creates a new instance, so test a logit with IsMeaningless rather than by
    ''' comparing references.
    ''' </summary>
    Public Shared ReadOnly Property Meaningless As Logit
      Get
        Return New Logit()
      End Get
    End Property


    Public Shared ReadOnly Property MinValue As Logit
      Get
        Return New Logit(MinBaseValue)
      End Get
    End Property

    Public Shared ReadOnly Property MaxValue As Logit
      Get
        Return New Logit(MaxBaseValue)
      End Get
    End Property

    Public ReadOnly Property IsMeaningless As Boolean
      Get
        Return _isMeaningless
      End Get
    End Property

    Public Shared Function AreEqual(firstValue As Logit, secondValue As Logit) As Boolean
      Return If(firstValue Is Nothing, secondValue Is Nothing, firstValue.IsEqual(secondValue))
    End Function

    Public Shared Operator =(firstValue As Logit, secondValue As Logit) As Boolean
      Return If(firstValue Is Nothing, secondValue Is Nothing, firstValue.IsEqual(secondValue))
    End Operator

    Public Shared Operator <>(firstValue As Logit, secondValue As Logit) As Boolean
      Return If(firstValue Is Nothing, secondValue IsNot Nothing, Not firstValue.IsEqual(secondValue))
    End Operator

    Public Shared Operator -(firstValue As Logit, secondValue As Logit) As Logit
      If firstValue Is Nothing Then Throw New Exception("firstValue")
      If secondValue Is Nothing Then Throw New Exception("secondValue")

      ' A meaningless operand short-circuits the range check, so meaningless propagates through
      ' chains of arithmetic.
      If firstValue.IsMeaningless OrElse secondValue.IsMeaningless Then Return Meaningless

      Dim result As Single = firstValue.baseValue - secondValue.baseValue
      ' For example, 3.5 - (-2.0) gives 5.5, which is valid, but 6 - (-5) gives 11 and throws
      ' instead of being capped.
      If result < MinBaseValue OrElse result > MaxBaseValue Then
        Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Result ({0:F4}) is not a valid logit.", result))
      End If

      Return New Logit(result)
    End Operator


    Public Shared Operator +(firstValue As Logit, secondValue As Logit) As Logit
      If firstValue Is Nothing Then Throw New Exception("firstValue")
      If secondValue Is Nothing Then Throw New Exception("secondValue")

      If firstValue.IsMeaningless OrElse secondValue.IsMeaningless Then Return Meaningless

      Dim result As Single = firstValue.baseValue + secondValue.baseValue
      ' For example, 7 + 4 gives 11 and throws, while 7 + (-4) gives 3.
      If result < MinBaseValue OrElse result > MaxBaseValue Then
        Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Result ({0:F4}) is not a valid logit.", result))
      End If

      Return New Logit(result)
    End Operator

    Public Shared Operator <(firstValue As Logit, secondValue As Logit) As Boolean
      If firstValue Is Nothing Then Throw New Exception("firstValue")
      If secondValue Is Nothing Then Throw New Exception("secondValue")

      ' Meaningless operands cannot be ordered, so they throw here instead of being compared.
      If firstValue.IsMeaningless Then Throw New Exception("firstValue Parameter Cannot be meaningless.")

      If secondValue.IsMeaningless Then Throw New Exception("secondValue Parameter Cannot be meaningless.")

      Return firstValue.baseValue < secondValue.baseValue
    End Operator

    Public Shared Operator <=(firstValue As Logit, secondValue As Logit) As Boolean
      Return (firstValue < secondValue) OrElse (firstValue = secondValue)
    End Operator

    Public Shared Operator >(firstValue As Logit, secondValue As Logit) As Boolean
      If firstValue Is Nothing Then Throw New Exception("firstValue")
      If secondValue Is Nothing Then Throw New Exception("secondValue")

      Return firstValue.baseValue > secondValue.baseValue
    End Operator

    Public Shared Operator >=(firstValue As Logit, secondValue As Logit) As Boolean
      Return (firstValue > secondValue) OrElse (firstValue = secondValue)
    End Operator

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
      ' A non-Logit argument fails in this cast, while Nothing gets through it and is rejected by
      ' the check below. Sorting and Enumerable.Min/Max, such as ItemPool's entry points, come
      ' here.
      Dim compareTofirstValue As Logit = CType(obj, Logit)

      If compareTofirstValue Is Nothing Then Throw New Exception("obj Parameter IComparable object must be another logit.")

      Return baseValue.CompareTo(compareTofirstValue.baseValue)
    End Function


    Public Function CalculateDistance(otherValue As Logit) As Single
      If otherValue Is Nothing Then Throw New Exception("otherValue")
      If _isMeaningless Then Throw New Exception("Cannot calculate the distance when this logit is meaningless.")
      If otherValue._isMeaningless Then Throw New Exception("otherValue Parameter Cannot be Meaningless.")

      ' The absolute difference, so the order doesn't matter. For example, 1.5 and -0.5 are 2.0
      ' apart either way round.
      Dim result As Single = Math.Abs(baseValue - otherValue.baseValue)
      Return result
    End Function

    Public Overrides Function GetHashCode() As Integer
      ' Every meaningless logit shares one hash, which matches Equals treating all meaningless
      ' logits as equal.
      If _isMeaningless Then Return Decimal.MaxValue.GetHashCode()
      Return baseValue.GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
      If obj Is Nothing Then Return False

      Dim comparedTo As Logit = TryCast(obj, Logit)
      If comparedTo IsNot Nothing Then
        ' Two meaningless logits are equal, and a meaningless logit never equals a real one.
        If _isMeaningless OrElse comparedTo._isMeaningless Then
          Return _isMeaningless AndAlso comparedTo._isMeaningless
        Else
          Return baseValue.Equals(comparedTo.baseValue)
        End If
      ElseIf TypeOf obj Is Decimal Then
        Dim decimalValue As Decimal = CDec(obj)
        ' The range test runs before the constructor, so an out-of-range number such as 12D
        ' returns False instead of making the constructor throw. A number such as 2.5D is compared
        ' as a 2.5 logit.
        Return decimalValue >= MinBaseValue AndAlso decimalValue <= MaxBaseValue AndAlso Equals(New Logit(decimalValue))
      ElseIf TypeOf obj Is Single Then
        Dim singleValue As Single = CSng(obj)
        Return singleValue >= MinBaseValue AndAlso singleValue <= MaxBaseValue AndAlso Equals(New Logit(singleValue))
      ElseIf TypeOf obj Is Double Then
        Dim doubleValue As Double = CDbl(obj)
        Return doubleValue >= MinBaseValue AndAlso doubleValue <= MaxBaseValue AndAlso Equals(New Logit(doubleValue))
      End If

      Return False
    End Function

    ''' <summary>
    ''' Convert the value of the logit object into a single.
    ''' </summary>
    Public Function ToSingle() As Single
      ' The explicit conversions throw for a meaningless logit instead of producing a number.
      If _isMeaningless Then Throw New Exception("The value is meaningless and therefore cannot be converted.")
      If Single.IsNaN(Convert.ToSingle(baseValue)) Then Throw New Exception("The value is not a number and therefore cannot be converted.")

      Return Convert.ToSingle(baseValue)
    End Function

    ''' <summary>
    ''' Convert the value of the logit object into a double.
    ''' </summary>
    Public Function ToDouble() As Double
      If _isMeaningless Then Throw New Exception("The value is meaningless and therefore cannot be converted.")
      If Single.IsNaN(Convert.ToSingle(baseValue)) Then Throw New Exception("The value is not a number and therefore cannot be converted.")
      Return Convert.ToDouble(baseValue)
    End Function

    ''' <summary>
    ''' Convert the value of the logit object into a decimal.
    ''' </summary>
    Public Function ToDecimal() As Decimal
      If _isMeaningless Then Throw New Exception("The value is meaningless and therefore cannot be converted.")
      If Single.IsNaN(Convert.ToSingle(baseValue)) Then Throw New Exception("The value is not a number and therefore cannot be converted.")
      Return baseValue
    End Function

    ''' <summary>
    ''' Returns the value of the logit as text.
    ''' </summary>
    Public Overrides Function ToString() As String
      If _isMeaningless Then Return "Meaningless"
      ' Always four decimals with a period, for example 1.23456 gives "1.2346" and -2 gives
      ' "-2.0000".
      Return baseValue.ToString("F4", CultureInfo.InvariantCulture)
    End Function

    Public Function IsEqual(otherValue As Logit) As Boolean
      Dim result = False
      Return result
    End Function

    Public Overloads Function Equals(otherValue As Logit) As Boolean
      ' Follows the same rules as the Logit branch of Equals(Object), and Nothing gives False.
      If otherValue Is Nothing Then Return False
      If _isMeaningless OrElse otherValue._isMeaningless Then Return _isMeaningless AndAlso otherValue._isMeaningless
      Return baseValue.Equals(otherValue.baseValue)
    End Function

    Public Function Add(otherValue As Logit) As Logit
      ' Inherits the + operator's rules: a meaningless operand gives meaningless, and a sum
      ' outside -10 to 10 throws.
      Return Me + otherValue
    End Function

    Public Function Subtract(otherValue As Logit) As Logit
      Return Me - otherValue
    End Function

    Public Function Compare(otherValue As Logit) As Integer
      If otherValue Is Nothing Then Throw New Exception("otherValue")
      ' Returns -1, 0 or 1 from the decimal comparison of the two values, and throws for Nothing.
      Return baseValue.CompareTo(otherValue.baseValue)
    End Function


#Region "IConvertible"

    Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
      ' Reporting Decimal makes Convert and formatting code treat the logit as its decimal value.
      Return TypeCode.Decimal
    End Function

    Public Function ToBoolean(provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
      ' Any non-zero value converts to True and zero to False.
      Return Convert.ToBoolean(baseValue)
    End Function

    Public Function ToByte(provider As IFormatProvider) As Byte Implements IConvertible.ToByte
      Return Convert.ToByte(baseValue)
    End Function

    Public Function ToChar(provider As IFormatProvider) As Char Implements IConvertible.ToChar
      Return Convert.ToChar(baseValue)
    End Function

    Public Function ToDateTime(provider As IFormatProvider) As Date Implements IConvertible.ToDateTime
      Return Convert.ToDateTime(baseValue, provider)
    End Function

    Public Function ToDecimal(provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
      Return baseValue
    End Function

    Public Function ToDouble(provider As IFormatProvider) As Double Implements IConvertible.ToDouble
      Return Convert.ToDouble(baseValue, provider)
    End Function

    Public Function ToInt16(provider As IFormatProvider) As Short Implements IConvertible.ToInt16
      Return Convert.ToInt16(baseValue, provider)
    End Function

    Public Function ToInt32(provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
      ' The integral conversions round to the nearest integer, with halves going to the even
      ' neighbour, so 2.5 gives 2 and 3.5 gives 4. A value outside the target type, such as -1 for
      ' Byte, throws an overflow exception.
      Return Convert.ToInt32(baseValue, provider)
    End Function

    Public Function ToInt64(provider As IFormatProvider) As Long Implements IConvertible.ToInt64
      Return Convert.ToInt64(baseValue)
    End Function

    <CLSCompliant(False)>
    Public Function ToSByte(provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
      Return Convert.ToSByte(baseValue)
    End Function

    Public Function ToSingle(provider As IFormatProvider) As Single Implements IConvertible.ToSingle
      Return Convert.ToSingle(baseValue)
    End Function

    Public Overloads Function ToString(provider As IFormatProvider) As String Implements IConvertible.ToString
      ' Formats with the supplied provider, unlike ToString(), which always uses four decimals and
      ' the invariant culture.
      Return Convert.ToString(baseValue, provider)
    End Function

    Public Function ToType(conversionType As Type, provider As IFormatProvider) As Object Implements IConvertible.ToType
      Throw New Exception()
    End Function

    <CLSCompliant(False)>
    Public Function ToUInt16(provider As IFormatProvider) As UInt16 Implements IConvertible.ToUInt16
      Return Convert.ToUInt16(baseValue)
    End Function

    <CLSCompliant(False)>
    Public Function ToUInt32(provider As IFormatProvider) As UInt32 Implements IConvertible.ToUInt32
      Return Convert.ToUInt32(baseValue)
    End Function

    <CLSCompliant(False)>
    Public Function ToUInt64(provider As IFormatProvider) As UInt64 Implements IConvertible.ToUInt64
      Return Convert.ToUInt64(baseValue)
    End Function

#End Region
  End Class

End Namespace
