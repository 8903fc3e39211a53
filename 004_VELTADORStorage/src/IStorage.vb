' Holds the storage settings of a delivery session, such as resource and result locations, file
' prefixes, a container-to-file mapping, the program ID and a media URL template, and turns them
' into resource file paths and media URLs. It also declares, as MustOverride members, the reading
' and saving of tests, resources, media, results, essays, surveys, adaptive selections and proctor
' navigation, which a derived class supplies. The path methods read only the fields set through
' the properties, so a caller sets ResourcesLocation, ResourcesPrefix, SupportPath,
' ContainerMapping and ProgramID before resolving a container. Setting ResultsLocation also fills
' ResultTableName, and a few Overridable members return defaults that derived classes may replace.
' ShallowCopy duplicates a configured instance.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Xml
Imports BRIDATOR.Data.DataAccess.SQL
Imports BRIDATOR.Data.TypeInfo
Imports System.IO
Imports System.Web

''' <summary>
''' Declared MustInherit because its data-access members are MustOverride; a derived class must
''' implement them before it can be created, while the configuration state and path logic here are
''' shared by all derived classes.
''' </summary>
Public MustInherit Class IStorage

#Region "Declarations"
   Private Const MODULE_NAME As String = "IStorage"
   ''' <summary>
   ''' Container ID that GetResourceLocation and GetInstitutionResourceLocation resolve under
   ''' SupportPath instead of ResourcesLocation and ResourcesPrefix; the comparison is ordinal, so
   ''' case must match exactly.
   ''' </summary>
   Private Const DEFAULT_USERINTERFACE As String = "DefaultUserInterface"
   ''' <summary>
   ''' Assigned to the table name by the ResultsLocation setter, so ResultTableName stays Nothing
   ''' until ResultsLocation has been set once.
   ''' </summary>
   Private Const RESULT_TABLE As String = "Results"

   ' Storage information
   Private menumResourcesType As EnumStorageLocation
   ''' <summary>
   ''' Storage kinds for results and, in the field above, resources; the base class only stores
   ''' them, and its path methods do not consult them.
   ''' </summary>
   Private menumResultsType As EnumStorageLocation
   Private menumCachingSecurity As EnumCachingSecurity
   ''' <summary>
   ''' Raw value behind MaxMediaSize; zero or a negative number makes the getter fall back to its
   ''' default instead.
   ''' </summary>
   Private mlngMaxMediaSize As Long
   ''' <summary>
   ''' Unlike the two location fields, its setter adds no trailing backslash; the path methods
   ''' insert one themselves when they join it with a file name.
   ''' </summary>
   Private mstrSupportPath As String
   ''' <summary>
   ''' Holds either a folder ending in a backslash or an unchanged connection string, as decided by
   ''' the ResourcesLocation setter; file names are appended directly to it.
   ''' </summary>
   Private mstrResourcesLocation As String
   ''' <summary>
   ''' Starts empty and its setter turns Nothing into empty, so concatenation in the path methods
   ''' never sees Nothing here.
   ''' </summary>
   Private mstrResourcesPrefix As String = String.Empty
   Private mstrResultsLocation As String
   ''' <summary>
   ''' Unlike ResourcesPrefix this starts as Nothing; its getter returns Nothing until the setter
   ''' runs, after which it is never Nothing.
   ''' </summary>
   Private mstrResultsPrefix As String
   ''' <summary>
   ''' Container mapping text: entries separated by semicolons, each written as "name:file". Both
   ''' path methods read it; Nothing or empty turns mapping off.
   ''' </summary>
   Private mstrContainers As String
   ' Results Table
   Private mstrTableName As String
   ''' <summary>
   ''' Protected so derived classes can read the flag directly, bypassing the Overridable
   ''' IgnoreCache property.
   ''' </summary>
   Protected mblnIgnoreCache As Boolean = False
   ' Open Resource Properties
   Private mshtVersion As Short = 0
   ''' <summary>
   ''' Default program ID, inserted for %programid% in media URLs and resource paths unless a
   ''' container ID carries its own ":number" suffix.
   ''' </summary>
   Private mlngProgramID As Long = 0
   'Rescore Properties
   Private mlngRescoreResultID As Long = 0

   'Media URL
   Private mstrMediaUrl As String = "itdmedia.aspx" & "?data=%data%&cv=%container%&programid=%programid%&formid=%formid%&language=%language%&ck=%cachekey%&urid=%form%/"

   ' Scoring
   Private mblnMaintainCompressionMethod As Boolean = False
   ''' <summary>
   ''' Starts empty, and the MaintainCompressionMethod flag starts False; this class only stores
   ''' both for callers to read.
   ''' </summary>
   Private mstrCompressionMethod As String = ""

   'Teacher Edition
   Private mlngLocalResultID As Long = 0

   ''' <summary>
   ''' Plain public field with no logic around it; ShallowCopy copies it along with the other
   ''' fields.
   ''' </summary>
   Public IsAdaptiveSimulation As Boolean = False

#End Region

#Region "GetMediaUrl"

   ''' <summary>
   ''' Replaces keywords in the mediaURL with actual values
   ''' </summary>
   ''' <param name="Language"></param>
   ''' <param name="Data"></param>
   ''' <param name="FormName"></param>
   ''' <param name="formId"></param>
   ''' <param name="Container"></param>
   ''' <returns>Media Path with items resolved</returns>
   ''' <remarks></remarks>
   Public Function GetMediaUrl(ByVal Language As String, ByVal Data As String, ByVal FormName As String, ByVal formId As Long, ByVal Container As String, ByVal cachingKey As String) As String
      ' Fills the MediaUrl template by literal, case-sensitive Replace of each placeholder, so an
      ' unknown placeholder stays in the result and one absent from the template is ignored (the
      ' default template has no %version%). Templates starting with "file" in any case take the
      ' second branch, which encodes the form name for an HTML attribute instead of a URL. Data,
      ' Language and Container are inserted without encoding.
      If Not mstrMediaUrl.StartsWith("file", StringComparison.OrdinalIgnoreCase) Then
         ' Example with the default template: Data "a1", Container "C", ProgramID 5, formId 12,
         ' Language "en", FormName "My Form" and key "k" give
         ' "...?data=a1&cv=C&programid=5&formid=12&language=en&ck=k&urid=My+Form/", since
         ' UrlEncode turns a space into a plus sign.
         Return mstrMediaUrl.Replace("%data%", Data).Replace("%formid%", formId.ToString).Replace("%programid%", ProgramID.ToString).Replace("%language%", Language).Replace("%form%", HttpUtility.UrlEncode(FormName)).Replace("%cachekey%", HttpUtility.UrlEncode(cachingKey)).Replace("%container%", Container).Replace("%version%", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)
      Else
         ' HtmlAttributeEncode escapes &, <, " and ' but leaves spaces, so "A&B C" is inserted as
         ' "A&amp;B C". The cache key is still URL-encoded in this branch.
         Return mstrMediaUrl.Replace("%data%", Data).Replace("%formid%", formId.ToString).Replace("%programid%", ProgramID.ToString).Replace("%language%", Language).Replace("%form%", HttpUtility.HtmlAttributeEncode(FormName)).Replace("%cachekey%", HttpUtility.UrlEncode(cachingKey)).Replace("%container%", Container).Replace("%version%", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)
      End If
   End Function


#End Region

