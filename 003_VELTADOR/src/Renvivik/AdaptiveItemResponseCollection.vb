' Stores scored adaptive-test responses, each a difficulty in logits plus a correct flag, and
' caches statistics derived from them. Clear and the one-argument Add rerun CalculateProperties.
' It recounts correct and incorrect items and the difficulty sum and range, then calls
' CalculateAbility for a maximum-likelihood proficiency and standard error, then CalculateIndexes
' for two person-fit indexes at that proficiency. The properties only return these cached fields.
Imports System.Threading

Namespace Renvivik

  <Serializable()>
  Public Class AdaptiveItemResponseCollection
    Implements ICollection

#Region "StandardCalculator"
    ' Used to calculate proficiency ad standard error
    Friend Const MaxCalculatorIterations As Integer = 20
#End Region
#Region "Variables"
    ''' <summary>
    ''' Add rejects Nothing, so the casts in the calculation loops expect every entry to be an
    ''' AdaptiveItemResponse.
    ''' </summary>
    Private ReadOnly responses As ArrayList
    Private m_correctItems As Integer
    Private m_incorrectItems As Integer
    Private difficultySum As Decimal
    Private m_minimumDifficulty As Logit = Logit.Meaningless
    Private m_maximumDifficulty As Logit = Logit.Meaningless
    ' Used to calcuulate proficiency ad standard error
    Private m_proficiency As Logit = Logit.Meaningless
    ''' <summary>
    ''' Set only by CalculateAbility; stays Meaningless when the estimate ends as NaN or infinity.
    ''' </summary>
    Private m_standardError As StandardError = StandardError.Meaningless
    Private m_indexZ3 As Single
    Private m_indexF2 As Single
#End Region
#Region "Constructors"
    Public Sub New()
      ' Make the collection
      Me.responses = New ArrayList()
    End Sub
    Public Sub New(ByVal otherCollection As AdaptiveItemResponseCollection)
      Me.New()
      ' Items are added without recalculating and the statistics are computed once at the end; a
      ' Nothing source leaves an empty collection.
      If otherCollection IsNot Nothing Then
        For Each response As AdaptiveItemResponse In otherCollection
          Add(New AdaptiveItemResponse(response.Difficulty, response.IsCorrect), False)
        Next response
        Me.CalculateProperties()
      End If
    End Sub
#End Region
#Region "Methods"
    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
      Me.responses.CopyTo(array, index)
    End Sub
    Public Sub CopyTo(ByVal array() As AdaptiveItemResponse, ByVal arrayIndex As Integer)
      Me.responses.CopyTo(array, arrayIndex)
    End Sub
    ''' <summary>
    ''' This is the ArrayList enumerator, so adding or clearing during a For Each makes it throw
    ''' InvalidOperationException.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return Me.responses.GetEnumerator()
    End Function
    <System.Obsolete("Use 'Clear()' instead.")>
    Public Sub [Empty]()
      Clear()
    End Sub
    Public Sub Clear()
      ' Clear the collection
      Me.responses.Clear()
      Me.CalculateProperties()
    End Sub
    Public Sub Add(ByVal response As AdaptiveItemResponse)
      Add(response, True)
    End Sub
    ''' <summary>
    ''' False lets callers batch additions, but every cached property stays stale until
    ''' CalculateProperties is called.
    ''' </summary>
    Public Sub Add(ByVal response As AdaptiveItemResponse, ByVal shouldRecalculate As Boolean)
      If response Is Nothing Then
        Throw New Exception("response")
      End If
      Me.responses.Add(response)
      If shouldRecalculate Then
        ' Recalculate
        Me.CalculateProperties()
      End If
    End Sub
    Public Sub CalculateProperties()
      ' Reset the variables before calculation
      Me.m_correctItems = 0
      Me.m_incorrectItems = 0
      Me.difficultySum = 0
      Me.m_maximumDifficulty = Logit.Meaningless
      Me.m_minimumDifficulty = Logit.Meaningless
      'calculate the values
      Dim itemResponse As AdaptiveItemResponse
      Dim i As Integer = 0
      While i < Me.responses.Count
        itemResponse = CType(Me.responses(i), AdaptiveItemResponse)
        If itemResponse.IsCorrect Then
          Interlocked.Increment(Me.m_correctItems)
        Else
          Interlocked.Increment(Me.m_incorrectItems)
        End If
        Me.difficultySum += itemResponse.Difficulty.ToDecimal()
        ' The Meaningless check lets the first response seed both range ends; later only a
        ' strictly larger or smaller difficulty replaces them.
        If Me.m_maximumDifficulty.IsMeaningless OrElse itemResponse.Difficulty > Me.m_maximumDifficulty Then
          Me.m_maximumDifficulty = itemResponse.Difficulty
        End If
        If Me.m_minimumDifficulty.IsMeaningless OrElse itemResponse.Difficulty < Me.m_minimumDifficulty Then
          Me.m_minimumDifficulty = itemResponse.Difficulty
        End If
        Interlocked.Increment(i)
      End While
      ' CalculateAbility reads the counts and sum gathered above, and CalculateIndexes reads the
      ' proficiency it sets, so this order must stay.
      Me.CalculateAbility()
      Me.CalculateIndexes()
    End Sub
    'Run a max likelihood estimation (newton-raphson guess and check) to find the proficiency and standard error associated with Me.
    Private Sub CalculateAbility()
      Dim itemAverage As Double
      Dim iterationCount As Integer = 1
      Dim numItems As Double = Me.responses.Count
      Dim exponent As Double
      Dim numerSum As Double
      Dim denomSum As Double
      Dim propCorrect As Double = Me.m_correctItems
      Dim propIncorrect As Double = Me.m_incorrectItems
      ' The starting guess is the mean difficulty plus ln(correct/incorrect). For two items of
      ' difficulty 0, one right and one wrong, it is 0 + ln(1) = 0. With no correct items or no
      ' incorrect items the log is infinite, the first update becomes NaN and the loop ends at
      ' once.
      Dim lastTrial As Double = (Me.difficultySum / numItems) + Math.Log(propCorrect / propIncorrect)
      Dim currentTrial As Double
      'Do until estimate of proficiency changes by less than 0.01
      Do
        'Reset the sums
        numerSum = 0
        denomSum = 0
        'Calculate the sums
        Dim i As Integer = 0
        While i < Me.responses.Count
          ' exponent/(1+exponent) is the Rasch probability p of a correct answer at the current
          ' guess, and exponent/(1+exponent)^2 equals p(1-p). numerSum is therefore the expected
          ' score and denomSum the total information.
          exponent = Math.Exp(lastTrial - CType(Me.responses(i), AdaptiveItemResponse).Difficulty.ToSingle())
          numerSum += exponent / (1 + exponent)
          denomSum += exponent / (1 + exponent) ^ 2
          Interlocked.Increment(i)
        End While
        'The bread and butter.
        currentTrial = lastTrial + ((propCorrect - numerSum) / denomSum)
        'Test if we can quit early
        If Not (Math.Abs(currentTrial - lastTrial) > 0.01) Then
          Exit Do
        End If
        ' Check the iterations count
        If Interlocked.Increment(iterationCount) > MaxCalculatorIterations Then
          Throw New Exception(String.Format(System.Globalization.CultureInfo.InvariantCulture, "Could not calculate score and variance within {0} iteration(s).", MaxCalculatorIterations))
        End If
        lastTrial = currentTrial
      Loop
      'Output.

      'complete the proficiency
      If Double.IsNaN(lastTrial) OrElse Double.IsInfinity(lastTrial) Then
        Me.m_proficiency = Logit.Meaningless
      Else
        Me.m_proficiency = New Logit(lastTrial)
      End If
      'complete the standarderror  
      If denomSum <> 0 Then
        itemAverage = Math.Sqrt(1 / denomSum)
        If Not Double.IsNaN(itemAverage) Then
          Me.m_standardError = New StandardError(itemAverage)
        Else
          Me.m_standardError = StandardError.Meaningless
        End If
      Else
        Me.m_standardError = StandardError.Meaningless
      End If
    End Sub
    Private Sub CalculateIndexes()
      ' calculate the follow person fit indexes if we can
      If CanCalculateAbility Then
        Dim numberCorrect As Double = 0
        Dim cumulativeExpected As Double = 0
        Dim cumulativeUnbiasedVariance As Double = 0
        Dim cumulativeResidual As Double = 0
        Dim cumulativeVariance As Double = 0
        Dim exponent As Double
        Dim probability As Double
        Dim complement As Double
        Dim logOfProbability As Double
        Dim logOfComplement As Double
        Dim correctInteger As Double
        Dim proficiencyFloat As Double = Me.m_proficiency.ToSingle()
        Dim itemResponse As AdaptiveItemResponse
        Dim i As Integer = 0
        While i < Me.responses.Count
          itemResponse = CType(Me.responses(i), AdaptiveItemResponse)
          exponent = Math.Exp(proficiencyFloat - itemResponse.Difficulty.ToSingle)
          probability = exponent / (1 + exponent)
          complement = 1 - probability
          logOfProbability = Math.Log(probability)
          logOfComplement = Math.Log(complement)
          correctInteger = If(itemResponse.IsCorrect(), 1, 0)
          ' numberCorrect accumulates the log-likelihood of the observed answers.
          ' cumulativeExpected and cumulativeUnbiasedVariance hold its expected value and variance
          ' under the Rasch probabilities.
          numberCorrect += (correctInteger * logOfProbability) + ((1 - correctInteger) * logOfComplement)
          cumulativeExpected += (probability * logOfProbability) + (complement * logOfComplement)
          cumulativeUnbiasedVariance += (probability * complement * (logOfProbability - logOfComplement) ^ 2)
          cumulativeResidual += (correctInteger - probability) ^ 2
          cumulativeVariance += probability * complement
          Interlocked.Increment(i)
        End While

        ' assign the values
        Me.m_indexZ3 = If(cumulativeUnbiasedVariance = 0, Single.NaN, CSng((numberCorrect - cumulativeExpected) / Math.Sqrt(cumulativeUnbiasedVariance)))
        ' F2 is the sum of squared residuals (answer − p) over the sum of p(1−p). With p = 0.5 on
        ' one right and one wrong item, it is (0.25 + 0.25) / 0.5 = 1.
        Me.m_indexF2 = If(cumulativeVariance = 0, Single.NaN, CSng(cumulativeResidual / cumulativeVariance))
      Else
        ' Sets IndexF2 to NaN and returns NaN for IndexZ3 in one statement.
        Me.m_indexZ3 = (InlineAssignHelper(Me.m_indexF2, Single.NaN))
      End If
    End Sub
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
      target = value
      Return value
    End Function

