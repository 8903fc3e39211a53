''' <summary>
''' Delegate that maps a Decimal percentage to an Integer height.
''' </summary>
Public Delegate Function GetApplicationHeightCallback(ByVal percent As Decimal) As Integer
