''' <summary>
''' Delegate for callbacks that take all their arguments as one untyped Object array.
''' </summary>
Public Delegate Sub EngineCallbackSub(args() As Object)