#Region "Properties - Protected"
   ''' <summary>
   ''' When False, the AdminPassword getter hides the stored password by returning an empty string;
   ''' derived classes set it to expose the value.
   ''' </summary>
   Protected Property RequiresAdminPassword As Boolean = False

   ''' <summary>
   ''' Plays the same gating role for the ExternalKey getter, whose read access is also limited to
   ''' derived classes.
   ''' </summary>
   Protected Property RequiresExternalKey As Boolean = False

   ''' <summary>
   ''' Only stored here; nothing in this class reads it.
   ''' </summary>
   Public Property IsDynamicRescore As Boolean = False
#End Region

#Region "Properties - Public"
   ''' <summary>
   ''' Writing is public but reading is Friend and gated by RequiresAdminPassword, so code outside
   ''' the assembly can set the password and never read it back.
   ''' </summary>
   Public Property AdminPassword() As String
      Friend Get
         Dim retVal As String
         ' Example: after setting "abc" with RequiresAdminPassword False, this getter yields ""
         ' while IsAdminPasswordSet still reports True.
         If RequiresAdminPassword Then
            retVal = mstrAdminPassword
         Else
            retVal = String.Empty
         End If
         Return retVal
      End Get
      Set(ByVal Value As String)
         mstrAdminPassword = Value
      End Set
   End Property

   ''' <summary>
   ''' Checks the stored field directly, so it reports a password even when RequiresAdminPassword
   ''' hides it from the AdminPassword getter.
   ''' </summary>
   Public ReadOnly Property IsAdminPasswordSet() As Boolean
      Get
         Return (Not String.IsNullOrEmpty(mstrAdminPassword))
      End Get
   End Property

   ''' <summary>
   ''' This is used during version two imports to see if the client
   '''   is providing a password.  If the client is, then the
   '''   user id will be empty and will not be valid.
   ''' </summary>
   Private mstrAdminPassword As String = String.Empty

   ''' <summary>
   ''' Replaces the whole template used by GetMediaUrl; the value is not checked, so placeholders
   ''' must be spelled exactly as GetMediaUrl searches for them, including the percent signs.
   ''' </summary>
   Public Property MediaUrl() As String
      Get
         Return mstrMediaUrl
      End Get
      Set(value As String)
         mstrMediaUrl = value
      End Set
   End Property

   Public Property LocalResultID As Long
      Get
         Return mlngLocalResultID
      End Get
      Set(value As Long)
         mlngLocalResultID = value
      End Set
   End Property

   ''' <summary>
   ''' Stored for callers; nothing in this class reads it.
   ''' </summary>
   Public Property RescoreResultID As Long
      Get
         Return mlngRescoreResultID
      End Get
      Set(ByVal Value As Long)
         mlngRescoreResultID = Value
      End Set
   End Property

   Public Property MaintainCompressionMethod As Boolean
      Get
         Return mblnMaintainCompressionMethod
      End Get
      Set(ByVal value As Boolean)
         mblnMaintainCompressionMethod = value
      End Set
   End Property

   Public Property CompressionMethod As String
      Get
         Return mstrCompressionMethod
      End Get
      Set(ByVal value As String)
         mstrCompressionMethod = value
      End Set
   End Property

   ''' <summary>
   ''' Overridable so a derived class can change how the flag is read or set; the base version just
   ''' wraps the Protected field.
   ''' </summary>
   Public Overridable Property IgnoreCache() As Boolean
      Get
         Return mblnIgnoreCache
      End Get
      Set(ByVal Value As Boolean)
         mblnIgnoreCache = Value
      End Set
   End Property

   ''' <summary>
   ''' Not Overridable and returns False unconditionally, so every instance reports the same value.
   ''' </summary>
   Public Function WorkshopFrozen() As Boolean
      Return False
   End Function

   ''' <summary>
   ''' Stored number starting at 0; GetResourceVersion further down is a separate abstract lookup
   ''' per URID and does not use it.
   ''' </summary>
   Public Property Version() As Short
      Get
         Return mshtVersion
      End Get
      Set(ByVal Value As Short)
         mshtVersion = Value
      End Set
   End Property

   Public Property ResourceType As EnumResourceTypes
      Get
         Return mertResourceType
      End Get
      Set(value As EnumResourceTypes)
         mertResourceType = value
      End Set
   End Property

   ''' <summary>
   ''' Starts at -1 cast to the enum rather than the default 0, so a value never assigned through
   ''' ResourceType can be told apart from a member numbered 0.
   ''' </summary>
   Private mertResourceType As EnumResourceTypes = CType(-1, EnumResourceTypes)

   Public Property MaxMediaSize() As Long
      Get
         ' Zero or negative values fall back to 2 * 1024 * 1024 = 2,097,152 bytes; the stored
         ' field is left as set, so assigning 0 later restores the default.
         If mlngMaxMediaSize > 0 Then
            Return mlngMaxMediaSize
         Else
            Return 2 * 1024 * 1024
         End If

      End Get
      Set(ByVal Value As Long)
         mlngMaxMediaSize = Value
      End Set
   End Property

   Public Property CachingSecurity() As EnumCachingSecurity
      Get
         Return menumCachingSecurity
      End Get
      Set(ByVal Value As EnumCachingSecurity)
         menumCachingSecurity = Value
      End Set
   End Property

   Public Property ContainerMapping() As String
      Get
         Return mstrContainers
      End Get
      Set(ByVal Value As String)
         mstrContainers = Value
      End Set
   End Property

   Public Property ResourcesType() As EnumStorageLocation
      Get
         Return menumResourcesType
      End Get
      Set(ByVal Value As EnumStorageLocation)
         menumResourcesType = Value
      End Set
   End Property

   ''' <summary>
   ''' MemberwiseClone copies every field value; the string and value-type fields here behave
   ''' independently afterwards, while reference-type fields a derived class adds are shared between
   ''' original and copy.
   ''' </summary>
   Public Function ShallowCopy() As IStorage
      Return CType(MemberwiseClone(), IStorage)
   End Function

   Public Property ResourcesLocation() As String
      Get
         Return mstrResourcesLocation
      End Get
      Set(ByVal Value As String)
         ' Nothing or empty becomes "" rather than Nothing, so later concatenation yields a
         ' relative path instead of failing.
         If Not String.IsNullOrEmpty(Value) Then
            ' As in ResultsLocation, "Initial Catalog" or "Database=" in any case keeps the value
            ' unchanged.
            If Value.IndexOf("INITIAL CATALOG", StringComparison.OrdinalIgnoreCase) = -1 AndAlso Value.IndexOf("DATABASE=", StringComparison.OrdinalIgnoreCase) = -1 Then
               ' A value with no connection-string marker is treated as a folder and gets one
               ' trailing backslash if it lacks one, e.g. "D:\res" becomes "D:\res\" while
               ' "D:\res\" is kept as it is.
               If Value.Chars(Value.Length - 1) <> "\"c Then
                  mstrResourcesLocation = Value & "\"
               Else
                  mstrResourcesLocation = Value
               End If
            Else
               ' Connection strings are kept as given; GetResourceLocation still appends prefixes
               ' and file names to whatever is stored here.
               mstrResourcesLocation = Value
            End If
         Else
            mstrResourcesLocation = ""
         End If
      End Set
   End Property

   Public Property ResourcesPrefix() As String
      Get
         Return mstrResourcesPrefix
      End Get
      Set(ByVal Value As String)

         If Value Is Nothing OrElse Value.Length = 0 Then
            mstrResourcesPrefix = String.Empty
         Else
            mstrResourcesPrefix = Value
         End If
      End Set
   End Property

   Public Property ProgramID() As Long
      Get
         Return mlngProgramID
      End Get
      Set(ByVal Value As Long)
         mlngProgramID = Value
      End Set
   End Property

   Public Property SupportPath() As String
      Get
         Return mstrSupportPath
      End Get
      Set(value As String)
         mstrSupportPath = value
      End Set
   End Property

   Public Property ResultsType() As EnumStorageLocation
      Get
         Return menumResultsType
      End Get
      Set(ByVal Value As EnumStorageLocation)
         menumResultsType = Value
      End Set
   End Property

   Public Property ExternalKey As String
      Protected Get
         Dim retVal As String
         If RequiresExternalKey Then
            retVal = mstrExternalKey
         Else
            retVal = String.Empty
         End If
         Return retVal
      End Get
      Set(ByVal Value As String)
         mstrExternalKey = Value
      End Set
   End Property

   Private mstrExternalKey As String = String.Empty

   ''' <summary>
   ''' The setter normalizes the value like ResourcesLocation does and also sets the results table
   ''' name.
   ''' </summary>
   Public Property ResultsLocation() As String
      Get
         Return mstrResultsLocation
      End Get
      Set(ByVal Value As String)
         If Value IsNot Nothing AndAlso Value.Length <> 0 Then
            ' Uppercasing with the invariant culture before ordinal searches makes the marker
            ' checks case-insensitive; the original Value, not the uppercase copy, is what gets
            ' stored.
            Dim uppercaseValue As String = Value.ToUpperInvariant
            If uppercaseValue.IndexOf("INITIAL CATALOG", StringComparison.Ordinal) = -1 AndAlso uppercaseValue.IndexOf("DATABASE=", StringComparison.Ordinal) = -1 Then
               ' Checking the last character of the uppercase copy gives the same answer as
               ' checking Value, because uppercasing leaves a backslash unchanged.
               If uppercaseValue.Chars(uppercaseValue.Length - 1) <> "\"c Then
                  mstrResultsLocation = Value & "\"
               Else
                  mstrResultsLocation = Value
               End If
            Else
               mstrResultsLocation = Value
            End If
         Else
            mstrResultsLocation = ""
         End If

         ' Runs on every set, even to an empty value, so ResultTableName becomes "Results" after
         ' the first assignment and cannot be changed through this class.
         mstrTableName = RESULT_TABLE

      End Set
   End Property

   Public Property ResultsPrefix() As String
      Get
         Return mstrResultsPrefix
      End Get
      Set(ByVal Value As String)

         ' Nothing or empty both become "", so after any assignment the getter no longer returns
         ' Nothing.
         If Value IsNot Nothing AndAlso Value.Length <> 0 Then
            mstrResultsPrefix = Value
         Else
            mstrResultsPrefix = ""
         End If
      End Set
   End Property

   ''' <summary>
   ''' Read-only; Nothing until ResultsLocation has been assigned at least once.
   ''' </summary>
   Public ReadOnly Property ResultTableName() As String
      Get
         Return mstrTableName
      End Get
   End Property


