Imports System.Runtime.InteropServices

''' <summary>
''' The global "ItemScriptVariables" of an item's JavaScript scoring script. The script reaches
''' the item it scores through VELTADORItemObject.Target; the reference is weak so that the
''' script global does not keep the item alive.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)>
Public Class ItemScriptVariables
    Public Property VELTADORItemObject As WeakReference
End Class
