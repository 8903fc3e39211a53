Imports ITS.Scripting
Imports ITS.TagParsing
''' <summary>
''' This class is used for handling callback events from the TagParsing object, and used to
''' generate an output width all the ITS:\ frames replaced with URLs from the database.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class FrameTagHandler : Implements ITagHandler

    'This handles all of the possible tags within the html of an ITS course

    'The tags to prase should be a list of comma separated tags
    Private Const TAGNAME_FRAME As String = "FRAME"
    Private Const TAGNAME_FRAMESET As String = "FRAMESET"
    Private Const TAGNAME_FRAMESET_END As String = "/FRAMESET"
    Private Const TAGNAME_IFRAME As String = "IFRAME"
    Private Const TAGNAME_SCRIPT As String = "SCRIPT"
    Private Const TAGNAME_SCRIPT_END As String = "/SCRIPT"
    Private Const TAGNAME_STYLE As String = "STYLE"
    Private Const TAGNAME_STYLE_END As String = "/STYLE"
    Private Const TAGNAME_HTML As String = "HTML"
    Private Const TAGNAME_CONDITIONAL As String = "CONDITIONAL"
    Private Const TAGNAME_CONDITIONAL_END As String = "/CONDITIONAL"
    Private Const TAGNAME_HTMLSCRIPT As String = "HTMLSCRIPT"
    Private Const TAGNAME_HTMLSCRIPT_END As String = "/HTMLSCRIPT"
    Private Const TAGNAME_VARIABLE As String = "VARIABLE"
    Private Const TAGNAME_VARIABLE_END As String = "/VARIABLE"
    Private Const TAGNAME_LINK As String = "LINK"
    Private Const TAGNAME_LINK_END As String = "/LINK"
    Private Const TAGNAME_BODY As String = "BODY"
    Private Const TAGNAME_BODY_END As String = "/BODY"

    ''' <summary>
    ''' This list is assigned to the parser's TagsToParse when the parser is set in
    ''' TagParserReference.
    ''' </summary>
    Private Const TAGS_TO_PARSE As String = "FRAME,FRAMESET,IFRAME,SCRIPT,STYLE,LINK,BODY,HTML,CONDITIONAL,HTMLSCRIPT,VARIABLE"

    Private Const FRAME_COMMAND_TEXT As String = "veltador.aspx?cmd=frame&urid="
    Private Const ITEM_COMMAND_TEXT As String = "veltador.aspx?cmd=item"
    Private Const PROCTOR_FRAME_COMMAND_TEXT As String = "veltador.aspx?cmd=display&urid="

    Public Enum ProctorLedNavigationLocation
        None
        Proctor
        Student
    End Enum

#Region " Private Members "
    Private mstrFrameHTML As System.Text.StringBuilder
    Private mstrFrameURID As String
    Private mstrPassageURID As String
    Private mstrProctorFrameURID As String
    Private mstrURID As String
    Private mstrLanguage As String
    Private mblnIgnoreURLPars As Boolean
    Private mblnIsReview As Boolean
    Private mobjParser As ITS.TagParsing.TagParser
    Private mblnIgnoreITSProtocolParsing As Boolean
    Private mstrQueryStringData As String = String.Empty

    'Objects passed into this class for processing conditional and variables
    Private mobjStorage As Storage.IStorage
    Private mobjNavigator As Navigator

    'Test options, containing TestMasterAttributes plus they come down from the configuraiton
    Private mlngTestOptions As Long

    Private mstrUserAgent As String
    'User's VELTADOR Version - used to build media url
    Private mstrContainerVersion As String

    'Does the condition parsing determine not to process
    Private mblnConditionalPreventsProcessing As Boolean = False
    Private menumCachingSecurityLevel As VELTADOR.Storage.IStorage.EnumCachingSecurity = VELTADOR.Storage.IStorage.EnumCachingSecurity.High
#End Region

#Region " Properties "

    Public Property UserAgent() As String
        Get
            Return mstrUserAgent
        End Get
        Set(ByVal value As String)
            mstrUserAgent = value
        End Set
    End Property

    Public WriteOnly Property TestOptions() As Long
        Set(ByVal Value As Long)
            mlngTestOptions = Value
        End Set
    End Property

    Public WriteOnly Property StorageObject() As Storage.IStorage
        Set(ByVal Value As Storage.IStorage)
            mobjStorage = Value
            If mobjStorage IsNot Nothing Then
                ' The caching level is read once, when the storage is assigned. Without
                ' storage, the XML default stays in effect.
                menumCachingSecurityLevel = mobjStorage.CachingSecurity
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the object which contains variables, and processes
    ''' conditional in the current document
    ''' </summary>
    ''' <value>The Navigator Object</value>
    ''' <remarks>Should be the same Navigator object that is 
    ''' passed in for page processing</remarks>
    Public WriteOnly Property NavigatorObject() As Navigator
        Set(ByVal Value As Navigator)
            mobjNavigator = Value
        End Set
    End Property

    ''' <summary>
    ''' Use to set the actual parsing arguments, only necessary because the 
    ''' MS parsing object actually evaluates what the caller path is before
    ''' this code gets run
    ''' </summary>
    ''' <value>The query string passed to this page</value>
    Public Property QueryStringData() As String
        Get
            Return mstrQueryStringData
        End Get
        Set(Value As String)
            mstrQueryStringData = Value
        End Set
    End Property

    ''' <summary>
    ''' Passes to the parse process what version delivery is processing, mainly
    ''' used for making links to media
    ''' </summary>
    ''' <value>a version number</value>
    ''' <remarks>Thie version number is created from the user agent
    ''' and has nothing to do with the files user has locally</remarks>
    Public Property ContainerVersion() As String
        Get
            Return mstrContainerVersion
        End Get
        Set(Value As String)
            mstrContainerVersion = Value
        End Set
    End Property

    Public Property IgnoreITSProtocolParsing() As Boolean
        Get
            Return Me.mblnIgnoreITSProtocolParsing
        End Get
        Set(ByVal Value As Boolean)
            Me.mblnIgnoreITSProtocolParsing = Value
        End Set
    End Property

    Public ReadOnly Property ParsedFrame() As String
        Get
            ' Throws until BeginDocument has created the buffer.
            Return mstrFrameHTML.ToString
        End Get
    End Property

    Public Property URID() As String
        Get
            Return mstrURID
        End Get
        Set(ByVal Value As String)
            mstrURID = Value
        End Set
    End Property

    Public Property FrameURID() As String
        Get
            If Not mstrFrameURID Is Nothing Then
                Return mstrFrameURID
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            mstrFrameURID = Value
        End Set
    End Property

    Public Property ProctorFrameURID() As String
        Get
            If Not mstrProctorFrameURID Is Nothing Then
                Return mstrProctorFrameURID
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            mstrProctorFrameURID = Value
        End Set
    End Property

    Public Property PassageURID() As String
        Get
            If Not mstrPassageURID Is Nothing Then
                Return mstrPassageURID
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            mstrPassageURID = Value
        End Set
    End Property

    Public Property Language() As String
        Get
            If Not mstrLanguage Is Nothing AndAlso mstrLanguage.Length > 0 Then
                Return mstrLanguage
            Else
                ' The ENU default applies only where this property is read. BeginTag and most
                ' URLs use mstrLanguage directly.
                Return "ENU"
            End If
        End Get
        Set(ByVal Value As String)
            mstrLanguage = Value
        End Set
    End Property

    Public Property IgnoreURLParse() As Boolean
        Get
            Return mblnIgnoreURLPars
        End Get
        Set(ByVal Value As Boolean)
            mblnIgnoreURLPars = Value
        End Set
    End Property

    Public Property IsReview() As Boolean
        Get
            Return mblnIsReview
        End Get
        Set(ByVal Value As Boolean)
            mblnIsReview = Value
        End Set
    End Property

#End Region

    Public Sub BeginDocument() Implements ITagHandler.BeginDocument
        ' The buffer and the conditional flag are reset for each document.
        mstrFrameHTML = New System.Text.StringBuilder
        mblnConditionalPreventsProcessing = False
    End Sub

    'Percent-encodes the characters that are not valid inside a URL written into markup or script
    Private Shared Function EscapeUrlValue(ByVal strValue As String) As String
        If String.IsNullOrEmpty(strValue) Then
            Return strValue
        End If
        Dim objBuilder As New System.Text.StringBuilder(strValue.Length)
        For Each chrValue As Char In strValue
            Select Case chrValue
                Case """"c, "'"c, "<"c, ">"c, "\"c, "`"c
                    objBuilder.Append(Uri.EscapeDataString(chrValue.ToString()))
                Case Else
                    If Char.IsControl(chrValue) OrElse Char.IsWhiteSpace(chrValue) Then
                        objBuilder.Append(Uri.EscapeDataString(chrValue.ToString()))
                    Else
                        objBuilder.Append(chrValue)
                    End If
            End Select
        Next
        Return objBuilder.ToString()
    End Function

    'Sets up the FramesetOnLoad by adding the appropriate quotes (single or double, based )
    'to the element onload="VELTADORFramesetAction();", or onload='VELTADORFramesetAction()' if the 
    'existing code uses double quotes
    Private Function GetFramesetOnLoad(ByVal strTagName As String, ByVal strCurrentValue As String) As String
        Dim objStringBuilder As New System.Text.StringBuilder()
        Dim blnIs__SingleQuoteUsed As Boolean = False

        ' Single quotes wrap the attribute only when the existing value is non-empty and has
        ' no apostrophe. An empty value, or one containing an apostrophe, gets double quotes.
        ' For example, init() becomes onload='init();if( typeof VELTADORFramesetAction ==
        ' "function" ) VELTADORFramesetAction();'.
        If strCurrentValue IsNot Nothing AndAlso strCurrentValue.Length > 0 AndAlso strCurrentValue.IndexOf("'", StringComparison.Ordinal) = -1 Then
            blnIs__SingleQuoteUsed = True
        End If

        With objStringBuilder
            .Append(strTagName)
            .Append("=")

            If blnIs__SingleQuoteUsed Then
                .Append("'")
            Else
                .Append("""")
            End If

            .Append(strCurrentValue)
            ' A semicolon is added unless the value already ends with one, so the appended
            ' call stays a separate statement.
            If Not strCurrentValue Is Nothing AndAlso strCurrentValue.Length > 0 AndAlso strCurrentValue(strCurrentValue.Length - 1) <> ";"c Then
                .Append(";")
            End If
            ' The typeof guard means a page without the function does not raise a script
            ' error. Mobile user agents call VELTADORMobileFramesetAction instead.
            If Not Utility.IsITSMobile(UserAgent) Then
                If blnIs__SingleQuoteUsed Then
                    .Append("if( typeof VELTADORFramesetAction == ""function"" ) VELTADORFramesetAction();")
                Else
                    .Append("if( typeof VELTADORFramesetAction == 'function' ) VELTADORFramesetAction();")
                End If

            Else
                If blnIs__SingleQuoteUsed Then
                    .Append("if( typeof VELTADORMobileFramesetAction == ""function"" ) VELTADORMobileFramesetAction();")
                Else
                    .Append("if( typeof VELTADORMobileFramesetAction == 'function' ) VELTADORMobileFramesetAction();")
                End If
            End If
            If blnIs__SingleQuoteUsed Then
                .Append("'")
            Else
                .Append("""")
            End If
        End With
        Return objStringBuilder.ToString
    End Function

    Public Sub BeginTag(ByVal strTagname As String, _
                    ByVal strHTML As String) Implements ITagHandler.BeginTag
        Dim blnFoundAtLeastOneITSVariable As Boolean
        Dim intAttributeCount As Integer
        Dim i As Integer
        Select Case strTagname.ToUpperInvariant
            Case TAGNAME_HTML
                ' The tag is rebuilt only when LANG is absent. Attributes are re-emitted in
                ' their original order using the parser's 1-based indexes.
                If Not mobjParser.AttributePresent("LANG") Then
                    intAttributeCount = mobjParser.AttributeCount
                    AppendToFrame("<")
                    AppendToFrame(strTagname)
                    For i = 1 To intAttributeCount
                        AppendToFrame(" ")
                        AppendToFrame(mobjParser.AttributeHTML(i))
                    Next
                    AppendToFrame(" lang=""")
                    AppendToFrame(PublicUtility.ConvertThreeLetterLanguageToTwoLetterISOLanguageName(mstrLanguage))
                    AppendToFrame(""">")
                Else
                    AppendToFrame(strHTML)
                End If
            Case TAGNAME_FRAME, TAGNAME_IFRAME
                If IgnoreITSProtocolParsing = False Then
                    AppendToFrame(strHTML.Replace("its://ITSElementDisplay", "veltador.aspx?cmd=item&data=" & EscapeUrlValue(QueryStringData)).Replace("its://", "veltador.aspx?cmd=display&data=" & EscapeUrlValue(QueryStringData) & "&language=" & EscapeUrlValue(mstrLanguage) & "&urid=").Replace("\"c, "/"c))
                Else
                    AppendToFrame(strHTML)
                End If
            Case TAGNAME_LINK, TAGNAME_SCRIPT, TAGNAME_STYLE
                If IgnoreITSProtocolParsing = False Then
                    blnFoundAtLeastOneITSVariable = False

                    ' Unlike CONDITIONAL, this path needs mobjNavigator and mobjStorage to be
                    ' set. The hash is URL-encoded into the ck parameter.
                    Dim strConditionalHash As String = (Utility.GetConditionalHtmlCacheKeys(mobjNavigator.TestOptions, mobjNavigator.UIStyle, UserAgent, mobjNavigator.QueryOptions, mobjNavigator.TestOverrides, mobjNavigator.DeliveryModes, mobjNavigator.ConfiguredTools))

                    If mobjParser.AttributeValue("SRC").StartsWith("its://", StringComparison.Ordinal) Then
                        Dim strCourseRelativePath As String = mobjParser.AttributeValue("SRC").Substring(6).Replace("\"c, "/"c)
                        ' The return value is discarded. The call is made only so it can set
                        ' blnFoundAtLeastOneITSVariable for the branch below.
                        mobjStorage.GetStringAttribute(strCourseRelativePath, mstrLanguage, blnFoundAtLeastOneITSVariable)

                        ' With Signature caching, or when variables were found, data= carries
                        ' the program ID instead of the query string, and AUC=1 is added.
                        If menumCachingSecurityLevel = Storage.IStorage.EnumCachingSecurity.Unsecure OrElse blnFoundAtLeastOneITSVariable Then
                            AppendToFrame(strHTML.Replace("its://", "itdmedia.aspx?data=" & mobjStorage.ProgramID.ToString & "&cv=" & EscapeUrlValue(ContainerVersion) & "&programid=" & mobjStorage.ProgramID.ToString & "&language=" & EscapeUrlValue(mstrLanguage) & "&ck=" & System.Web.HttpUtility.UrlEncode(strConditionalHash) & "&AUC=1&urid=").Replace("\"c, "/"c))
                        Else
                            AppendToFrame(strHTML.Replace("its://", "itdmedia.aspx?data=" & EscapeUrlValue(QueryStringData) & "&cv=" & EscapeUrlValue(ContainerVersion) & "&programid=" & mobjStorage.ProgramID.ToString & "&language=" & EscapeUrlValue(mstrLanguage) & "&ck=" & System.Web.HttpUtility.UrlEncode(strConditionalHash) & "&urid=").Replace("\"c, "/"c))
                        End If
                    Else
                        AppendToFrame(strHTML.Replace("its://", "itdmedia.aspx?data=" & EscapeUrlValue(QueryStringData) & "&cv=" & EscapeUrlValue(ContainerVersion) & "&programid=" & mobjStorage.ProgramID.ToString & "&language=" & EscapeUrlValue(mstrLanguage) & "&ck=" & System.Web.HttpUtility.UrlEncode(strConditionalHash) & "&urid=").Replace("\"c, "/"c))
                    End If
                Else
                    AppendToFrame(strHTML)
                End If
            Case TAGNAME_BODY
                Dim intAttributeCountBody As Integer = mobjParser.AttributeCount
                Dim blnFoundOnLoadAttribute As Boolean = False

                ' The tag name is written as "<BODY" in upper case. Every ONLOAD attribute is
                ' wrapped, whatever its case. When none exists, an onLoad attribute is added.
                AppendToFrame("<BODY")

                For i = 1 To intAttributeCountBody
                    AppendToFrame(" ")
                    If String.Compare(mobjParser.AttributeName(i), "ONLOAD", StringComparison.OrdinalIgnoreCase) <> 0 Then
                        AppendToFrame(mobjParser.AttributeHTML(i))
                    Else
                        AppendToFrame(GetFramesetOnLoad(mobjParser.AttributeName(i), mobjParser.AttributeValue(i)))
                        blnFoundOnLoadAttribute = True
                    End If
                Next

                'Even if the BODY does not have an ONLOAD attribute specification, we will add one to run the VELTADORFramesetAction
                If blnFoundOnLoadAttribute = False Then
                    AppendToFrame(" ")
                    ' With an empty value, this produces onLoad="if( typeof VELTADORFramesetAction
                    ' == 'function' ) VELTADORFramesetAction();".
                    AppendToFrame(GetFramesetOnLoad("onLoad", ""))
                End If
                AppendToFrame(">")

            Case TAGNAME_FRAMESET
                Dim intAttributeCountFrameset As Integer = mobjParser.AttributeCount
                Dim blnFoundOnLoadAttributeForFramesets As Boolean = False

                AppendToFrame("<FRAMESET")

                For i = 1 To intAttributeCountFrameset
                    AppendToFrame(" ")
                    If String.Compare(mobjParser.AttributeName(i), "ONLOAD", StringComparison.OrdinalIgnoreCase) <> 0 Then
                        AppendToFrame(mobjParser.AttributeHTML(i))
                    Else
                        AppendToFrame(GetFramesetOnLoad(mobjParser.AttributeName(i), mobjParser.AttributeValue(i)))
                        blnFoundOnLoadAttributeForFramesets = True
                    End If
                Next

                'Even if the FRAMESET does not have an ONLOAD attribute specification, we will add one to run the VELTADORFramesetAction
                If blnFoundOnLoadAttributeForFramesets = False Then
                    AppendToFrame(" ")
                    AppendToFrame(GetFramesetOnLoad("onLoad", ""))
                End If
                AppendToFrame(">")

            Case TAGNAME_CONDITIONAL
                ' Without a Navigator the block is always hidden. Nesting is not tracked: an
                ' inner CONDITIONAL sets the flag again, and the first /CONDITIONAL turns
                ' output back on even inside an outer false block.
                If mobjNavigator IsNot Nothing AndAlso _
                mobjNavigator.ProcessConditional(mobjParser.AttributeValue("Condition"), Nothing) Then
                    'If the conditional return true, we can process the string as usual
                    mblnConditionalPreventsProcessing = False
                Else
                    'If the conditional returns false, then we should not append the text to the compiled standard
                    'frame html
                    mblnConditionalPreventsProcessing = True
                End If

            Case TAGNAME_HTMLSCRIPT
                'Process HTML in the script
                AppendToFrame(RunGetHTMLScript())

            Case TAGNAME_VARIABLE
                'Retrieves the variable value and appends it

                'Gets script or name from the VARIABLE tag
                With mobjParser
                    Dim strVariableName As String = .AttributeValue("SCRIPT")

                    'If script is not set, fall back to name
                    If (String.IsNullOrEmpty(strVariableName)) Then
                        strVariableName = .AttributeValue("NAME")
                    End If

                    'The login page can't process variables like the testmaster.  We will use a special
                    'VELTADORClient function to replace the testmaster variable on the login page
                    If (Not strVariableName.Equals("TESTMASTER", StringComparison.OrdinalIgnoreCase)) Then

                        Try
                            strVariableName = mobjNavigator.ProcessVariable(strVariableName, Nothing)
                        Catch ex As Exception
                            ' The failure surfaces as "name: message"; the original exception
                            ' is not attached.
                            Throw New System.Exception(strVariableName & ": " & ex.Message)
                        End Try

                        ' An empty result appends nothing.
                        If strVariableName.Length <> 0 Then
                            AppendToFrame(strVariableName)
                        End If
                    End If
                End With

            Case Else
                AppendToFrame(strHTML)
        End Select
    End Sub

    ' This function is called when the tag handler encounters an HTMLSCRIPT tag.  It is reposible
    ' for retrieving the javascript source could to be run, as well as processing any arguments 
    ' that are given
    Private Function RunGetHTMLScript() As String
        Dim strScriptLanguage As String = Nothing
        Dim strScriptSource As String = Nothing
        Dim strScriptItem As String = Nothing
        Dim strScriptCode As String = Nothing

        Dim objScriptEngine As ScriptEngine = Nothing

        Try
            With mobjParser
                ' When running a file, we can have different languages, so language
                ' needs to be initialized from the parser, a file allows no language
                ' to be a attribute specified.  Also both can't be specified
                strScriptLanguage = .AttributeValue("Language")
                strScriptSource = .AttributeValue("SRC")
                strScriptItem = .AttributeValue("Parameter")
            End With

            ' Without SRC nothing runs and an empty string is returned. The vbscript default
            ' below applies only when SRC is given.
            If Not String.IsNullOrEmpty(strScriptSource) Then
                ' Take the protocol off of the Script source before reading the 
                ' file out of the database.
                If strScriptSource.StartsWith("its://", StringComparison.Ordinal) Then
                    ' Only the prefix is removed. Backslashes are not converted here, unlike
                    ' the LINK/SCRIPT/STYLE path.
                    strScriptSource = strScriptSource.Remove(0, 6)
                End If

                ' This code gets the script such that it can be run through the engine.
                strScriptCode = mobjStorage.GetString(strScriptSource, mstrLanguage)

                ' If the language is blank (passed as ""), assume its VBScript (for 5.X mostly)
                If String.IsNullOrEmpty(strScriptLanguage) Then
                    strScriptLanguage = "vbscript"
                End If

                ' Initializes the script engine, and sets the global item so the script
                ' can have access to the variables present
                objScriptEngine = New ScriptEngine(strScriptLanguage.ToLowerInvariant)
                ' The script sees the navigator's variables under the global name
                ' ScriptVariables.
                objScriptEngine.SetGlobalItem("ScriptVariables", mobjNavigator.ScriptingObject)

                ' Most cases should run the code directly to output the tag
                ' But if it is not, we should print nothing to the frame,
                ' instead of printing tags and errors in the frame.
                If Not String.IsNullOrEmpty(strScriptCode) Then
                    ' GetHTML receives the Parameter attribute. A non-string result fails the
                    ' DirectCast and is rethrown by the general catch.
                    Return DirectCast(objScriptEngine.Parse(strScriptCode).CallMethod("GetHTML", strScriptItem), String)
                End If

            End If
            Return String.Empty

            'Catches errors for specific script problems that are likely coming from the script
            'itself.
        Catch ex As ITS.Scripting.ScriptException

            'Throw a more helpful error message
            Dim objStringBuilder As New System.Text.StringBuilder
            objStringBuilder.Append("RunGetHTMLScript Script Error")
            objStringBuilder.Append(Utility.NewLine)
            objStringBuilder.Append(Utility.NewLine)
            objStringBuilder.Append(Utility.TabChar)
            objStringBuilder.Append("Number: ")
            objStringBuilder.Append(ex.Number)
            objStringBuilder.Append(Utility.NewLine)
            objStringBuilder.Append(Utility.TabChar)
            objStringBuilder.Append("Source: ")
            objStringBuilder.Append(ex.Source)
            objStringBuilder.Append(Utility.NewLine)
            objStringBuilder.Append(Utility.TabChar)
            objStringBuilder.Append("Description: ")
            objStringBuilder.Append(ex.Description)
            objStringBuilder.Append(Utility.NewLine)
            objStringBuilder.Append(Utility.TabChar)
            objStringBuilder.Append("Line: ")
            objStringBuilder.Append(ex.Line)
            objStringBuilder.Append(Utility.NewLine)
            objStringBuilder.Append(Utility.TabChar)
            objStringBuilder.Append("Column: ")
            objStringBuilder.Append(ex.Column)
            objStringBuilder.Append(Utility.NewLine)
            objStringBuilder.Append(Utility.TabChar)
            objStringBuilder.Append("Text: ")
            objStringBuilder.Append(ex.Text)
            objStringBuilder.Append(Utility.NewLine)

            'Throw a system exception
            Throw New System.Exception(objStringBuilder.ToString(), ex)

            ' If any of the other errors, reraise the error to get handled
            ' by the application's error handler.
        Catch ex As System.Exception
            ' Throw alone keeps the original stack trace.
            Throw

            ' Always dispose of the script engine
        Finally
            ' This also runs when the Try returns early, so the engine is disposed on every
            ' path.
            If Not objScriptEngine Is Nothing Then
                objScriptEngine.Dispose()
            End If
        End Try

    End Function

    Private Sub AppendToFrame(ByVal stringToAppend As String)
        ' All output passes through this gate. While a condition is false, HTMLSCRIPT scripts
        ' and VARIABLE lookups still run; only their text is dropped.
        If mblnConditionalPreventsProcessing = False Then
            mstrFrameHTML.Append(stringToAppend)
        End If
    End Sub

    Public Sub Characters(ByVal strCharacters As String) Implements ITagHandler.Characters
        AppendToFrame(strCharacters)
    End Sub

    Public Sub EndDocument() Implements ITagHandler.EndDocument
        Dim objStringBuilder As System.Text.StringBuilder = mstrFrameHTML
        Dim strData As String = EscapeUrlValue(QueryStringData)
        ' The unset-language case differs by placeholder: strLanguageValue gives an empty
        ' language=, while strLanguageOrDefault gives ENU.
        Dim strLanguageValue As String = EscapeUrlValue(mstrLanguage)
        Dim strLanguageOrDefault As String = EscapeUrlValue(Language)
        ' IgnoreURLParse only skips %URL% and %PASSAGE%. The hidden frame, instruction,
        ' simulation and proctor placeholders are still replaced. StringBuilder.Replace
        ' replaces every occurrence.
        If IgnoreURLParse = False Then
            If FrameURID.Length > 0 AndAlso IsReview = False Then
                ' FRAME_COMMAND_TEXT ends in "&urid=", so FrameURID follows it directly. For
                ' example, FrameURID "F1", data "a b" and an unset language give
                ' "veltador.aspx?cmd=frame&urid=F1&data=a%20b&language=ENU".
                objStringBuilder.Replace("%URL%", (FRAME_COMMAND_TEXT & FrameURID & "&data=" & strData & "&language=" & strLanguageOrDefault))
            Else
                objStringBuilder.Replace("%URL%", (ITEM_COMMAND_TEXT & "&data=" & strData & "&language=" & strLanguageOrDefault))
            End If
            ' An empty PassageURID leaves %PASSAGE% in the output unchanged.
            If PassageURID.Length > 0 Then objStringBuilder.Replace("%PASSAGE%", ("veltador.aspx?cmd=display&data=" & strData & "&language=" & strLanguageValue & "&urid=" & PassageURID))
        End If
        'Replace the hidden frame URL
        objStringBuilder.Replace("%HIDDENFRAME%", ("veltador.aspx?cmd=hidden&data=" & strData & "&language=" & strLanguageValue))
        ' URID has no null fallback, unlike the other URID properties, so it must be set
        ' before EndDocument runs.
        If URID.Length > 0 Then
            objStringBuilder.Replace("%INSTRUCTIONS%", ("veltador.aspx?cmd=instruction&data=" & strData & "&language=" & strLanguageValue & "&urid=" & URID))
            objStringBuilder.Replace("%SIMULATION%", ("veltador.aspx?cmd=simulation&data=" & strData & "&language=" & strLanguageValue & "&urid=" & URID))
        End If
        If ProctorFrameURID.Length > 0 Then objStringBuilder.Replace("%PROCTORFRAME%", (PROCTOR_FRAME_COMMAND_TEXT & ProctorFrameURID & "&data=" & strData & "&language=" & strLanguageOrDefault))
        objStringBuilder = Nothing
    End Sub

    Public Sub EndTag(ByVal strTagname As String, ByVal strHTML As String) Implements ITagHandler.EndTag

        Select Case strTagname.ToUpperInvariant
            Case TAGNAME_CONDITIONAL_END
                'End of hidden block
                mblnConditionalPreventsProcessing = False
            Case Else
                If Not mblnConditionalPreventsProcessing Then
                    AppendToFrame(strHTML)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Sets the Tag Parser object into this object, inits the tags to parse
    ''' </summary>
    Public WriteOnly Property TagParserReference() As ITS.TagParsing.TagParser Implements ITS.TagParsing.ITagHandler.TagParserReference
        Set(ByVal Value As ITS.TagParsing.TagParser)
            mobjParser = Value
            If Value IsNot Nothing Then
                'Only initialize the tags to parse once the Tag Parser is set
                mobjParser.TagsToParse = FrameTagHandler.TAGS_TO_PARSE
            End If
        End Set
    End Property

End Class
