' Holds the settings of a CMD command and turns them into the objects that serve a request. Most
' string setters store Nothing as an empty string, and the ...String setters parse numeric text,
' falling back to a fixed value when the text is not numeric. Several URL and style getters defer
' to the Navigator once its result is loaded, so what they return can change after CreateNavigator
' has run. Storage is built lazily from the resource, result, caching and password settings, so
' those must be set before it is first read. ProcessMediaRequest first runs CheckAdminPassword,
' then resolves the media, picks a caching security level and sets the content type.
Imports System.Xml
Imports System.Text
Imports System.Web
Imports System.Web.Caching
Imports System.Xml.XPath
Imports VELTADOR.Storage
Imports VELTADOR.Storage.XmlResources
Imports BRIDATOR.Utilities
Imports ITS.Scripting
Imports BRIDATOR.Data

Partial Public Class CMD

#Region " Private Variables "

    'Used with Start method only

    ' Override URL Where Containers can be found

    ' StoredProcedure issued upon completion (not taken from db)

    'Continue Url for ECM

    'Pause url for ECM

    'Error url for ECM use

    'UI style.  Can probably figure out how to drop UIStyle and ContainerVersion
    'after a little code re-factoring

    'Container Version

    'Save Counter for background save



    ' Item Preview Mode

    ' Review Mode

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' This is the SP that will be executed when the Test is completed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CompleteStoredProcedure As String
        Get
            ' Falls back to the Navigator only while nothing non-empty has been set and the
            ' navigator has a loaded result. The value it finds is stored in the field, so later
            ' reads return it without asking the navigator again.
            If String.IsNullOrEmpty(mstrCompleteSP) AndAlso Me.mobjNavigator IsNot Nothing AndAlso Me.mobjNavigator.IsResultLoaded Then
                mstrCompleteSP = Me.mobjNavigator.CompleteStoredProcedure
            End If

            Return mstrCompleteSP
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as "", which the getter's IsNullOrEmpty test treats as unset, so
            ' clearing the value lets the navigator's value be used again.
            If value IsNot Nothing Then
                mstrCompleteSP = value
            Else
                mstrCompleteSP = ""
            End If
        End Set
    End Property

    Public Property ContinueUrl() As String
        Get
            ' This uses the same lazy pattern as CompleteStoredProcedure: a non-empty URL set on
            ' the command wins over the navigator's ContinueUrl, and the first value read from the
            ' navigator is then kept.
            If (String.IsNullOrEmpty(mstrContinueUrl) AndAlso (Not (mobjNavigator) Is Nothing) AndAlso mobjNavigator.IsResultLoaded) Then
                mstrContinueUrl = mobjNavigator.ContinueUrl
            End If
            Return Me.mstrContinueUrl
        End Get
        Set(ByVal strContinueUrl As String)
            If Not (strContinueUrl Is Nothing) Then
                mstrContinueUrl = strContinueUrl
            Else
                mstrContinueUrl = ""
            End If
        End Set
    End Property

    Public Property PauseUrl() As String
        Get
            ' Same lazy fallback as ContinueUrl, reading the navigator's PauseUrl only while the
            ' field is empty.
            If (String.IsNullOrEmpty(mstrPauseUrl) AndAlso (Not (mobjNavigator) Is Nothing) AndAlso mobjNavigator.IsResultLoaded) Then
                mstrPauseUrl = mobjNavigator.PauseUrl
            End If
            Return mstrPauseUrl
        End Get
        Set(ByVal strPauseUrl As String)
            If Not (strPauseUrl Is Nothing) Then
                Me.mstrPauseUrl = strPauseUrl
            Else
                Me.mstrPauseUrl = ""
            End If
        End Set
    End Property

    Public Property ErrorUrl() As String
        Get
            ' Same lazy fallback, reading the navigator's ErrorUrl. CreateNavigator reads this
            ' property when it copies ErrorUrl into a new navigator.
            If (String.IsNullOrEmpty(mstrErrorUrl) AndAlso (Not (mobjNavigator) Is Nothing) AndAlso mobjNavigator.IsResultLoaded) Then
                mstrErrorUrl = mobjNavigator.ErrorUrl
            End If
            Return Me.mstrErrorUrl
        End Get
        Set(ByVal strErrorUrl As String)
            If Not (strErrorUrl Is Nothing) Then
                Me.mstrErrorUrl = strErrorUrl
            Else
                Me.mstrErrorUrl = ""
            End If
        End Set
    End Property

    Public Property UIStyle() As String
        Get
            ' Unlike the URL properties, this getter prefers the navigator whenever its result is
            ' loaded, even if a value was set on the command, and it never stores the navigator's
            ' value in the field.
            If (Not (mobjNavigator) Is Nothing) AndAlso mobjNavigator.IsResultLoaded Then
                Return mobjNavigator.UIStyle
            Else
                Return Me.mstrUIStyle
            End If
        End Get
        Set(ByVal strUIStyle As String)
            If Not (strUIStyle Is Nothing) Then
                Me.mstrUIStyle = strUIStyle
            Else
                Me.mstrUIStyle = ""
            End If
        End Set
    End Property

    Public Property ContainerVersion() As String
        Get
            ' Same rule as UIStyle: the command's own value is returned only while no navigator
            ' with a loaded result exists.
            If (Not (mobjNavigator) Is Nothing) AndAlso mobjNavigator.IsResultLoaded Then
                Return mobjNavigator.ContainerVersion
            Else
                Return Me.mstrContainerVersion
            End If
        End Get
        Set(ByVal strContainerVersion As String)
            If Not (strContainerVersion Is Nothing) Then
                Me.mstrContainerVersion = strContainerVersion
            Else
                Me.mstrContainerVersion = ""
            End If
        End Set
    End Property

    Public Property StationNumber As String
        Get
            Return mstrStationNumber
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrStationNumber = value
            Else
                mstrStationNumber = ""
            End If
        End Set
    End Property

    Public Property TestType As Integer
        Get
            Return mintTestType
        End Get
        Set(ByVal value As Integer)
            mintTestType = value
        End Set
    End Property

    Public Property SaveCounter As Integer
        Get
            Return mintSaveCounter
        End Get
        Set(ByVal value As Integer)
            mintSaveCounter = value
        End Set
    End Property

    ''' <summary>
    ''' Text that is not numeric, or Nothing, sets the counter to -1 rather than 0. For example,
    ''' "12" gives 12 and "abc" gives -1. CreateNavigator passes the counter to the navigator as
    ''' PostedSaveCounter.
    ''' </summary>
    Public Property SaveCounterString As String
        Get
            Return mintSaveCounter.ToString
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing AndAlso Utility.IsStringNumeric(value, Nothing) Then
                mintSaveCounter = Convert.ToInt32(value)
            Else
                mintSaveCounter = -1
            End If
        End Set
    End Property

    ''' <summary>
    ''' The stored name is passed to Utility.LogException in ProcessMediaRequest and copied to the
    ''' Navigator in CreateNavigator.
    ''' </summary>
    Public Property ErrorLogMachineName As String
        Get
            Return mstrErrorLogMachineName
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                mstrErrorLogMachineName = value
            Else
                mstrErrorLogMachineName = "." ' use the local machine
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing is stored as "" here and in the similar setters below, so readers of these
    ''' properties do not get Nothing back.
    ''' </summary>
    Public Property Browser As String
        Get
            Return mstrBrowser
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrBrowser = value
            Else
                mstrBrowser = ""
            End If
        End Set
    End Property

    Public Property BrowserLanguage As String
        Get
            Return mstrBrowserLanguage
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrBrowserLanguage = value
            Else
                mstrBrowserLanguage = ""
            End If
        End Set
    End Property

    Public Property IPAddress As String
        Get
            Return mstrIPAddress
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrIPAddress = value
            Else
                mstrIPAddress = ""
            End If
        End Set
    End Property

    Public Property UserAgent As String
        Get
            Return mstrUserAgent
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrUserAgent = value
            Else
                mstrUserAgent = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Both accessors fall back to "VBScript": an empty string set explicitly is stored but reads
    ''' back as "VBScript", while Nothing is stored as "VBScript" directly.
    ''' </summary>
    Public Property ScriptLanguage As String
        Get
            If Not String.IsNullOrEmpty(Me.mstrScriptLanguage) Then
                Return mstrScriptLanguage
            Else
                Return "VBScript"
            End If
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrScriptLanguage = value
            Else
                mstrScriptLanguage = "VBScript"
            End If
        End Set
    End Property

    Public Property UseAnnotations As Boolean
        Get
            Return mblnGetAnnotations
        End Get
        Set(ByVal value As Boolean)
            mblnGetAnnotations = value
        End Set
    End Property

    ''' <summary>
    ''' This has no field of its own. It reads and writes bit 64 of mlngTestOptions and leaves the
    ''' other bits as they are. For example, options 0 set to True become 64, and options 320 set to
    ''' False become 256.
    ''' </summary>
    Public Property AllowRightClickMenu As Boolean
        Get
            Return (mlngTestOptions And 64L) = 64L
        End Get
        Set(ByVal value As Boolean)
            If value Then
                mlngTestOptions = mlngTestOptions Or 64L
            Else
                mlngTestOptions = mlngTestOptions And Not 64L
            End If
        End Set
    End Property

    ''' <summary>
    ''' TestOptions shares mlngTestOptions with AllowRightClickMenu and DisplayRubies, so assigning
    ''' it after those flags overwrites them.
    ''' </summary>
    Public Property TestOptions As Long
        Get
            Return mlngTestOptions
        End Get
        Set(ByVal value As Long)
            mlngTestOptions = value
        End Set
    End Property

    Public Property FormID As Long
        Get
            Return mlngFormID
        End Get
        Set(ByVal value As Long)
            mlngFormID = value
        End Set
    End Property

    Public Property Flags As Long
        Get
            Return mlngFlags
        End Get
        Set(ByVal value As Long)
            mlngFlags = value
        End Set
    End Property

    Public Property Scrambled As Boolean
        Get
            Return mblnScrambled
        End Get
        Set(ByVal value As Boolean)
            mblnScrambled = value
        End Set
    End Property

    Public Property QueryOptions As Long
        Get
            Return mlngQueryOptions
        End Get
        Set(ByVal value As Long)
            mlngQueryOptions = value
        End Set
    End Property

    Public Property TestOverrides As Long
        Get
            Return mlngTestOverrides
        End Get
        Set(ByVal value As Long)
            mlngTestOverrides = value
        End Set
    End Property

    ''' <summary>
    ''' When a navigator exists, its value is returned whether or not a result is loaded. The setter
    ''' writes to both places, so the local copy is what the getter returns while no navigator
    ''' exists.
    ''' </summary>
    Public Property DeliveryModes As Long
        Get
            If mobjNavigator IsNot Nothing Then
                Return mobjNavigator.DeliveryModes
            Else
                Return mlngDeliveryModes
            End If
        End Get
        Set(ByVal value As Long)
            If mobjNavigator IsNot Nothing Then
                mobjNavigator.DeliveryModes = value
            End If
            mlngDeliveryModes = value
        End Set
    End Property

    Public Property ConfiguredTools As Long
        Get
            Return mlngConfiguredTools
        End Get
        Set(ByVal value As Long)
            mlngConfiguredTools = value
        End Set
    End Property

    Public Property UsesAdminPassword As Boolean
        Get
            Return mblnUsesAdminPassword
        End Get
        Set(ByVal value As Boolean)
            mblnUsesAdminPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Same bit pattern as AllowRightClickMenu, using bit 256 of mlngTestOptions.
    ''' </summary>
    Public Property DisplayRubies As Boolean
        Get
            Return (mlngTestOptions And 256L) = 256L
        End Get
        Set(ByVal value As Boolean)
            If value Then
                mlngTestOptions = mlngTestOptions Or 256L
            Else
                mlngTestOptions = mlngTestOptions And Not 256L
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter also sets mblnNotEquatedSet, which records that a value was assigned, including
    ''' an explicit False.
    ''' </summary>
    Public Property NotEquated As Boolean
        Get
            Return mblnNotEquated
        End Get
        Set(ByVal value As Boolean)
            mblnNotEquated = value
            mblnNotEquatedSet = True
        End Set
    End Property

    Public Property RemoveHideScoreReport As Boolean
        Get
            Return mblnRemoveHideScoreReport
        End Get
        Set(ByVal value As Boolean)
            mblnRemoveHideScoreReport = value
        End Set
    End Property

    ''' <summary>
    ''' Numeric text is converted to Int32 and then to Boolean, so "0" gives False and any other
    ''' number, such as "2" or "-1", gives True. Text that is not numeric gives False.
    ''' </summary>
    Public WriteOnly Property UseAnnotationsString As String
        Set(ByVal value As String)
            If value IsNot Nothing AndAlso Utility.IsStringNumeric(value, Nothing) Then
                UseAnnotations = Convert.ToBoolean(Convert.ToInt32(value))
            Else
                UseAnnotations = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike most string setters, this keeps Nothing as given, so readers must allow for it.
    ''' </summary>
    Public Property Target As String
        Get
            Return mstrTarget
        End Get
        Set(ByVal value As String)
            mstrTarget = value
        End Set
    End Property

    Public Property TargetType As String
        Get
            Return mstrTargetType
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrTargetType = value
            Else
                mstrTargetType = ""
            End If
        End Set
    End Property

    Public Property VideoResolution As String
        Get
            Return mstrVideoResolution
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrVideoResolution = value
            Else
                mstrVideoResolution = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text that is not numeric gives 0. Convert.ToInt16 limits the accepted numbers to the Short
    ''' range.
    ''' </summary>
    Public WriteOnly Property ColorsString As String
        Set(ByVal value As String)
            If value IsNot Nothing AndAlso Utility.IsStringNumeric(value, Nothing) Then
                Colors = Convert.ToInt16(value)
            Else
                Colors = 0
            End If
        End Set

    End Property

    Public Property Colors As Short
        Get
            Return mshtColors
        End Get
        Set(ByVal value As Short)
            mshtColors = value
        End Set
    End Property

    ''' <summary>
    ''' Mode and TestMode both write menumTestMode, so whichever is assigned last decides it.
    ''' Clearing Mode resets the test mode to etmNormal even if TestMode had been set earlier.
    ''' </summary>
    Public Property Mode As String
        Get
            Return mstrMode
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                mstrMode = value

                ' Assume Read-Only Review when a Mode is given
                menumTestMode = Navigator.EnumTestMode.etmReadOnlyReview
            Else
                mstrMode = ""
                menumTestMode = Navigator.EnumTestMode.etmNormal
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing and "" are both stored as String.Empty, so this getter never returns Nothing.
    ''' </summary>
    Public Property ReviewMode As String
        Get
            Return mstrReviewMode
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                mstrReviewMode = value
            Else
                ' Default Review Mode
                mstrReviewMode = String.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' When IsStart is set and StartTypeID is 7, the getter reads mobjNavigator.TestMode directly,
    ''' so the navigator must exist before this property is read in that case. The setter writes
    ''' only the field, and the field is returned in all other cases.
    ''' </summary>
    Public Property TestMode As Navigator.EnumTestMode
        Get
            If Me.IsStart AndAlso Me.StartTypeID = 7 Then
                ' Use what was in the result (and not what was passed into the command)
                Return Me.mobjNavigator.TestMode
            Else
                Return menumTestMode
            End If
        End Get
        Set(ByVal value As Navigator.EnumTestMode)
            menumTestMode = value
        End Set
    End Property

    Public Property StartNavigation As Navigator.EnumNavigation
        Get
            Return menumStartNavigation
        End Get
        Set(ByVal value As Navigator.EnumNavigation)
            menumStartNavigation = value
        End Set
    End Property

    ''' <summary>
    ''' Country, Region, City and Postal store Nothing as given, with no normalisation.
    ''' </summary>
    Public Property Country As String
        Get
            Return mstrCountry
        End Get
        Set(ByVal value As String)
            mstrCountry = value
        End Set
    End Property

    Public Property Region As String
        Get
            Return mstrRegion
        End Get
        Set(ByVal value As String)
            mstrRegion = value
        End Set
    End Property

    Public Property City As String
        Get
            Return mstrCity
        End Get
        Set(ByVal value As String)
            mstrCity = value
        End Set
    End Property

    Public Property Postal As String
        Get
            Return mstrPostal
        End Get
        Set(ByVal value As String)
            mstrPostal = value
        End Set
    End Property

    Public Property Code As String
        Get
            Return mstrCode
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrCode = value
            Else
                mstrCode = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter upper-cases with the invariant culture, so "abc" reads back as "ABC" whatever the
    ''' current culture. The setter ignores Nothing, so once a value is set it cannot be reset to
    ''' Nothing.
    ''' </summary>
    Public Property ValidationGuid As String
        Get
            If mstrValidationGuid IsNot Nothing Then
                Return mstrValidationGuid.ToUpperInvariant()
            End If
            Return Nothing
        End Get
        Set(ByVal value As String)
            If Not (value Is Nothing) Then
                mstrValidationGuid = value
            End If
        End Set
    End Property

    Public Property ContainerMapping As String
        Get
            Return mstrContainerMapping
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrContainerMapping = value
            Else
                mstrContainerMapping = ""
            End If
        End Set
    End Property

    Public Property IgnoreITSProtocolParsing As Boolean
        Get
            Return mblnIgnoreITSProtocolParsing
        End Get
        Set(ByVal value As Boolean)
            mblnIgnoreITSProtocolParsing = value
        End Set
    End Property

    Public Property IgnoreCache As Boolean
        Get
            Return mblnIgnoreCache
        End Get
        Set(ByVal value As Boolean)
            mblnIgnoreCache = value
        End Set
    End Property

    Public Property CodeGUID As String
        Get
            Return mstrCodeGUID
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrCodeGUID = value
            Else
                mstrCodeGUID = ""
            End If
        End Set
    End Property

    Public ReadOnly Property LocalFinalSave As Boolean
        Get
            Return mblnLocalFinalSave
        End Get
    End Property

    Public Property ResourceLocation As String
        Get
            Return mstrResourceLocation
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrResourceLocation = value
            Else
                mstrResourceLocation = ""
            End If
        End Set
    End Property

    Public Property ResourcePrefix As String
        Get
            Return mstrResourcePrefix
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrResourcePrefix = value
            Else
                mstrResourcePrefix = String.Empty
            End If
        End Set
    End Property

    ''' <summary>
    ''' Computed from the current URID on every read, so it follows any rewrite of URID, such as the
    ''' sprite handling in ProcessMediaRequest.
    ''' </summary>
    Public ReadOnly Property URIDLocation As String
        Get
            Return Storage.GetResourceLocationFromURID(Me.URID)
        End Get
    End Property

    Public Property ResourceType As IStorage.EnumStorageLocation
        Get
            Return menumResourceType
        End Get
        Set(ByVal value As IStorage.EnumStorageLocation)
            menumResourceType = value
        End Set
    End Property

    ''' <summary>
    ''' Text that is not numeric selects location 0. CType does not check the number against the
    ''' enum, so a number with no matching member is stored unchanged.
    ''' </summary>
    Public Property ResourceTypeString As String
        Get
            Return Convert.ToString(CType(menumResourceType, Integer))
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing AndAlso Utility.IsStringNumeric(value, Nothing) Then
                ResourceType = CType(Convert.ToInt32(value), IStorage.EnumStorageLocation)
            Else
                ResourceType = CType(0, IStorage.EnumStorageLocation)
            End If
        End Set
    End Property

    Public Property ResultLocation As String
        Get
            Return mstrResultLocation
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrResultLocation = value
            Else
                mstrResultLocation = ""
            End If
        End Set
    End Property

    Public Property ResultPrefix As String
        Get
            Return mstrResultPrefix
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrResultPrefix = value
            Else
                mstrResultPrefix = ""
            End If
        End Set
    End Property

    Public Property ResultType As IStorage.EnumStorageLocation
        Get
            Return menumResultType
        End Get
        Set(ByVal value As IStorage.EnumStorageLocation)
            menumResultType = value
        End Set
    End Property

    ''' <summary>
    ''' Same parsing as ResourceTypeString, except that the fallback here is 1 instead of 0.
    ''' </summary>
    Public Property ResultTypeString As String
        Get
            Return Convert.ToString(CType(menumResultType, Integer))
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing AndAlso Utility.IsStringNumeric(value, Nothing) Then
                ResultType = CType(Convert.ToInt32(value), IStorage.EnumStorageLocation)
            Else
                ResultType = CType(1, IStorage.EnumStorageLocation) 'Default
            End If
        End Set
    End Property

    Public Property RestrictedConnection As String
        Get
            Return mstrRestrictedConnection
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing Then
                mstrRestrictedConnection = value
            Else
                mstrRestrictedConnection = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, Nothing included. The Storage getter copies it into a new storage object.
    ''' </summary>
    Public Property SupportPath As String
        Get
            Return mstrSupportPath
        End Get
        Set(ByVal value As String)
            mstrSupportPath = value
        End Set
    End Property

    ''' <summary>
    ''' This command is used to detect if the IRT has been configured.
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property IsSelectionAdaptive() As Boolean
        Get
            ' Without a navigator the result is False. Otherwise the "Cur" attribute of the result
            ' root is used as an XPath, and the result is True only if the parent of the node it
            ' selects carries an IRT attribute.
            If mobjNavigator Is Nothing Then
                Return False
            End If

            ' Prefixing "" turns a Nothing attribute value into an empty string, so the length
            ' test below also covers a missing attribute.
            Dim strCur As String = "" & mobjNavigator.ResultXml.DocumentElement.GetAttribute("Cur")
            If strCur.Length = 0 Then
                Return False
            End If

            ' The cast requires the XPath in Cur to select an element. A different node type would
            ' make CType throw.
            Dim xeParent As XmlElement = VELTADORUtility.GetParentElement(CType(mobjNavigator.ResultXml.SelectSingleNode(strCur), XmlElement))

            Return (xeParent IsNot Nothing) AndAlso (xeParent.GetAttributeNode("IRT") IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Nothing and "" are both stored as "".
    ''' </summary>
    Public Property XMLInformation As String
        Get
            Return mstrXMLInformation
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                mstrXMLInformation = value
            Else
                mstrXMLInformation = ""
            End If
        End Set
    End Property

    Public Property CompletedRestartDisableTiming As Boolean
        Get
            Return mblnCompletedRestartDisableTiming
        End Get
        Set(ByVal value As Boolean)
            mblnCompletedRestartDisableTiming = value
        End Set
    End Property

    ''' <summary>
    ''' The enum value 0 counts as unset. The first read replaces it with
    ''' LeaveCompleteAndSetReadOnly and stores that value, so an explicit 0 also reads back as that
    ''' default.
    ''' </summary>
    Public Property CompletedRestartInstruction As Navigator.EnumRestartInstruction
        Get
            If CType(menumCompletedRestartInstruction, Integer) = 0 Then
                ' Default
                menumCompletedRestartInstruction = Navigator.EnumRestartInstruction.LeaveCompleteAndSetReadOnly
            End If
            Return menumCompletedRestartInstruction
        End Get
        Set(ByVal value As Navigator.EnumRestartInstruction)
            menumCompletedRestartInstruction = value
        End Set
    End Property

    Public Property CachingSecurity As IStorage.EnumCachingSecurity
        Get
            Return menumCachingSecurity
        End Get
        Set(ByVal value As IStorage.EnumCachingSecurity)
            menumCachingSecurity = value
        End Set
    End Property

    ''' <summary>
    ''' Same parsing pattern, with 0 used when the text is not numeric.
    ''' </summary>
    Public Property CachingSecurityString As String
        Get
            Return Convert.ToString(CType(menumCachingSecurity, Integer))
        End Get
        Set(ByVal value As String)
            If value IsNot Nothing AndAlso Utility.IsStringNumeric(value, Nothing) Then
                CachingSecurity = CType(Convert.ToInt32(value), IStorage.EnumCachingSecurity)
            Else
                CachingSecurity = CType(0, IStorage.EnumCachingSecurity)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any stored value of zero or below reads as 2 × 1024 × 1024 = 2097152 bytes, but the field
    ''' keeps what was set. MaxMediaSizeString returns the raw field, so after setting 0 it gives
    ''' "0" while this property gives 2097152.
    ''' </summary>
    Public Property MaxMediaSize() As Long
        Get
            If mlngMaxMediaSize > 0 Then
                Return mlngMaxMediaSize
            Else
                ' Use 2Mb as the default
                Return 2 * 1024 * 1024
            End If
        End Get
        Set(ByVal value As Long)
            mlngMaxMediaSize = value
        End Set
    End Property

    Public Property MaxMediaSizeString() As String
        Get
            Return Convert.ToString(mlngMaxMediaSize)
        End Get

        Set(ByVal value As String)
            ' Text that is not numeric stores 2097152 explicitly, so the field and MaxMediaSize
            ' then agree.
            If value IsNot Nothing AndAlso Utility.IsStringNumeric(value, Nothing) Then
                MaxMediaSize = Convert.ToInt32(value)
            Else
                MaxMediaSize = 2 * 1024 * 1024
            End If
        End Set
    End Property

    ''' <summary>
    ''' Until a value is assigned through this setter, the getter returns CachingSecurity. After the
    ''' first assignment the flag stays True, so later changes to CachingSecurity no longer affect
    ''' it.
    ''' </summary>
    Public Property StringCachingSecurity As IStorage.EnumCachingSecurity
        Get
            ' If StringCachingSecurity is defined, use that.  Otherwise
            ' use default
            If mblnStringCachingSecuritySet Then
                Return menumStringCachingSecurity
            Else
                Return CachingSecurity
            End If
        End Get
        Set(ByVal value As IStorage.EnumCachingSecurity)
            menumStringCachingSecurity = value
            mblnStringCachingSecuritySet = True
        End Set
    End Property

    Public Property StringCachingSecurityString As String
        Get
            ' Returns the effective value, so it shows CachingSecurity while no string-specific
            ' level has been set.
            Return Convert.ToString(CType(StringCachingSecurity, Integer))
        End Get

        Set(ByVal value As String)
            If value IsNot Nothing AndAlso Utility.IsStringNumeric(value, Nothing) Then
                StringCachingSecurity = CType(Convert.ToInt32(value), IStorage.EnumCachingSecurity)
            Else
                CachingSecurity = CType(0, IStorage.EnumCachingSecurity)
            End If
        End Set
    End Property

    ''' <summary>
    ''' ProcessMediaRequest checks this to choose between text/html and a content type derived from
    ''' the URID.
    ''' </summary>
    Public ReadOnly Property IsElementResource As Boolean
        Get
            Return mblnIsElementResource
        End Get
    End Property

    Public ReadOnly Property ContentType As String
        Get
            ' Returns "text/html" whenever ProcessMediaRequest has not stored a content type, or
            ' has stored an empty one.
            If (Not mstrContentType Is Nothing AndAlso mstrContentType.Length <> 0) Then
                Return mstrContentType
            Else
                Return "text/html"
            End If
        End Get
    End Property

    Public Property Storage As IStorage
        Get
            ' The storage object is built once, on first read, from the property values current at
            ' that moment. Later changes to those properties do not reach it unless they are
            ' copied over explicitly, as ProcessMediaRequest does with IgnoreCache and
            ' CheckAdminPassword does with AdminPassword.
            If mobjStorage Is Nothing Then

                mobjStorage = New Global.VELTADOR.Storage.Storage
                With mobjStorage
                    .ResourcesLocation = ResourceLocation
                    .ResourcesPrefix = ResourcePrefix
                    .ResourcesType = ResourceType
                    .ResultsLocation = ResultLocation
                    .ResultsPrefix = ResultPrefix
                    .ResultsType = ResultType
                    .ExternalKey = Utility.GEK()
                    .SupportPath = SupportPath
                    .CachingSecurity = CachingSecurity

                    'Propogate MaxMediaSize
                    .MaxMediaSize = MaxMediaSize
                    .ContainerMapping = ContainerMapping
                    .IgnoreCache = IgnoreCache

                    .ProgramID = ProgramID
                    .AdminPassword = Me.ContainerPassword

                    ' If we received a MediaUrl, override the MediaUrl in the Storage object
                    If Not String.IsNullOrEmpty(mstrMediaOverrideUrl) Then
                        ' When no override was given, the storage object keeps whatever MediaUrl
                        ' it has by default.
                        .MediaUrl = mstrMediaOverrideUrl
                    End If
                End With
            End If
            Return mobjStorage
        End Get
        Set(ByVal Value As IStorage)
            ' Assigning a storage object replaces the lazy build, and none of the settings above
            ' are copied onto it.
            mobjStorage = Value
        End Set
    End Property

    ''' <summary>
    ''' Indicates whether the media content is a string
    ''' </summary>
    Public ReadOnly Property IsMediaString() As Boolean
        Get
            ' Reflects the last ProcessMediaRequest call, which sets mblnIsStringData from what
            ' ProcessMedia reported.
            Return mblnIsStringData
        End Get
    End Property

    ''' <summary>
    ''' Property to determine whether delivery is Item Preview mode or not
    ''' </summary>
    Public Property ItemPreviewMode As Boolean
        Get
            Return mblnItemPreviewMode
        End Get
        Set(ByVal value As Boolean)
            mblnItemPreviewMode = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Returns True on success. Any exception is logged and then rethrown, and the navigator's
    ''' script control is released in every case. On success, the resolved media is left in
    ''' mbytBinaryData and the content type in mstrContentType.
    ''' </summary>
    Public Function ProcessMediaRequest() As Boolean

        Dim blnIsSecured As Boolean
        Dim blnIsString As Boolean
        Dim strEncryptedUrId As String = Nothing
        Dim strLanguage As String = Nothing

        Dim strResourceContainer As String = String.Empty
        Dim strResultContainer As String = String.Empty
        Dim strResourceTCCVersion As String = String.Empty

        Try

            ' Runs before the media is resolved so that Storage already has the admin password.
            ' False means no background-save check is made if a navigator has to be created.
            CheckAdminPassword(False)

            strLanguage = Me.Language

            ' For a sprite request, the container is split out of the original URID before the
            ' URID is rewritten. Then the last "_" segment is replaced with ".png", so
            ' "a_Sprite_b_3" becomes "a_Sprite_b.png".
            If URID.IndexOf("_Sprite_", System.StringComparison.Ordinal) >= 0 Then
                VELTADORUtility.SplitURID(URID, strResourceTCCVersion, strResourceContainer, "")
                Dim index = URID.LastIndexOf("_", StringComparison.Ordinal)
                URID = URID.Substring(0, index) & ".png"
            End If

            ' The URID as it stands here, after any sprite rewrite, is kept for the log messages
            ' and for working out the content type.
            strEncryptedUrId = URID
            VELTADORUtility.SplitURID(URID, strResourceTCCVersion, strResultContainer, "")

            ' For requests that are not sprites, the container split from the URID also serves as
            ' the resource container in the security check.
            If String.IsNullOrEmpty(strResourceContainer) Then
                strResourceContainer = strResultContainer
            End If


            ' ProcessMedia reports through its two ByRef flags whether the media is secured and
            ' whether it is string data. Both flags steer the caching decision below.
            mbytBinaryData = ProcessMedia(blnIsSecured, blnIsString)

            mblnIsStringData = blnIsString

            ' Copied again because Storage may have been built before IgnoreCache was set.
            Storage.IgnoreCache = Me.IgnoreCache


            ' Binary branch. Secured media forces level 2. Only level 0 leads to code validation
            ' below, while levels 1, 2 and 3 skip it.
            If Not blnIsString Then

                'Media is always secured, since we keep the Binary Data on the results object
                If blnIsSecured Then
                    CachingSecurity = CType(2, IStorage.EnumCachingSecurity)
                End If

                'This is the portion of the code the decrypts the URID and then
                'validates it against the CodeGuid (if passed) and then the code
                Select Case CachingSecurity
                    Case CType(1, IStorage.EnumCachingSecurity)
                        Exit Select
                    Case CType(2, IStorage.EnumCachingSecurity)
                        Exit Select
                    Case CType(3, IStorage.EnumCachingSecurity)
                        Exit Select

                    Case CType(0, IStorage.EnumCachingSecurity)

                        ' The validator gets the resource container, the language, CodeGUID and a
                        ' number. The number is ResultID, or the digits after the last "/" in
                        ' Code, which are then removed from the code. For example, Code "XYZ/42"
                        ' gives Number1 = 42 and the code "XYZ".
                        Dim objSecurity As Security = New Security()
                        Dim strCodeGUID As String = Me.CodeGUID
                        Dim strCode As String = Me.Code
                        Dim lngResultID As Long = Me.ResultID

                        With objSecurity
                            .EncryptionKey = EncryptionHelper.GetMultiPartEncryptionKey("Secured", "Links")
                            Dim intIndex As Integer = strCode.LastIndexOf("/", StringComparison.Ordinal)

                            .String1 = strResourceContainer
                            .String2 = strLanguage
                            .String3 = strCodeGUID
                            If intIndex = -1 Then
                                .Number1 = lngResultID
                            Else
                                ' A suffix that is not numeric makes Convert.ToInt32 throw before
                                ' mblnSecurityException is set, so the catch block logs it as an
                                ' Error rather than a FailureAudit.
                                .Number1 = Convert.ToInt32(strCode.Substring(intIndex + 1))
                                strCode = strCode.Substring(0, intIndex)
                            End If

                            .Factor1 = 0.25 'Typically 15 minutes for the Factor1
                            .Factor2 = 1.25 'Typically 75 minutes for the Factor2
                            If Not .ValidateCode(strCode, 5) Then
                                ' The flag is set before throwing so that the catch block logs the
                                ' failure as a FailureAudit instead of an Error.
                                mblnSecurityException = True
                                If HttpContext.Current IsNot Nothing Then
                                    With HttpContext.Current
                                        Throw New Exception("Security Violation from IP Address" & .Request.UserHostAddress _
                                                       & " with the following url request:" & .Request.Url.ToString())
                                    End With
                                End If
                            End If
                        End With

                    Case Else



                End Select
            Else

                ' String branch. Uncachable content forces level 0. Otherwise secured text uses
                ' level 2 and plain text uses StringCachingSecurity.
                If mblnHasUncachables Then
                    CachingSecurity = CType(0, IStorage.EnumCachingSecurity)
                Else

                    'Binary Data has to be cached due to being on the Results object, otherwise use string caching security
                    If blnIsSecured Then
                        CachingSecurity = CType(2, IStorage.EnumCachingSecurity)
                    Else 'Textual Data
                        CachingSecurity = StringCachingSecurity
                    End If

                End If

                If HttpContext.Current IsNot Nothing Then
                    ' Charset and ContentEncoding are both set so that the declared charset
                    ' matches the bytes written for text.
                    HttpContext.Current.Response.Charset = "utf-8"
                    HttpContext.Current.Response.ContentEncoding = Encoding.UTF8
                End If

            End If

            ' Element resources are always served as text/html. Anything else gets a content type
            ' worked out from the URID kept earlier.
            If (Not IsElementResource) Then
                'When it comes from TCC it us usually secured
                SetContentTypeFromURID(strEncryptedUrId)
            Else
                mstrContentType = "text/html"
            End If

            Return True

        Catch ex As Exception
            ' The event type depends on mblnSecurityException, and the source text includes the
            ' URID once it has been captured. A bare Throw rethrows the original exception with
            ' its stack trace.
            If strEncryptedUrId IsNot Nothing Then
                If Not mblnSecurityException Then
                    Utility.LogException("ProcessMediaRequest (" & strEncryptedUrId & ")", ex, EventLogEntryType.Error, 1001, mstrErrorLogMachineName)
                Else
                    Utility.LogException("ProcessMediaRequest (" & strEncryptedUrId & ")", ex, EventLogEntryType.FailureAudit, 1001, mstrErrorLogMachineName)
                End If
            Else
                If Not mblnSecurityException Then
                    Utility.LogException("ProcessMediaRequest", ex, EventLogEntryType.Error, 1001, mstrErrorLogMachineName)
                Else
                    Utility.LogException("ProcessMediaRequest", ex, EventLogEntryType.FailureAudit, 1001, mstrErrorLogMachineName)
                End If
            End If

            Throw

        Finally
            'Only one Navigator object command per navigator
            If mobjNavigator IsNot Nothing Then
                ' Runs on success as well as failure.
                mobjNavigator.ReleaseScriptControl()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the navigator only once. Later calls do nothing, so command properties changed after
    ''' the first call are not pushed to it.
    ''' </summary>
    Private Sub CreateNavigator(ByVal checkBackgroundSave As Boolean)
        If mobjNavigator Is Nothing Then


            mobjNavigator = New Navigator()

            With mobjNavigator

                ' Property used to know whether to check for a background save or not
                .CheckBackgroundSave = checkBackgroundSave

                ' Media
                .UserAgent = Me.UserAgent
                .MediaUrlOverride = Me.MediaUrlOverride

                ' Save Counter
                .PostedSaveCounter = Me.SaveCounter

                ' Error Log
                .ErrorLogMachineName = Me.ErrorLogMachineName


                ' Storage
                .RestrictedConnection = Me.RestrictedConnection

                .ValidationGuid = Me.ValidationGuid

                .ProgramID = Me.ProgramID
                .RemoveHideScoreReport = Me.RemoveHideScoreReport

                'Set Start command properties
                .IsStart = Me.IsStart
                ' Any non-zero StartError marks the navigator as a start error.
                .IsStartError = (Me.StartError <> 0)
                .FormID = Me.FormID
                .CustomOptions = Me.CustomOptions
                .ErrorUrl = ErrorUrl

                ' Timing
                .NavigationTime = NavigationTime
                .Html5Strict = Html5Strict
                .MetaIE = MetaIE

                ' Overrides
                .ForcedTestOptions = ForcedTestOptions
                .ForcedTestOverrides = ForcedTestOverrides

                ' Admin Password
                .UsesAdminPassword = UsesAdminPassword
                .ExtendableQueryString = Me.ExtendableQueryString
                ' Global Replacement UI
                If Me.IsStart AndAlso Not Me.IsRemoteStart Then
                    .ReplacementUI = Me.ReplacementUI
                End If
                ' An empty UIStyle is not copied, so the navigator keeps its own value.
                If UIStyle.Length > 0 Then
                    .UIStyle = UIStyle
                End If

                .ContainerVersion = ContainerVersion

                .IsCohortCommand = Me.IsCohortCommand

                ' With ResultID 0, the navigator gets the time factor and break count and no
                ' ResultID. With any other ResultID it gets the ResultID alone.
                If ResultID = 0 Then
                    .TimeFactor = mdblTimeFactor
                    ' Make sure that if both ResultID and NumBreaks are set
                    ' that ResultID wins over NumBreaks
                    .NumBreaks = mintNumBreaks
                End If

                If ResultID <> 0 Then .ResultID = ResultID
                .RetrieveAnnotations = UseAnnotations

                ' Reading Storage here builds the storage object if it does not exist yet. The
                ' resource, result and caching settings must therefore be final before the
                ' navigator is created.
                .StorageObject = Storage

                .RestartDisableTiming = Me.CompletedRestartDisableTiming
                .RestartInstruction = Me.CompletedRestartInstruction

                ' A test XML is handed over only when one has been loaded on the command.
                If mobjXMLTest IsNot Nothing Then .TestXml = mobjXMLTest

                ' For a command that is not a Start, the options are the command's own options
                ' ORed with the forced ones. In preview mode the base is the navigator's current
                ' value instead, and the omitted bits are then cleared. For example, a base of 5,
                ' forced 8 and omitted 1 give (5 Or 8) And Not 1 = 12.
                If Not IsStart Then
                    ' Only set the TestOptions and the TestOverrides in the Navigator if this is not a Start Command
                    If Not Me.ItemPreviewMode Then
                        .TestOptions = Me.TestOptions Or Me.ForcedTestOptions
                        .TestOverrides = Me.TestOverrides Or Me.ForcedTestOverrides
                    Else
                        .TestOptions = (.TestOptions Or Me.ForcedTestOptions) And Not Me.OmittedOptions
                        .TestOverrides = (.TestOverrides Or Me.ForcedTestOverrides) And Not Me.OmittedOverrides
                    End If
                    .Flags = Me.Flags
                End If

                ' Command properties are applied only to a Start that already has a result.
                If IsStart AndAlso ResultID <> 0 Then
                    ' Now Process any property commands
                    PublicUtility.ProcessCommandProperties(PropertiesXml, Me)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' On a Start that uses an admin password, the encrypted password is cached under
    ''' "Form_{FormID}_Admin" and handed to Storage. On any other command it is restored from
    ''' Storage, then from the cache, and finally from the result's FAP attribute.
    ''' </summary>
    Private Sub CheckAdminPassword(ByVal checkBackgroundSave As Boolean)
        If IsStart AndAlso UsesAdminPassword Then
            If Not String.IsNullOrEmpty(ContainerPassword) AndAlso HttpContext.Current IsNot Nothing Then
                Dim objCache As Cache = HttpContext.Current.Cache
                If objCache IsNot Nothing Then
                    Dim strKey As String = String.Format("Form_{0}_Admin", FormID)
                    ' The value is inserted only when the key is missing, so the first password
                    ' cached for a FormID stays until the cache evicts it. A later Start with a
                    ' different password does not replace it.
                    If objCache(strKey) Is Nothing Then
                        objCache.Insert(strKey, EncryptionHelper.BytesToString(Encryption.Encrypt(EncryptionHelper.StringToBytes(ContainerPassword), "Blowfish", fk_priv)))
                    End If
                End If
            End If
            ' Every Start that uses an admin password sets the password on Storage, even when it
            ' is empty or when there is no HttpContext.
            Storage.AdminPassword = ContainerPassword
        ElseIf Not IsStart AndAlso UsesAdminPassword Then
            ' When Storage holds no password, the cached one is used. If the cache has no
            ' entry either, the password is reloaded from the result.
            If (Not Storage.IsAdminPasswordSet) Then
                Dim objCache As Cache = HttpContext.Current.Cache
                If objCache IsNot Nothing Then
                    Dim strKey As String = String.Format("Form_{0}_Admin", FormID)
                    Dim objAdminPassword As Object = objCache(strKey)
                    If objAdminPassword IsNot Nothing Then
                        ' The cached text is decrypted with the same algorithm and key used to
                        ' store it. The result is written to both ContainerPassword and Storage,
                        ' which also skips the result lookup below.
                        Dim strAdminPassword As String = EncryptionHelper.BytesToString(Encryption.Decrypt(EncryptionHelper.StringToBytes(CStr(objAdminPassword)), "Blowfish", fk_priv))
                        ContainerPassword = strAdminPassword
                        Storage.AdminPassword = strAdminPassword
                    End If
                End If
            End If
            ' Checked again so that the result lookup happens only when neither Storage nor the
            ' cache supplied a password.
            If (Not Storage.IsAdminPasswordSet) Then

                ' Set the Admin Password from the Result
                CreateNavigator(checkBackgroundSave)

                ' With no password on Storage or in the cache, it is reloaded from the result's FAP
                ' attribute. A missing attribute yields an empty password, which is then
                ' applied and cached as is.
                Dim strAdminPassword As String = VELTADORUtility.GetAttributeValue(mobjNavigator.ResultXml.DocumentElement, "FAP", "")
                ContainerPassword = strAdminPassword
                Storage.AdminPassword = strAdminPassword

                ' Store the Admin Password (if available)
                Dim objCache As Cache = HttpContext.Current.Cache
                ' The password read from the result is cached under the same key as on the Start
                ' path, unless an entry already exists.
                If objCache IsNot Nothing Then
                    Dim strKey As String = String.Format("Form_{0}_Admin", FormID)
                    If objCache(strKey) Is Nothing Then
                        objCache.Insert(strKey, EncryptionHelper.BytesToString(Encryption.Encrypt(EncryptionHelper.StringToBytes(ContainerPassword), "Blowfish", fk_priv)))
                    End If
                End If
            End If
        End If
    End Sub
End Class