#End Region
#Region "Properties"
    Public ReadOnly Property Count As Integer Implements System.Collections.ICollection.Count
      Get
        Return Me.responses.Count
      End Get
    End Property
    Public ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
      Get
        Return Me.responses.IsSynchronized
      End Get
    End Property
    Public ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
      Get
        Return Me.responses.SyncRoot
      End Get
    End Property
    ' Returns a summary unique to this collection
    Public ReadOnly Property Summary As String
      Get
        Dim summaryBuilder As New System.Text.StringBuilder()
        summaryBuilder.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, "Items = {0}, Correct = {1}, Incorrect = {2}", Me.Count, Me.CorrectItems, Me.IncorrectItems)
        If Me.CanCalculateAbility Then
          summaryBuilder.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, ", Proficiency = {0:F6}, Standard Error = {1:F6}, Z3 = {2:F6}, F2 = {3:F6}", Me.Proficiency, Me.StandardError, Me.IndexZ3, Me.IndexF2)
        Else
          summaryBuilder.Append("; cannot calculate proficiency and standard error, nor index values")
        End If
        Return summaryBuilder.ToString()
      End Get
    End Property
    Public ReadOnly Property CorrectItems As Integer
      Get
        Return Me.m_correctItems
      End Get
    End Property
    Public ReadOnly Property IncorrectItems As Integer
      Get
        Return Me.m_incorrectItems
      End Get
    End Property
    Public ReadOnly Property CanCalculateAbility As Boolean
      Get
        ' A maximum-likelihood proficiency exists only for mixed responses; all right or all wrong
        ' drives the estimate to infinity.
        Return Me.m_correctItems > 0 AndAlso Me.m_incorrectItems > 0
      End Get
    End Property
    Public ReadOnly Property Proficiency As Logit
      Get
        Return Me.m_proficiency
      End Get
    End Property
    Public ReadOnly Property StandardError As StandardError
      Get
        Return Me.m_standardError
      End Get
    End Property
    Public ReadOnly Property IndexZ3 As Single
      Get
        Return Me.m_indexZ3
      End Get
    End Property
    Public ReadOnly Property IndexF2 As Single
      Get
        Return Me.m_indexF2
      End Get
    End Property
    Public ReadOnly Property MaximumDifficulty As Logit
      Get
        Return Me.m_maximumDifficulty
      End Get
    End Property
    Public ReadOnly Property MinimumDifficulty As Logit
      Get
        Return Me.m_minimumDifficulty
      End Get
    End Property
#End Region
  End Class

End Namespace