#End Region

#Region "Methods - Public"

   ''' <summary>
   ''' SplitURID fills rtn, a version and a reserved value; only rtn is used, as the container ID
   ''' passed to GetResourceDateTime, so the version in the URID does not affect the returned time.
   ''' </summary>
   Public Function GetResourceDateTimeFromURID(ByVal strURID As String) As DateTime
      Dim rtn As String = String.Empty
      Dim shtVersion As Short
      Dim reserved As String = String.Empty
      VELTADORUtility.SplitURID(strURID, rtn, shtVersion, reserved, "")
      Return GetResourceDateTime(rtn)
   End Function

   ''' <summary>
   ''' The time comes from the resolved resource file, then from a "_temp_" file beside it, then
   ''' from a fixed date parsed with the invariant culture so it does not depend on the server's
   ''' regional settings. GetLastWriteTime returns local time.
   ''' </summary>
   Public Function GetResourceDateTime(ByVal strContainerID As String) As DateTime
      Dim strResourceFile As String = GetResourceLocation(strContainerID)
      If System.IO.File.Exists(strResourceFile) Then
         Return System.IO.File.GetLastWriteTime(strResourceFile)
      Else
         ' Example: if "D:\res\Math.res" is missing, "D:\res\_temp_Math.res" is checked next; the
         ' "_temp_" text goes before the file name, not the folder.
         Dim strTempFile As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(strResourceFile), "_temp_" & System.IO.Path.GetFileName(strResourceFile))
         If System.IO.File.Exists(strTempFile) Then
            Return System.IO.File.GetLastWriteTime(strTempFile)
         Else
            ' Returned when neither file exists, so callers get a constant value instead of an
            ' exception for a missing resource.
            Return DateTime.Parse("07/15/1997", System.Globalization.CultureInfo.InvariantCulture)
         End If
      End If
   End Function

   ''' <summary>
   ''' Same URID split as GetResourceDateTimeFromURID, returning the resolved path instead of its
   ''' timestamp.
   ''' </summary>
   Public Function GetResourceLocationFromURID(ByVal strURID As String) As String
      Dim rtn As String = String.Empty
      Dim shtVersion As Short
      Dim reserved As String = String.Empty
      VELTADORUtility.SplitURID(strURID, rtn, shtVersion, reserved, "")
      Return GetResourceLocation(rtn)
   End Function

   ''' <summary>
   ''' Resolves a container ID to a path in four steps: strip an optional ":programId" suffix, look
   ''' the bare name up in ContainerMapping, join the mapped or default ".res" name to the support
   ''' path or to ResourcesLocation plus ResourcesPrefix, then substitute %programid%. It does not
   ''' check that the file exists.
   ''' </summary>
   Public Function GetResourceLocation(ByVal strContainerID As String) As String
      Dim strResourceFile As String = Nothing, strMap() As String, strMapping() As String
      Dim i As Integer
      ' Defaults to the instance's ProgramID; a suffix on the container ID overrides it for this
      ' call only and leaves the property unchanged.
      Dim lngProgramID As Long = ProgramID

      ' For backward compatibility, if the container is something like 
      '   Core40Di_100PN_r9:1523145118, then the :1523145118 is the 
      '   program id and the Core40Di_100PN_r9 is the container name
      Dim index As Integer = strContainerID.IndexOf(":", StringComparison.Ordinal)
      ' Splits at the first colon; Convert.ToInt64 throws FormatException when the rest is empty
      ' or not a whole number, as with "Math:" or "Math:x", and OverflowException beyond the Long
      ' range.
      If index >= 0 Then
         lngProgramID = Convert.ToInt64(strContainerID.Substring(index + 1))
         strContainerID = strContainerID.Substring(0, index)
      End If

      ' The lookup uses the bare name, so "Math:42" matches a mapping entry for "Math". Entries
      ' are scanned in order and the first exact, case-sensitive match wins; a matching entry must
      ' contain a colon, because its second part is read as the file name.
      If Not String.IsNullOrEmpty(mstrContainers) Then
         strMap = mstrContainers.Split(";".ToCharArray)
         For i = 0 To strMap.GetUpperBound(0)
            ' Splitting on every colon makes the file name only the text between the first and
            ' second colon, so the entry "Math:m.res:x" maps to "m.res".
            strMapping = strMap(i).Split(":".ToCharArray)
            If strContainerID.Equals(strMapping(0), StringComparison.Ordinal) Then
               strResourceFile = strMapping(1)
               Exit For
            End If
         Next i
      End If

      ' Otherwise apply the prefix and surround with res extension
      If strResourceFile Is Nothing Then
         ' Without a mapping the file name is the container name plus ".res"; with
         ' ResourcesLocation "D:\res\" and ResourcesPrefix "p_", "Math" resolves to
         ' "D:\res\p_Math.res".
         If strContainerID.Equals(DEFAULT_USERINTERFACE, StringComparison.Ordinal) Then
            strResourceFile = mstrSupportPath & "\" & strContainerID & ".res"
         Else
            strResourceFile = mstrResourcesLocation & mstrResourcesPrefix & strContainerID & ".res"
         End If
      Else
         ' Mapped names are used as written, with no ".res" added, but still receive the same
         ' folder and prefix as unmapped ones.
         If strContainerID.Equals(DEFAULT_USERINTERFACE, StringComparison.Ordinal) Then
            strResourceFile = mstrSupportPath & "\" & strResourceFile
         Else
            strResourceFile = mstrResourcesLocation & mstrResourcesPrefix & strResourceFile
         End If
      End If

      ' Substitution runs last, so mapped names, the folder and the prefix can all contain
      ' %programid%; the mapping "Math:%programid%\m.res" with container "Math:42" gives
      ' "D:\res\p_42\m.res".
      Return strResourceFile.Replace("%programid%", lngProgramID.ToString)
   End Function

   ''' <summary>
   ''' Builds the "_institution.xml" path for a container from the same bases as GetResourceLocation
   ''' and with the same %programid% substitution, but the mapping lookup runs before the suffix is
   ''' stripped.
   ''' </summary>
   Public Function GetInstitutionResourceLocation(ByVal strContainerID As String) As String
      Dim strResourceFile As String = Nothing
      Dim strMap() As String
      Dim strMapping() As String
      Dim i As Integer
      Dim index As Integer
      Dim lngProgramID As Long = ProgramID

      ' Check for the container in the mapping list
      If Not String.IsNullOrEmpty(mstrContainers) Then
         ' The lookup compares the full ID, suffix included; mapping names come from splitting on
         ' colons and so hold none, which means an ID like "Math:42" never matches and falls
         ' through to the default name "Math_institution.xml".
         strMap = mstrContainers.Split(";".ToCharArray)
         For i = 0 To strMap.GetUpperBound(0)
            strMapping = strMap(i).Split(":".ToCharArray)
            If strContainerID.Equals(strMapping(0), StringComparison.Ordinal) Then
               strResourceFile = strMapping(1)
               Exit For
            End If
         Next i
      End If

      ' For backward compatibility, if the container is something like 
      '   Core40Di_100PN_r9:1523145118, then the :1523145118 is the 
      '   program id and the Core40Di_100PN_r9 is the container name
      index = strContainerID.IndexOf(":", StringComparison.Ordinal)
      ' The suffix still sets the program ID for the final substitution even though it played no
      ' part in the lookup.
      If index >= 0 Then
         lngProgramID = Convert.ToInt64(strContainerID.Substring(index + 1))
         strContainerID = strContainerID.Substring(0, index)
      End If

      ' Otherwise apply the prefix and surround with res extension
      If strResourceFile Is Nothing Then
         If strContainerID.Equals(DEFAULT_USERINTERFACE, StringComparison.Ordinal) Then
            strResourceFile = mstrSupportPath & "\" & strContainerID & "_institution.xml"
         Else
            ' Example: ResourcesLocation "D:\res\", prefix "p_" and container "Math" give
            ' "D:\res\p_Math_institution.xml".
            strResourceFile = mstrResourcesLocation & mstrResourcesPrefix & strContainerID & "_institution.xml"
         End If
      Else
         If strContainerID.Equals(DEFAULT_USERINTERFACE, StringComparison.Ordinal) Then
            strResourceFile = mstrSupportPath & "\" & strResourceFile
         Else
            strResourceFile = mstrResourcesLocation & mstrResourcesPrefix & strResourceFile
         End If
      End If

      Return strResourceFile.Replace("%programid%", lngProgramID.ToString)
   End Function

   ''' <summary>
   ''' Default for derived classes that do not override it: a new document whose root is an empty
   ''' changes element with completeclosed set to "0".
   ''' </summary>
   Public Overridable Function GetResultChangeXml(ByVal resultId As Long) As XmlDocument
      Dim rtn As New XmlDocument
      rtn.LoadXml("<changes completeclosed=""0"" />")
      Return rtn
   End Function

   ''' <summary>
   ''' Update the active flag for cbt/bas
   ''' </summary>
   ''' <param name="resultId"></param>
   Public Overridable Sub LogoutResult(ByVal resultId As Long)
   End Sub

   ''' <summary>
   ''' The base version stores nothing and reports success, so callers see True unless a derived
   ''' class overrides it.
   ''' </summary>
   Public Overridable Function SaveResultAnnotations(ByVal resultId As Long, ByVal annotationsXml As String) As Boolean
      Return True
   End Function

   ''' <summary>
   ''' The base returns Nothing, so callers must handle the case where no original test is
   ''' available.
   ''' </summary>
   Public Overridable Function GetOriginalTest(ByVal resultId As Long) As String
      Return Nothing
   End Function

   ''' <summary>
   ''' A no-op by default; the documents passed in are left untouched.
   ''' </summary>
   Public Overridable Sub UpdateRescoreContainerXml(ByVal resultId As Long, ByVal resultXml As XmlDocument, formId As Long, containerXml As XmlDocument)

   End Sub

   ''' <summary>
   ''' The base rejects every GUID by returning False, so validation can only pass in a derived
   ''' class that overrides this.
   ''' </summary>
   Public Overridable Function IsGuidValid(ByVal resultId As Long, ByVal validationGuid As Guid) As Boolean

      Return False

   End Function

   ''' <summary>
   ''' The base returns the string "0" without saving the JSON it is given.
   ''' </summary>
   Public Overridable Function UpdateStartError(ByVal resultId As Long, ByVal jsonStartError As String) As String

      Return "0"

   End Function

