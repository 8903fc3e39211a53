''' <summary>
''' Plain value record of per-strand adaptive figures: decimal estimates, weights and errors,
''' delivered item counts against minimum and maximum, and a conversion flag, with no behaviour.
''' </summary>
Public Structure StrandAdaptiveData
    Public Strand As Long
    Public Theta As Decimal
    Public ThetaCut As Decimal
    Public Information As Decimal
    Public InformationWeight As Decimal
    Public LittleLambda As Decimal
    Public Lambda As Decimal
    Public LambdaWeight As Decimal
    Public LambdaWeightMultiplier As Decimal
    Public Bstar As Decimal
    Public Phistar As Decimal
    Public StandardError As Decimal
    Public ItemsDelivered As Integer
    Public MinItems As Integer
    Public MaxItems As Integer
    Public ConvertFromRIT As Boolean

End Structure
