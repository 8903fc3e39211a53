''' <summary>
''' Event log ids that VELTADOR writes its exceptions under (Utility.LogException's EventID;
''' 1001 is its default, for errors of any other kind).
''' </summary>
Friend Enum ErrorNumbers As Integer
    ScriptingError = 1002
End Enum