#End Region

#Region "Enums"

   ''' <summary>
   ''' Explicit values fix the integer each member converts to, so reordering the members does not
   ''' change the numbers code sees after a conversion.
   ''' </summary>
   Enum EnumCachingSecurity
      High = 0
      Medium = 1
      Unsecure = 2
      SecureBrowser = 3
   End Enum

   ''' <summary>
   ''' Same explicit numbering; the base class keeps ResourcesType and ResultsType in this enum but
   ''' does not branch on them.
   ''' </summary>
   Enum EnumStorageLocation
      slFiles = 0
      slDatabase = 1
      slCustom = 2
   End Enum

#End Region

#Region "Abstract Methods"

   ''' <summary>
   ''' From here on the members have no body in this class; a derived class that is not itself
   ''' MustInherit must supply each one.
   ''' </summary>
   Public MustOverride Function ArchiveResult(ByVal resultId As Long, ByVal userId As Long, ByVal reason As String, ByVal deleteResult As Boolean) As Boolean

   Public MustOverride Function GetClassifications(ByVal containerName As String, ByVal testName As String) As String

   ''' <summary>
   ''' The two GetTest overloads differ only in formId; the shorter one carries no form identifier.
   ''' </summary>
   Public MustOverride Function GetTest(ByVal containerName As String, ByVal testName As String) As String

   Public MustOverride Function GetTest(ByVal containerName As String, ByVal testName As String, ByVal formId As Long) As String

#Region "Resources"

   ''' <summary>
   ''' Resource reads are keyed by URID plus language code; GetItem returns XML, while GetString,
   ''' GetMedia and GetResourceData return text or bytes.
   ''' </summary>
   Public MustOverride Function GetItem(ByVal urid As String, ByVal language As String) As XmlDocument

   Public MustOverride Function GetString(ByVal urid As String, ByVal language As String) As String

   ''' <summary>
   ''' ByRef unsecuredCaching is an in/out flag the implementation may change for the caller; the
   ''' next overload adds forceLanguageOrBlank as an extra ByVal switch.
   ''' </summary>
   Public MustOverride Function GetString(ByVal urid As String, ByVal language As String, ByRef unsecuredCaching As Boolean) As String

   Public MustOverride Function GetString(ByVal urid As String, ByVal language As String, ByRef unsecuredCaching As Boolean, ByVal forceLanguageOrBlank As Boolean) As String

   ''' <summary>
   ''' Returns Short, the same type as the Version property.
   ''' </summary>
   Public MustOverride Function GetResourceVersion(ByVal urid As String, ByVal language As String) As Short

#End Region

