' Declares the members one Office application host must provide: window handles and sizing,
' document setup from an XmlDocument, script runs against a named default container, saving, and
' lifecycle calls from creation through cleanup. ResetApplication takes in a single call inputs
' that other members take separately, namely the scoring script, the default container, the
' document XML, the window percentage and the variable dictionary.
Imports Microsoft.Office.Interop

Public Interface IOfficeApplication

    Event WhitelistApplications(ByVal whitelist As String)
    Sub ChangeApplicationHeight(ByVal newHeight As Integer)
    Sub PositionApplication(ByVal Percentage As Decimal)

    ReadOnly Property IsApplicationOpen() As Boolean
    ReadOnly Property OfficeWindow() As IntPtr
    ''' <summary>
    ''' Unlike OfficeWindow, which is a single handle, this member exposes a list of handles.
    ''' </summary>
    ReadOnly Property NetUIWindow() As List(Of IntPtr)

    Sub ResetApplication(ByVal _scoringScript As String, ByVal _defaultContainer As String, ByVal _documentXmlString As String, ByVal _appWindowPercentage As Decimal, ByVal _variables As Dictionary(Of String, String), ByVal _resetDocuments As Boolean)
    Sub CreateApplication()
    ''' <summary>
    ''' Callers that omit the flag pass False.
    ''' </summary>
    Sub SetupDocuments(ByVal itemXml As Xml.XmlDocument, Optional ByVal ignoreExistingDocuments As Boolean = False)

    Sub RunPreLoadScript(ByVal defaultContainer As String)
    Sub RunPostUnloadScript(ByVal defaultContainer As String)
    Sub RunInitializeScript(ByVal defaultContainer As String)
    Sub RunTerminateScript(ByVal defaultContainer As String)
    ''' <summary>
    ''' Only the score run returns a String; every other Run member here is a Sub.
    ''' </summary>
    Function RunScoreScript(ByVal scoringScript As String, ByVal defaultContainer As String) As String
    Function DetectOfficeDialogs() As Boolean
    Function DestroyOfficeDialogs() As Boolean
    Function SaveDocuments() As Boolean

    Sub InitializeScripting(ByVal variables As Dictionary(Of String, String))
    Property InitializeTerminateScript() As String
    ReadOnly Property ChangedVariables() As Dictionary(Of String, String)

    ReadOnly Property OfficeApplicationType() As MOS.OfficeApplicationIndicator
    Sub TerminateScripting()

    Sub RunScript(ByVal scoringScript As String, ByVal functionToCall As String, ByVal defaultContainer As String)

    Sub CloseOpenDocuments()
    Sub CloseApplication()
    ''' <summary>
    ''' Both flags default to False, so a call with no arguments passes False for each.
    ''' </summary>
    Sub CheckIfApplicationIsRunning(Optional ByVal preventRestart As Boolean = False, Optional ByVal preventDocumentSetup As Boolean = False)
    Sub CleanupApplication()

    Property ForcedResetMessage() As String
    Property IsReadOnly() As Boolean

End Interface
