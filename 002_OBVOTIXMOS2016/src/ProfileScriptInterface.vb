''' <summary>
''' Script-facing object ("ScriptVariables") for the exam machine's own scripts: _AppScripts.vbs
''' (BeforeAppsLoad, AfterAppsUnload) and OfficeConfig/AdditionalPolicies.js
''' (GetAdditionalPolicies). These run before any Office application exists, so it holds the
''' members of the other script interfaces that need none: the session, registry access, resource
''' strings and the transition screen.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class ProfileScriptInterface

    Private _veltadorStorage As VELTADOR.Storage.IStorage = Nothing
    Private _sessionId As String
    Private _container As String = String.Empty
    Private _formName As String = String.Empty
    Private _language As String = "ENU"
    Private _numStarts As Integer
    Private _virtualPath As String
    Private _defaultContainer As String
    Private _engineCallback As EngineCallbackSub = Nothing

    Public Sub New(ByVal veltadorStorage As VELTADOR.Storage.IStorage, ByVal sessionId As String, ByVal testContainer As String, ByVal formName As String, ByVal language As String, ByVal totalStarts As Integer, ByVal engineCallback As EngineCallbackSub)
        _veltadorStorage = veltadorStorage
        _sessionId = sessionId
        _container = testContainer
        _formName = formName
        _language = language
        _numStarts = totalStarts
        _engineCallback = engineCallback
    End Sub

    Public Sub LogActivity(ByVal message As String)
        Logging.LogActivity(message)
    End Sub

    Friend Property DefaultContainer() As String
        Get
            Return _defaultContainer
        End Get
        Set(ByVal value As String)
            _defaultContainer = value
        End Set
    End Property

    Public Property VirtualPath() As String
        Get
            Return _virtualPath
        End Get
        Friend Set(ByVal value As String)
            _virtualPath = value
        End Set
    End Property

    Public ReadOnly Property NumStarts() As Integer
        Get
            Return _numStarts
        End Get
    End Property

    Public ReadOnly Property SessionId() As String
        Get
            Return _sessionId
        End Get
    End Property

    Public ReadOnly Property TestContainer() As String
        Get
            Return _container
        End Get
    End Property

    Public ReadOnly Property FormName() As String
        Get
            Return _formName
        End Get
    End Property

    Public ReadOnly Property IsTerminalServer() As Boolean
        Get
            Return MOS.IsTerminalServicesEnabled
        End Get
    End Property

    Public Function RegRead(ByVal keyName As String, ByVal valueName As String, ByVal defaultValue As Object) As Object
        Return MOS.RegRead(keyName, valueName, defaultValue)
    End Function

    Public Sub RegWrite(ByVal keyName As String, ByVal valueName As String, ByVal value As Object)
        MOS.RegWrite(keyName, valueName, value)
    End Sub

    ''' <summary>
    ''' A urid holding a slash or backslash is used as it is; a bare name is looked up in the
    ''' default container. Anything else gives String.Empty.
    ''' </summary>
    Public Function QueryString(ByVal urid As String) As String
        If Not String.IsNullOrEmpty(urid) Then
            If urid.Contains("\") OrElse urid.Contains("/") Then
                Return GetResourceString(_veltadorStorage, urid, _language, String.Empty)
            ElseIf Not String.IsNullOrEmpty(_defaultContainer) Then
                Return GetResourceString(_veltadorStorage, _defaultContainer & "/" & urid, _language, String.Empty)
            End If
        End If
        Return String.Empty
    End Function

    Public Sub ShowTransitionScreen()
        If _engineCallback IsNot Nothing Then
            _engineCallback(New Object() {"ShowTransitionScreen"})
        End If
    End Sub

    Public Sub HideTransitionScreen()
        If _engineCallback IsNot Nothing Then
            _engineCallback(New Object() {"HideTransitionScreen"})
        End If
    End Sub

End Class