#Region "Results"

   ''' <summary>
   ''' Reads a result and returns its XML while filling many ByRef outputs, among them start
   ''' counters, annotations, background-save state, tool masks, timing and dynamic test data;
   ''' checkBackgroundSave is the only input besides resultId.
   ''' </summary>
   Public MustOverride Function GetResult(ByVal resultId As Long,
                                          ByRef active As Boolean,
                                          ByRef startNumber As Short,
                                          ByRef cbtStartNumber As Short,
                                          ByRef ppStartNumber As Short,
                                          ByRef retrieveAnnotations As Boolean,
                                          ByRef annotations As String,
                                          ByRef sessionComplete As Boolean,
                                          ByRef validationGuid As String,
                                          ByVal checkBackgroundSave As Boolean,
                                          ByRef saveCounter As Integer,
                                          ByRef backgroundSaveXml As String,
                                          ByRef configurableTools As Long,
                                          ByRef enabledTools As Long,
                                          ByRef testModify As Date,
                                          ByRef startGuid As String,
                                          ByRef lastValidationGuid As String,
                                          ByRef sessionPaused As Boolean,
                                          ByRef answers As String,
                                          ByRef navigateTo As String,
                                          ByRef dynamicTestXml As XmlDocument,
                                          ByRef dynamicReportData As Byte(),
                                          ByRef timeFactor As Double,
                                          ByRef modificationsXml As XmlDocument,
                                          ByRef expire As Boolean,
                                          ByRef scoringComplete As Boolean) As XmlDocument

   ''' <summary>
   ''' Returns a Boolean for a URID and language; the GetAddinProperty overloads further down take a
   ''' key, optionally with a language and a flag for resolving URID strings.
   ''' </summary>
   Public MustOverride Function LoadAddin(ByVal urid As String, ByVal language As String) As Boolean

   Public MustOverride Function GetDeliveryOptionsXml(ByVal resultId As Long) As String

   Public MustOverride Function SaveDiagnosticCodes(ByVal resultId As Long, ByVal diagnosticXml As String) As Boolean

   Public MustOverride Function GetCandidateInfo(ByVal resultId As Long) As XmlDocument

   ''' <summary>
   ''' The image bytes come back as the return value and their format through the ByRef
   ''' pictureFormat.
   ''' </summary>
   Public MustOverride Function GetCandidatePicture(ByVal resultId As Long, ByRef pictureFormat As String) As Byte()

   Public MustOverride Function GetCohortInfo(ByVal resultId As Long) As XmlDocument

   Public MustOverride Function GetCourseInfo(ByVal resultId As Long) As XmlDocument

   Public MustOverride Function GetEventInfo(ByVal ResultId As Long) As XmlDocument

   Public MustOverride Function GetResultNotes(ByVal ResultId As Long, ByVal UserId As Long) As DataSet

   Public MustOverride Function GetUserName(ByVal UserId As Long) As String

    Public MustOverride Function GetTestInfo(ByVal resultId As Long) As XmlDocument

    Public MustOverride Function GetAnswerSheetXml(ByVal formId As Integer) As String

    Public MustOverride Function ClearResultGroupsAndDiagnostics(ByVal resultId As Long) As Boolean

   Public MustOverride Function GetEssayData(ByVal resultId As Long, ByVal itemId As String) As DataSet

   Public MustOverride Function GetEssayResults(ByVal resultId As Long) As DataSet

   Public MustOverride Function GetOrderProductRecord(ByVal resultId As Long) As DataSet

   Public MustOverride Function SaveCustomAnswers(ByVal resultId As Long, ByVal customAnswerXml As String) As Boolean

   Public MustOverride Function SaveResultGroups(ByVal resultId As Long, useScoringStoredProcedure As Boolean, ByVal reportingGroupXml As String) As Boolean

   Public MustOverride Function SaveResultActions(ByVal resultId As Long, ByVal actionXml As String) As Boolean

   Public MustOverride Function SaveResultNotes(ByVal resultId As Long, ByVal notesXml As String) As Boolean

   Public MustOverride Function SaveSurvey(ByVal resultId As Long, ByVal surveyXml As String) As Boolean

   Public MustOverride Function SaveSurveySummary(ByVal resultId As Long, ByVal surveyXml As String) As Boolean

   ''' <summary>
   ''' ByRef itemHtmlUsed is an output returned next to the cached page text.
   ''' </summary>
   Public MustOverride Function GetCachedPage(ByVal resultId As Long, ByRef itemHtmlUsed As Boolean) As String

   Public MustOverride Function GetSurveyItems(ByVal formId As Long, ByVal surveyName As String) As DataSet

   Public MustOverride Function GetSurveyItemsBySurveyID(ByVal SurveyId As Long) As DataSet

   Public MustOverride Function GetSurveyResult(ByVal surveyId As Long, ByVal resultId As Long) As DataSet

   Public MustOverride Sub CloseResource()

   Public MustOverride Sub UpdateActiveFlag(ByVal resultId As Long, ByVal active As Boolean)

   Public MustOverride Sub CachePage(ByVal resultId As Long, ByVal cachedItem As String)

   ''' <summary>
   ''' Takes the whole session snapshot in one call; arguments are positional, so callers and
   ''' overrides must keep the same sequence of same-typed values, such as the three Int16 start
   ''' numbers.
   ''' </summary>
   Public MustOverride Function SaveResultXml(ByVal resultId As Long, ByVal resultXml As XmlDocument, ByVal itemHtml As String, ByVal minutesRemaining As Integer, ByVal currentLocation As String, ByVal active As Boolean, ByVal startNumber As Int16, ByVal cbtStartNumber As Int16, ByVal ppStartNumber As Int16, ByVal saveAnnotations As Boolean, ByVal annotations As String, ByVal saveCompletedStatus As Boolean, ByVal completed As Boolean, ByVal updateDateModified As Boolean, ByVal validationGuid As String, ByVal saveCounter As Integer, ByVal numQuestions As Integer, ByVal numComplete As Integer, ByVal numQuestionsVisited As Integer, ByVal numSecondsQuestion As Long, ByVal questionDate As Date, ByVal resetResult As Boolean, ByVal timeFactor As Double, ByVal answers As String, ByVal currentNumber As String, ByVal navigateTo As String, ByVal currentNavigate As String, ByVal currentAnswered As Boolean, ByVal dynamicTestXml As XmlDocument, ByVal dynamicReportData As Byte(), ByVal lastModificationApplied As Long, ByVal navigationTime As Long, ByVal numSecondsTest As Long, ByVal setTrueEndOfTest As Boolean, ByVal SaveRawAndPercent As Boolean, ByVal rawScore As Decimal, ByVal percentScore As Decimal, ByVal externalScoring As Boolean, ByVal irregularityId As Short) As Boolean

   Public MustOverride Sub SaveViewedQuestion(ByVal resultId As Long, ByVal userId As Long, ByVal itemName As String, ByVal timeSpent As Long)

   ''' <summary>
   ''' GetMedia and GetResourceData share the same inputs of URID, language and ByRef
   ''' unsecuredCaching, and both return bytes.
   ''' </summary>
   Public MustOverride Function GetMedia(ByVal urid As String, ByVal language As String, ByRef unsecuredCaching As Boolean) As Byte()

   Public MustOverride Function GetResourceData(ByVal urid As String, ByVal language As String, ByRef unsecuredCaching As Boolean) As Byte()

   Public MustOverride Function GetResourceType(ByVal urid As String, ByVal language As String) As EnumResourceTypes

   Public MustOverride Function GetAddinProperty(ByVal key As String, ByVal language As String, ByVal resolveUridStrings As Boolean) As String

   Public MustOverride Function GetAddinProperty(ByVal key As String) As String

   Public MustOverride Function GetAddinProperty(ByVal key As String, ByVal language As String) As String

   ''' <summary>
   ''' Returns a Long; its many same-typed Long parameters are positional, so their order matters
   ''' when calling or overriding.
   ''' </summary>
   Public MustOverride Function CreateResultRecord(ByVal candidateId As Long, ByVal language As String, ByVal formId As Long, ByVal registrationId As Long, ByVal registrationTestId As Long, ByVal appointmentId As Long, ByVal centerUserId As Long, ByVal demoResult As Boolean, ByVal scoreReport As Boolean, ByVal deliveryOptionsXml As String, ByVal resultXml As XmlDocument, ByVal orderProductId As Long, ByVal custom As Boolean, ByVal validationGuid As String, ByVal institutionId As Long, ByVal options As Long, ByVal testOverrides As Long, ByVal timeFactor As Double, ByVal breakFactor As Double, ByVal userId As Long, ByVal cohortId As Long, ByVal containerDateTime As Date, ByVal veltadorVersion As String, ByVal agentString As String, ByVal startErrorCode As Int32, ByVal driverId As Long, ByVal numQuestions As Integer, ByVal eventId As Long, ByVal eventCandidateProductId As Long, ByVal configurableTools As Long, ByVal enabledTools As Long, ByVal questionDate As Date, ByVal externalCenterID As String, ByVal externalRegistrationID As String, ByVal resultMethodId As Long, ByVal deliveryModelId As Long, ByVal answers As String, ByVal minutesRemaining As Integer, ByVal dynamicTestXml As XmlDocument, ByVal dynamicReportData As Byte(), ByVal proctorStudentIdentifier As String, ByVal programSiteId As Long, ByVal scrambled As Boolean, ByVal eventClassAssignmentId As Long, ByVal administrationId As Long, ByVal classAssignmentId As Long, ByVal candidateDetailId As Long, ByVal externalScoring As Boolean) As Long

   ''' <summary>
   ''' Extends the CreateResultRecord inputs with browser, device, error, location and session
   ''' details; country, region, city and postal omit ByVal but are still passed by value, since
   ''' ByVal is the Visual Basic default.
   ''' </summary>
   Public MustOverride Function CreateStartRecord(ByVal candidateId As Long, ByVal formId As Long, ByVal language As String, ByVal registrationId As Long, ByVal registrationTestId As Long, ByVal appointmentId As Long, ByVal centerUserId As Long, ByVal orderProductId As Long, ByVal demoResult As Boolean, ByVal scoreReport As Boolean, ByVal deliveryOptionsXml As String, ByVal browser As String, ByVal browserVersion As String, ByVal systemLanguage As String, ByVal operatingSystem As String, ByVal videoResolution As String, ByVal numberColors As Short, ByVal memory As String, ByVal ipAddress As String, ByVal stationNumber As String, ByVal resultXml As XmlDocument, ByVal itemHtml As String, ByVal testType As Integer, ByVal custom As Boolean, ByVal validationGuid As String, ByVal institutionId As Long, ByVal options As Long, ByVal testOverrides As Long, ByVal timeFactor As Double, ByVal breakFactor As Double, ByVal userId As Long, ByVal cohortId As Long, ByVal containerDateTime As Date, ByVal veltadorVersion As String, ByVal agentString As String, ByVal startErrorCode As Int32, ByVal driverId As Long, ByVal numQuestions As Integer, ByVal eventId As Long, ByVal eventCandidateProductId As Long, ByVal configurableTools As Long, ByVal enabledTools As Long, ByVal questionDate As Date, ByVal secureBrowserVersion As String, ByVal secureBrowserIdentifier As String, ByVal errorLine As Integer, ByVal errorUrl As String, ByVal errorMessage As String, ByVal startGuid As String, ByVal externalCenterID As String, ByVal externalRegistrationID As String, ByVal resultMethodId As Long, ByVal deliveryModelId As Long, ByVal propertiesXml As String, ByVal answers As String, ByVal startTypeId As Long, ByVal minutesRemaining As Integer, ByVal localServerId As Long, ByVal dynamicTestXml As XmlDocument, ByVal dynamicReportData As Byte(), ByVal formSetActive As Integer, ByVal formSetNumber As Integer, ByVal wireless As Boolean, ByVal proctorStudentIdentifier As String, ByVal errorSeen As Boolean, ByVal errorItems As String, ByVal errorLocation As String, ByVal mediaOverride As String, country As String, region As String, city As String, postal As String, ByVal programSiteId As Long, ByVal containerXml As XmlDocument, ByVal scrambled As Boolean, ByVal eventClassAssignmentId As Long, ByVal administrationId As Long, ByVal classAssignmentId As Long, ByVal isSecure As Boolean, ByVal isRemoteDesktopEnabled As Boolean, ByVal activeSessionId As Long, ByVal candidateDetailId As Long, ByVal externalScoring As Boolean) As Long

   ''' <summary>
   ''' The three GetMediaAttribute overloads differ in which ByRef outputs they fill: height, width,
   ''' colors, media type and cache flag, or only height and width, or only the cache flag.
   ''' </summary>
   Public MustOverride Sub GetMediaAttribute(ByVal urid As String, ByVal language As String, ByRef height As Integer, ByRef width As Integer, ByRef colors As Short, ByRef mediaType As Integer, ByRef unsecuredCache As Boolean)

   Public MustOverride Sub GetMediaAttribute(ByVal urid As String, ByVal language As String, ByRef height As Integer, ByRef width As Integer)

   Public MustOverride Sub GetMediaAttribute(ByVal urid As String, ByVal language As String, ByRef unsecuredCache As Boolean)

   Public MustOverride Sub GetStringAttribute(ByVal urid As String, ByVal language As String, ByRef unsecuredCache As Boolean)

   ''' <summary>
   ''' The two SaveStartRecord overloads share their first fifteen parameters; the longer one adds
   ''' setCompleteFlag and completeFlag plus error, location, answer and session fields, ending with
   ''' formId, containerXml and session flags.
   ''' </summary>
   Public MustOverride Sub SaveStartRecord(ByVal resultId As Long, ByVal startNumber As Short, ByVal browser As String, ByVal browserVersion As String, ByVal operatingSystem As String, ByVal videoResolution As String, ByVal numberColors As Short, ByVal language As String, ByVal memory As String, ByVal ipAddress As String, ByVal stationNumber As String, ByVal centerUserId As Long, ByVal resultXml As XmlDocument, ByVal itemHtml As String, ByVal startType As Int32, ByVal validationGuid As String, ByVal containerDateTime As Date, ByVal veltadorVersion As String, ByVal agentString As String, ByVal startErrorCode As Int32, ByVal resultMethodId As Long)

   Public MustOverride Sub SaveStartRecord(ByVal resultId As Long, ByVal startNumber As Short, ByVal browser As String, ByVal browserVersion As String, ByVal operatingSystem As String, ByVal videoResolution As String, ByVal numberColors As Short, ByVal language As String, ByVal memory As String, ByVal ipAddress As String, ByVal stationNumber As String, ByVal centerUserId As Long, ByVal resultXml As XmlDocument, ByVal itemHtml As String, ByVal startType As Int32, ByVal validationGuid As String, ByVal setCompleteFlag As Boolean, ByVal completeFlag As Boolean, ByVal containerDateTime As Date, ByVal veltadorVersion As String, ByVal agentString As String, ByVal startErrorCode As Int32, ByVal currentLocation As String, ByVal secureBrowserVersion As String, ByVal secureBrowserIdentifier As String, ByVal errorLine As Integer, ByVal errorUrl As String, ByVal errorMessage As String, ByVal startGuid As String, ByVal resultMethodId As Long, ByVal propertiesXml As String, ByVal answers As String, ByVal currentNumber As String, ByVal currentNavigate As String, ByVal startTypeId As Long, ByVal minutesRemaining As Integer, ByVal lastModificationApplied As Long, ByVal userId As Long, ByVal localServerId As Long, ByVal wireless As Boolean, ByVal errorSeen As Boolean, ByVal errorItems As String, ByVal errorLocation As String, ByVal mediaOverride As String, country As String, region As String, city As String, postal As String, ByVal formId As Long, ByVal containerXml As XmlDocument, ByVal isSecure As Boolean, ByVal isRemoteDesktopEnabled As Boolean, ByVal activeSessionId As Long)

   Public MustOverride Sub InitializeResultAnswers(ByVal resultId As Long, ByVal answersXml As String)

   Public MustOverride Function GetItemComments(ByVal resultId As Long, ByVal itemList As String) As DataSet

   Public MustOverride Sub SaveCommentsXml(ByVal resultId As Long, ByVal commentsXml As String)

   Public MustOverride Sub SaveStartXml(ByVal resultId As Long, ByVal startXml As String)

   ''' <summary>
   ''' Saves one item's answer with its scoring, sequencing, timing and retry details; every
   ''' parameter is ByVal and positional, so the long runs of Int16 and Boolean fields must be
   ''' passed in exact order.
   ''' </summary>
   Public MustOverride Sub SaveItemResultAnswer(ByVal ResultID As Long,
                                                ByVal Answer As String,
                                                ByVal Correct As Boolean,
                                                ByVal Diagnostic As Int16,
                                                ByVal Incomplete As Boolean,
                                                ByVal ItemType As String,
                                                ByVal Key As String,
                                                ByVal Mark As Boolean,
                                                ByVal MaxScore As Decimal,
                                                ByVal MinScore As Decimal,
                                                ByVal Name As String,
                                                ByVal NumExits As Int16,
                                                ByVal NumRestarts As Int16,
                                                ByVal NumVisits As Int16,
                                                ByVal Pretest As Boolean,
                                                ByVal ReportingGroups As String,
                                                ByVal Required As Boolean,
                                                ByVal Scenario As String,
                                                ByVal ScenarioID As Long,
                                                ByVal ScenarioSeq As Int16,
                                                ByVal ScenarioSeqDelivered As Int16,
                                                ByVal Score As Decimal,
                                                ByVal Seconds As Long,
                                                ByVal Section As String,
                                                ByVal SectionID As Long,
                                                ByVal SectionSeq As Int16,
                                                ByVal SectionSeqDelivered As Int16,
                                                ByVal Seq As Int16,
                                                ByVal SeqDelivered As Int16,
                                                ByVal Unscored As Boolean,
                                                ByVal UsedOn As Int16,
                                                ByVal NotReached As Integer,
                                                ByVal Coordinates As String,
                                                ByVal IWBankID As Long,
                                                ByVal IWItemID As Long,
                                                ByVal IWItemTypeCode As String,
                                                ByVal qSurveyAnswerXml As System.Xml.XmlDocument,
                                                ByVal NumRetries As Int16,
                                                ByVal Timeout As Boolean,
                                                ByVal ReviewSeconds As Long,
                                                ByVal AnswerDateUTC As DateTime,
                                                ByVal Clone As Boolean,
                                                ByVal CloneFamily As String,
                                                ByVal FormQuestionID As Long,
                                                ByVal TestBlockID As Long,
                                                ByVal Retry As Boolean,
                                                ByVal IsPrimary As Boolean,
                                                ByVal IsRollover As Boolean,
                                                ByVal Version As String)

   ''' <summary>
   ''' Text form of an essay save; SaveEssayFile further down takes the essay as a byte array with a
   ''' file name.
   ''' </summary>
   Public MustOverride Sub SaveEssayData(ByVal resultId As Long, ByVal itemId As String, ByVal itemEssayId As String, ByVal essay As String, ByVal completed As Boolean)

   Public MustOverride Function CheckAudioCapture(ByVal resultId As Long, ByVal itemId As String, ByVal recent As Boolean) As Boolean

   Public MustOverride Sub SaveComment(ByVal resultId As Long, ByVal itemName As String, ByVal publishingKey As String, ByVal comment As String, ByVal validationGuid As String)

   Public MustOverride Sub OpenResource(ByVal urid As String, ByVal languageCode As String)

   Public MustOverride Function CompleteManualItems(ByVal resultId As Long, ByVal manualItemList As String) As Boolean

   Public MustOverride Function CompleteResult(ByVal resultId As Long, ByVal resultXml As XmlDocument, ByVal setInactiveFlag As Boolean, ByVal validationGuid As String, ByVal forceClose As Boolean, ByVal navigateTo As String, ByVal currentNavigate As String, ByVal currentAnswered As Boolean, ByVal dynamicTestXml As XmlDocument, ByVal dynamicReportData As Byte(), ByVal answers As String, ByVal navigationTime As Long, ByVal numSecondsQuestion As Long, ByVal numSecondsTest As Long, ByVal setTrueEndOfTest As Boolean, ByVal SaveRawAndPercent As Boolean, ByVal rawScore As Decimal, ByVal percentScore As Decimal, ByVal externalScoring As Boolean, ByVal irregularityId As Short, ByVal numQuestions As Integer, ByVal numComplete As Integer, ByVal numQuestionsVisited As Integer) As Boolean

   ''' <summary>
   ''' Returns a String rather than a Boolean; checkSessionStatus and updateXml are passed with the
   ''' background-save payload.
   ''' </summary>
   Public MustOverride Function SaveBackgroundData(ByVal resultId As Long, ByVal validationGuid As String, ByVal saveCounter As Integer, ByVal backgroundSaveXml As String, ByVal checkSessionStatus As Boolean, ByVal currentAnswered As Boolean, ByVal updateXml As String) As String

   Public MustOverride Function CheckStatus(ByVal resultId As Long) As String

   Public MustOverride Function GetReportingGroupData(ByVal resultId As Long) As DataSet

   Public MustOverride Function GetEssayReportingGroupData(ByVal resultId As Long) As DataSet

   ''' <summary>
   ''' Adaptive form reads are keyed by formId, language and an Integer version.
   ''' </summary>
   Public MustOverride Function GetAdaptiveExamData(ByVal formId As Long, ByVal language As String, ByVal version As Integer) As DataSet

   Public MustOverride Function GetAdaptiveData(ByVal formId As Long, ByVal language As String, ByVal version As Integer) As DataSet

   Public MustOverride Function GetAdaptiveStrengthsAndWeaknesses(ByVal itemXml As String) As DataSet

   Public MustOverride Sub UpdateAdaptiveItems(ByVal itemXml As String)

   Public MustOverride Sub UpdateAdaptiveForm(ByVal formId As Long, ByVal language As String, ByVal version As Integer, ByVal formXml As String, ByVal reportData As Byte())

   Public MustOverride Function GetCandidateEnemies(ByVal candidateId As Long, ByVal formId As Long) As DataSet

   Public MustOverride Sub SaveExamineeItems(ByVal resultId As Long, ByVal itemXml As String)

   Public MustOverride Function GetStartGuid(ByVal resultId As Long) As String

   Public MustOverride Sub RemoveBackgroundSave(ByVal resultId As Long)

   ''' <summary>
   ''' Saves the Score Report for the specified ResultId
   ''' </summary>
   ''' <param name="resultId">Result ID</param>
   ''' <param name="scoreReportHtml">Score Report to Save.</param>
   Public MustOverride Sub SaveScoreReport(ByVal resultId As Long, ByVal scoreReportHtml As String)

   ''' <summary>
   ''' Saves Essay file data
   ''' </summary>
   ''' <param name="resultId">Result ID</param>
   ''' <param name="itemId">Item Id</param>
   ''' <param name="itemEssayId">Item Essay ID</param>
   ''' <param name="essay">File byte array</param>
   ''' <param name="completed">Completed Status</param>
   ''' <param name="fileName">File Name</param>
   Public MustOverride Sub SaveEssayFile(ByVal resultId As Long, ByVal itemId As String, ByVal itemEssayId As String, ByVal essay As Byte(), ByVal completed As Boolean, fileName As String)

   ''' <summary>
   ''' Gets Essay file data
   ''' </summary>
   ''' <param name="resultId">Result ID</param>
   ''' <param name="itemId">Item ID</param>
   ''' <returns>Essay file data</returns>
   Public MustOverride Function GetEssayFile(ByVal resultId As Long, ByVal itemId As String) As DataSet

   ''' <summary>
   ''' Get the student completion status for a Cohort Test On Demand
   ''' </summary>
   ''' <param name="resultId">The result id</param>
   ''' <returns>Returns a Dataset of the student completion information</returns>
   Public MustOverride Function GetCohortExamineesStatus(ByVal resultId As Long) As DataSet

   ''' <summary>
   ''' Adaptive selection reads take a section ID; GetAdaptiveSelectedData narrows the read to a
   ''' group ID and an item ID.
   ''' </summary>
   Public MustOverride Function GetAdaptiveSelectionData(ByVal formId As Long, ByVal language As String, ByVal adaptiveSectionId As Long) As DataSet

   Public MustOverride Function GetAdaptiveSelectedData(ByVal formId As Long, ByVal adaptiveSectionId As Long, ByVal language As String, ByVal groupId As Long, ByVal itemId As Long) As DataSet

   ''' <summary>
   ''' Both Renvivik reads take grade level, alignment guide ID, grade level range and two Boolean
   ''' filters in the same relative order.
   ''' </summary>
   Public MustOverride Function GetRenvivikAdaptiveSelectionData(ByVal formId As Long, ByVal language As String, ByVal adaptiveSectionId As Long, ByVal gradeLevel As Integer, ByVal curriculumAlignmentGuideId As Long, ByVal gradeLevelRange As Integer, ByVal useAlignmentGradeLevel As Boolean, ByVal showOnlySkillsInStandard As Boolean) As DataSet

   Public MustOverride Function GetRenvivikAdaptiveSkills(ByVal formId As Long, ByVal language As String, ByVal gradeLevel As Integer, ByVal curriculumAlignmentGuideId As Long, ByVal gradeLevelRange As Integer, ByVal useAlignmentGradeLevel As Boolean, ByVal showOnlySkillsInStandard As Boolean) As DataSet

   ''' <summary>
   ''' Returns nothing directly; the chosen item key, passage key and skill ID come back through the
   ''' three trailing ByRef parameters.
   ''' </summary>
   Public MustOverride Sub GetRenvivikTrialItem(ByVal resultId As Long,
                                                ByVal language As String,
                                                ByVal adaptiveSectionId As Long,
                                                ByVal gradeLevel As Integer,
                                                ByVal curriculumAlignmentGuideId As Long,
                                                ByVal useAlignmentGradeLevel As Boolean,
                                                ByVal showOnlySkillsInStandard As Boolean,
                                                ByVal invalidSelectionOptions As Long,
                                                ByVal proficiency As Decimal,
                                                ByVal adaptivePassageId As Long,
                                                ByRef adaptiveItemKey As Long,
                                                ByRef adaptivePassageKey As Long,
                                                ByRef skillId As Long)

   ''' <summary>
   ''' Same pattern as GetRenvivikTrialItem but with no adaptivePassageId input. The last three
   ''' parameters are ByRef outputs.
   ''' </summary>
   Public MustOverride Sub GetRenvivikTrialPassage(ByVal resultId As Long,
                                                ByVal language As String,
                                                ByVal adaptiveSectionId As Long,
                                                ByVal gradeLevel As Integer,
                                                ByVal curriculumAlignmentGuideId As Long,
                                                ByVal useAlignmentGradeLevel As Boolean,
                                                ByVal showOnlySkillsInStandard As Boolean,
                                                ByVal invalidSelectionOptions As Long,
                                                ByVal proficiency As Decimal,
                                                ByRef adaptiveItemKey As Long,
                                                ByRef adaptivePassageKey As Long,
                                                ByRef skillId As Long)

   ''' <summary>
   ''' Results come back through ByRef selectionName and selectionUrid; the other inputs are the
   ''' group, event, institution and date used for the selection.
   ''' </summary>
   Public MustOverride Sub SelectSet(ByVal resultId As Long,
                                     ByVal sectionName As String,
                                     ByVal setSelectionGroup As String,
                                     ByVal setSelectionEventId As Long,
                                     ByVal setSelectionInstitutionId As Long,
                                     ByVal setSelectionDate As Date,
                                     ByRef selectionName As String,
                                     ByRef selectionUrid As String)

   ''' <summary>
   ''' GetSetList and GetSetURIDs each return a single String, not a collection.
   ''' </summary>
   Public MustOverride Function GetSetList(ByVal sectionName As String, ByVal resultId As Long) As String

   Public MustOverride Function GetSetURIDs(ByVal resultId As Long) As String

   ''' <summary>
   ''' The stored procedure name comes from the caller; CustomStoredProcedure returns text, while
   ''' ExecuteNonQueryStoredProcedure also takes parameter XML and returns nothing.
   ''' </summary>
   Public MustOverride Function CustomStoredProcedure(ByVal storedProcedureName As String, ByVal resultId As Long) As String

   Public MustOverride Sub ExecuteNonQueryStoredProcedure(ByVal storedProcedureName As String, ByVal resultId As Long, ByVal paramterXml As String)


   ''' <summary>
   ''' Blocked selections are read as one string per candidate and group; UpdateBlockedSelections
   ''' writes a list for a candidate, form, event and group.
   ''' </summary>
   Public MustOverride Function GetBlockedSelections(ByVal candidateId As Long, ByVal groupName As String) As String

   Public MustOverride Sub UpdateBlockedSelections(ByVal candidateId As Long, ByVal formId As Long, ByVal eventId As Long, ByVal groupName As String, ByVal selectionList As String)

   ''' <summary>
   ''' Boolean check keyed by cohort, event and institution IDs.
   ''' </summary>
   Public MustOverride Function GroupQuestionsExist(ByVal cohortId As Long, ByVal eventId As Long, ByVal institutionId As Long) As Boolean

   ''' <summary>
   ''' Gets Proctor message server
   ''' </summary>
   ''' <param name="programID">ProgramID or InstitutionId</param>
   ''' <param name="cohortId">The cohortId</param>
   ''' <param name="proctorSessionName">The proctor session name</param>
   ''' <param name="simulationId">The simulationId</param>
   ''' <param name="activeSessionId">The active session ID for expiration modifications</param>
   ''' <param name="externalHost">Output: External Host</param>
   ''' <param name="internalHost">Output: Internal Host</param>
   ''' <param name="navigateTo">Output: NavigateTo marker</param>
   ''' <param name="commandSequenceNumber">Output: Command Sequence Number</param>
   ''' <remarks></remarks>
   Public MustOverride Sub GetProctorMessageServer(ByVal programID As Long, ByVal cohortId As Long, ByVal proctorSessionName As String, ByVal simulationId As String, ByVal activeSessionId As Long, ByRef externalHost As String, ByRef internalHost As String, ByRef navigateTo As String, ByRef commandSequenceNumber As Short)
   ''' <summary>
   ''' Sets Proctor navigation marker
   ''' </summary>
   ''' <param name="resultId">The resultId</param>
   ''' <param name="programId">The programId or InstitutionId</param>
   ''' <param name="cohortId">The CohortId</param>
   ''' <param name="navigateTo">Navigation marker to save</param>
   ''' <param name="commandSequenceNumber">Output: Updated command Sequence Number</param>
   ''' <param name="simulationId">SimulationId</param>
   ''' <param name="activeSessionId">The active session ID for expiration modifications</param>
   ''' <remarks></remarks>
   Public MustOverride Sub SetProctorNavigation(ByVal resultId As Long, ByVal programId As Long, ByVal cohortId As Long, ByVal navigateTo As String, ByRef commandSequenceNumber As Short, ByVal simulationId As String, ByVal activeSessionId As Long)

#End Region

#End Region

End Class
