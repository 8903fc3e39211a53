Imports System.Text
Imports System.Web.HttpUtility
Imports System.Web.UI
Imports System.Xml

Imports VELTADOR.Storage
Imports BRIDATOR.BrowserInformation
Imports BRIDATOR.Exception.ITSExceptionHandler
Imports ITS.Scripting
Imports ITS.TagParsing
Imports BRIDATOR.Utilities
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Public Class TagHandler
  Implements ITagHandler

#Region " VELTADOR TAG CONSTANTS "

#Region " Structural Tags "

  ''' <summary>
  ''' Each opening name is paired with an end name made by putting a slash in front of it. Only
  ''' opening names are joined into TAGS_TO_PARSE and UNCACHABLE_TAGS_TO_PARSE, so the end constants
  ''' never reach the parser through those lists.
  ''' </summary>
  Private Const TAGNAME_HTML As String = "HTML"
  Private Const TAGNAME_HTML_END As String = "/HTML"
  Private Const TAGNAME_HEAD As String = "HEAD"
  Private Const TAGNAME_HEAD_END As String = "/HEAD"
  Private Const TAGNAME_SCRIPT As String = "SCRIPT"
  Private Const TAGNAME_SCRIPT_END As String = "/SCRIPT"
  '<style> added May 8, 2008
  Private Const TAGNAME_STYLE As String = "STYLE"
  Private Const TAGNAME_STYLE_END As String = "/STYLE"

  Private Const TAGNAME_DONOTSCRAMBLE As String = "DONOTSCRAMBLE"
  Private Const TAGNAME_DONOTSCRAMBLE_END As String = "/DONOTSCRAMBLE"

  Private Const TAGNAME_NOSPLITTER As String = "NOSPLITTER"
  Private Const TAGNAME_NOSPLITTER_END As String = "/NOSPLITTER"

  Private Const TAGNAME_SPLITTER As String = "SPLITTER"
  Private Const TAGNAME_SPLITTER_END As String = "/SPLITTER"

  Private Const TAGNAME_RATIONALE As String = "RATIONALE"
  Private Const TAGNAME_RATIONALE_END As String = "/RATIONALE"

#End Region

#Region " Comment Tags "

  '<!-- >
  Private Const TAGNAME_COMMENT_B As String = "!--"
  ''' <summary>
  ''' This pair breaks the usual pattern, because the end name is not the start name with a slash in
  ''' front. Neither "!--" nor "--" appears in TAGS_TO_PARSE.
  ''' </summary>
  Private Const TAGNAME_COMMENT_B_END As String = "--"
  ''' <summary>
  ''' COMMENT and ICOMMENT are both in TAGS_TO_PARSE, so the parser reports them separately from
  ''' HTML-style comments.
  ''' </summary>
  Private Const TAGNAME_COMMENT As String = "COMMENT"
  Private Const TAGNAME_COMMENT_END As String = "/COMMENT"
  Private Const TAGNAME_ICOMMENT As String = "ICOMMENT"
  Private Const TAGNAME_ICOMMENT_END As String = "/ICOMMENT"

  Private Const TAGNAME_ANCHOR As String = "A"
  Private Const TAGNAME_ANCHOR_END As String = "/A"

  Private Const TAGNAME_U2 As String = "U2"
  Private Const TAGNAME_U2_END As String = "/U2"

#End Region

#Region " Item Body Specific Tags "

  '10.3.4
  Private Const TAGNAME_BODY As String = "BODY"
  Private Const TAGNAME_BODY_END As String = "/BODY"

  Private Const TAGNAME_ITEMPART As String = "ITEMPART"
  Private Const TAGNAME_ITEMPART_END As String = "/ITEMPART"

  Private Const TAGNAME_VIDEO As String = "VIDEO"
  Private Const TAGNAME_VIDEO_END As String = "/VIDEO"

  Private Const TAGNAME_AUDIO As String = "AUDIO"
  Private Const TAGNAME_AUDIO_END As String = "/AUDIO"

  Private Const TAGNAME_TEXT As String = "TEXT"
  Private Const TAGNAME_TEXT_END As String = "/TEXT"

  Private Const TAGNAME_STEM As String = "STEM"
  Private Const TAGNAME_STEM_END As String = "/STEM"

  Private Const TAGNAME_TTS As String = "TTS"
  Private Const TAGNAME_TTS_END As String = "/TTS"

  Private Const TAGNAME_TIP As String = "TIP"
  Private Const TAGNAME_TIP_END As String = "/TIP"

  Private Const TAGNAME_MCROW As String = "MCROW"
  Private Const TAGNAME_MCROW_END As String = "/MCROW"

  Private Const TAGNAME_MCOPTION As String = "MCOPTION"
  Private Const TAGNAME_MCOPTION_END As String = "/MCOPTION"

  Private Const TAGNAME_MCOPTIONGROUP As String = "MCOPTIONGROUP"
  Private Const TAGNAME_MCOPTIONGROUP_END As String = "/MCOPTIONGROUP"

  Private Const TAGNAME_TTABLE As String = "TTABLE"
  Private Const TAGNAME_TTABLE_END As String = "/TTABLE"

  Private Const TAGNAME_TROW As String = "TROW"
  Private Const TAGNAME_TROW_END As String = "/TROW"

  Private Const TAGNAME_TCOL As String = "TCOL"
  Private Const TAGNAME_TCOL_END As String = "/TCOL"


  Private Const TAGNAME_ESSAY As String = "ESSAY"
  Private Const TAGNAME_ESSAY_END As String = "/ESSAY"

  Private Const TAGNAME_ESSAYBUTTON As String = "ESSAYBUTTON"
  Private Const TAGNAME_ESSAYBUTTON_END As String = "/ESSAYBUTTON"

  Private Const TAGNAME_ESSAYWORDCOUNT As String = "ESSAYWORDCOUNT"
  Private Const TAGNAME_ESSAYWORDCOUNT_END As String = "/ESSAYWORDCOUNT"

  Private Const TAGNAME_ESSAYCHARCOUNT As String = "ESSAYCHARCOUNT"
  Private Const TAGNAME_ESSAYCHARCOUNT_END As String = "/ESSAYCHARCOUNT"

  Private Const TAGNAME_ESSAYDOWNLOAD As String = "ESSAYDOWNLOAD"
  Private Const TAGNAME_ESSAYDOWNLOAD_END As String = "/ESSAYDOWNLOAD"
  Private Const TAGNAME_ESSAYPREFILL As String = "ESSAYPREFILL"
  Private Const TAGNAME_ESSAYPREFILL_END As String = "/ESSAYPREFILL"

  Private Const TAGNAME_POINTCLICK As String = "POINTCLICK"
  Private Const TAGNAME_POINTCLICK_END As String = "/POINTCLICK"

  Private Const TAGNAME_CONDITIONAL As String = "CONDITIONAL"
  Private Const TAGNAME_CONDITIONAL_END As String = "/CONDITIONAL"

  Private Const TAGNAME_OPTIONINPUT As String = "OPTIONINPUT"
  Private Const TAGNAME_OPTIONINPUT_END As String = "/OPTIONINPUT"

  Private Const TAGNAME_ANSWER As String = "ANSWER"
  Private Const TAGNAME_ANSWER_END As String = "/ANSWER"

  Private Const TAGNAME_INPUTANSWER As String = "INPUTANSWER"
  Private Const TAGNAME_INPUTANSWER_END As String = "/INPUTANSWER"

  Private Const TAGNAME_SIGN As String = "SIGN"
  Private Const TAGNAME_SIGN_END As String = "/SIGN"

  Private Const TAGNAME_MATCHING As String = "MATCHING"
  Private Const TAGNAME_MATCHING_END As String = "/MATCHING"

  Private Const TAGNAME_SOURCE As String = "SOURCE"
  Private Const TAGNAME_SOURCE_END As String = "/SOURCE"

  Private Const TAGNAME_TARGET As String = "TARGET"
  Private Const TAGNAME_TARGET_END As String = "/TARGET"

  Private Const TAGNAME_INSERTSENTENCE As String = "INSERTSENTENCE"
  Private Const TAGNAME_INSERTSENTENCE_END As String = "/INSERTSENTENCE"

  Private Const TAGNAME_PASSAGESELECT As String = "PASSAGESELECT"
  Private Const TAGNAME_PASSAGESELECT_END As String = "/PASSAGESELECT"


  ' for querying stem
  Private Const TAGNAME_QUERYITEMSTEM As String = "QUERYITEMSTEM"
  Private Const TAGNAME_QUERYITEMSTEM_END As String = "/QUERYITEMSTEM"

  ' as per TDS 12.3.2 for MATRIX item
  Private Const TAGNAME_MATRIX As String = "MATRIX"
  Private Const TAGNAME_MATRIX_END As String = "/MATRIX"

  Private Const TAGNAME_TDL As String = "TDL"
  Private Const TAGNAME_TDL_END As String = "/TDL"
  Private Const TAGNAME_TDS As String = "TDS"
  Private Const TAGNAME_TDS_END As String = "/TDS"
  Private Const TAGNAME_GROUPOPTION As String = "GROUPOPTION"
  Private Const TAGNAME_GROUPOPTION_END As String = "/GROUPOPTION"

  'Added for Navigate processing
  Private Const TAGNAME_NAVIGATE As String = "NAVIGATE"
  Private Const TAGNAME_NAVIGATE_END As String = "/NAVIGATE"

  Private Const TAGNAME_READONLY As String = "READONLY"
  Private Const TAGNAME_READONLY_END As String = "/READONLY"


  'added to add js function as tag start to add event code
  Private Const TAGNAME_SETCORRECTANSWER As String = "SETCORRECTANSWER"
  Private Const TAGNAME_SETCORRECTANSWER_END As String = "/SETCORRECTANSWER"



  'end of addition for navigate processing

  ' Added for variable processing
  Private Const TAGNAME_HTMLSCRIPT As String = "HTMLSCRIPT"
  Private Const TAGNAME_HTMLSCRIPT_END As String = "/HTMLSCRIPT"

  Private Const TAGNAME_SELECT As String = "SELECT"
  Private Const TAGNAME_SELECT_END As String = "/SELECT"

  Private Const TAGNAME_OPTION As String = "OPTION"
  Private Const TAGNAME_OPTION_END As String = "/OPTION"

  Private Const TAGNAME_CORRECT As String = "CORRECT"
  Private Const TAGNAME_CORRECT_END As String = "/CORRECT"

  Private Const TAGNAME_INCORRECT As String = "INCORRECT"
  Private Const TAGNAME_INCORRECT_END As String = "/INCORRECT"
  ' end of var processing

  Private Const TAGNAME_SEQUENCING As String = "SEQUENCING"
  Private Const TAGNAME_SEQUENCING_END As String = "/SEQUENCING"

  Private Const TAGNAME_TILE As String = "TILE"
  Private Const TAGNAME_TILE_END As String = "/TILE"

  Private Const TAGNAME_GRID As String = "GRID"
  Private Const TAGNAME_GRID_END As String = "/GRID"

  ' Added for Parameter tag
  Private Const TAGNAME_PARAM As String = "PARAM"

#End Region

#Region " Item Head Specific Tags "

  '                                                <!DOCTYPE Tag in Manifest.xml
  Private Const TAGNAME_DIR As String = "DIR" '    10.3.4
  ''' <summary>
  ''' DIR is one of the head-specific names in TAGS_TO_PARSE, next to SOLUTION, CSOLUTION and
  ''' VARIABLE. Of these, only VARIABLE is also in the uncachable list.
  ''' </summary>
  Private Const TAGNAME_DIR_END As String = "/DIR"

  Private Const TAGNAME_SOLUTION As String = "SOLUTION"
  Private Const TAGNAME_SOLUTION_END As String = "/SOLUTION"

  Private Const TAGNAME_CSOLUTION As String = "CSOLUTION"
  Private Const TAGNAME_CSOLUTION_END As String = "/CSOLUTION"

  Private Const TAGNAME_VARIABLE As String = "VARIABLE"
  Private Const TAGNAME_VARIABLE_END As String = "/VARIABLE"

#End Region

#Region " ITS Tags "

  Private Const TAGNAME_PASSAGE As String = "PASSAGE"
  Private Const TAGNAME_PASSAGE_END As String = "/PASSAGE"

  '10.2.0
  Private Const TAGNAME_PAGELINK As String = "PAGELINK"
  Private Const TAGNAME_PAGELINK_END As String = "/PAGELINK"

  '10.3.X
  Private Const TAGNAME_AUTOLINK As String = "AUTOLINK"
  Private Const TAGNAME_AUTOLINK_END As String = "/AUTOLINK"

  ''' <summary>
  ''' REVIEWTABLE has no end constant, and it is listed in TAGS_TO_PARSE by its opening name only.
  ''' </summary>
  Private Const TAGNAME_REVIEWTABLE As String = "REVIEWTABLE"

#End Region

#Region " Browser Specific Tags (ITS extensions / logical entity) "

  'IF-IE                  PARSED IN COMMON TAGHANDLER
  Private Const TAGNAME_IF_IE As String = "IF-IE"
  ''' <summary>
  ''' The hyphens are part of the tag names, so a parser splitting TAGS_TO_PARSE on commas keeps
  ''' "IF-NOT-IE" and "IF-NOT-WINIE" as single entries.
  ''' </summary>
  Private Const TAGNAME_IF_IE_END As String = "/IF-IE"

  'IF-NOT-IE              PARSED IN COMMON TAGHANDLER
  Private Const TAGNAME_IF_NOT_IE As String = "IF-NOT-IE"
  Private Const TAGNAME_IF_NOT_IE_END As String = "/IF-NOT-IE"

  'IF-WINIE               PARSED IN COMMON TAGHANDLER
  Private Const TAGNAME_IF_WINIE As String = "IF-WINIE"
  Private Const TAGNAME_IF_WINIE_END As String = "/IF-WINIE"

  'IF-NOT-WINIE               PARSED IN COMMON TAGHANDLER
  Private Const TAGNAME_IF_NOT_WINIE As String = "IF-NOT-WINIE"
  Private Const TAGNAME_IF_NOT_WINIE_END As String = "/IF-NOT-WINIE"

#End Region

#Region " Image Specific Tags "

  Private Const TAGNAME_IMGSCRIPT As String = "IMGSCRIPT"
  Private Const TAGNAME_IMGSCRIPT_END As String = "/IMGSCRIPT"

  Private Const TAGNAME_CPIC As String = "CPIC"
  Private Const TAGNAME_CPIC_END As String = "/CPIC"

  ''' <summary>
  ''' STRINGRESOURCE, like PARAM, REVIEWTABLE, FRAME, IFRAME and SHOWMARKER, is declared without an
  ''' end constant.
  ''' </summary>
  Private Const TAGNAME_STRINGRESOURCE As String = "STRINGRESOURCE"

  Private Const TAGNAME_IMG As String = "IMG"
  Private Const TAGNAME_IMG_END As String = "/IMG"

  Private Const TAGNAME_IMGBAR As String = "IMGBAR"
  Private Const TAGNAME_IMGBAR_END As String = "/IMGBAR"

  Private Const TAGNAME_FRAME As String = "FRAME"
  Private Const TAGNAME_FRAMESET As String = "FRAMESET"
  ''' <summary>
  ''' FRAMESET is declared with an end name, but it is not joined into TAGS_TO_PARSE, while FRAME
  ''' and IFRAME are.
  ''' </summary>
  Private Const TAGNAME_FRAMESET_END As String = "/FRAMESET"
  Private Const TAGNAME_IFRAME As String = "IFRAME"

#End Region
  Private Const TAGNAME_MARKER = "MARKER"
  Private Const TAGNAME_MARKER_END = "/MARKER"

#Region " Media Resource Tags "

  Private Const TAGNAME_MEDIAPLAYER As String = "MEDIAPLAYER"
  Private Const TAGNAME_MEDIAPLAYER_END As String = "/MEDIAPLAYER"

  Private Const TAGNAME_MEDIAGALLERY As String = "MEDIAGALLERY"
  Private Const TAGNAME_MEDIAGALLERY_END As String = "/MEDIAGALLERY"

#End Region
  Private Const TAGNAME_MEDIAPROGRESS As String = "MEDIAPROGRESS"
  Private Const TAGNAME_MEDIAPROGRESS_END As String = "/MEDIAPROGRESS"

#Region " Icon Resource Tags "

  Private Const TAGNAME_ICON As String = "ICON"
  Private Const TAGNAME_ICON_END As String = "/ICON"

  Private Const TAGNAME_GLOSSARY As String = "GLOSSARY"
  Private Const TAGNAME_GLOSSARY_END As String = "/GLOSSARY"

#End Region

#Region " Link Specific Tags "

  '10.3.4                                        also see PAGELINK  ITS Tags
  Private Const TAGNAME_PLINK As String = "PLINK"
  Private Const TAGNAME_PLINK_END As String = "/PLINK"

  Private Const TAGNAME_PLITE As String = "PLITE"
  Private Const TAGNAME_PLITE_END As String = "/PLITE"

  Private Const TAGNAME_LINK As String = "LINK"
  Private Const TAGNAME_LINK_END As String = "/LINK"

  Private Const TAGNAME_DIRECTION As String = "DIRECTION"
  Private Const TAGNAME_DIRECTION_END As String = "/DIRECTION"

#End Region

#Region " Listitems Tags "

  Private Const TAGNAME_INSTRUCTION As String = "INSTRUCTION"
  Private Const TAGNAME_INSTRUCTION_END As String = "/INSTRUCTION"

  Private Const TAGNAME_LISTITEMS As String = "LISTITEMS"
  Private Const TAGNAME_LISTITEMS_END As String = "/LISTITEMS"

#End Region

#Region " Illustration Tags "

  Private Const TAGNAME_ILLUSTRATION As String = "ILLUSTRATION"
  Private Const TAGNAME_ILLUSTRATION_END As String = "/ILLUSTRATION"

#End Region
#Region " Mathaml Tags "

  Private Const TAGNAME_LATEX As String = "LATEX"
  Private Const TAGNAME_LATEX_END As String = "/LATEX"

  Private Const TAGNAME_MATH As String = "MATH"
  Private Const TAGNAME_MATH_END As String = "/MATH"
#End Region

#Region " Statistics tags "

  Private Const TAGNAME_SHOWSTATS As String = "SHOWSTATS"
  Private Const TAGNAME_SHOWSTATS_END As String = "/SHOWSTATS"

#End Region
#Region "Two Tier tag"
  Private Const TAGNAME_LINKEDTOSECTION As String = "LINKEDTOSECTION"
  Private Const TAGNAME_LINKEDTOSECTION_END As String = "/LINKEDTOSECTION"
#End Region
  ''' <summary>
  ''' SHOWMARKER has no end constant and goes into TAGS_TO_PARSE just after MARKER. The entries in
  ''' that list are separated by commas with no spaces, and the order of entries carries no meaning
  ''' in the shown code.
  ''' </summary>
  Private Const TAGNAME_SHOWMARKER As String = "SHOWMARKER"
  'List of tags to parse
  ' &NewTagsTGP added MarkerTGP,ShowMarkerTGP,GlossaryTGP,PLinkTGP
  Private Const TAGS_TO_PARSE As String = TAGNAME_HTML & "," & _
                                                             TAGNAME_SCRIPT & "," & _
                                                               TAGNAME_LINK & "," & _
                                                              TAGNAME_STYLE & "," & _
                                                               TAGNAME_HEAD & "," & _
                                                               TAGNAME_BODY & "," & _
                                                            TAGNAME_PASSAGE & "," & _
                                                           TAGNAME_PAGELINK & "," & _
                                                           TAGNAME_ITEMPART & "," & _
                                                            TAGNAME_COMMENT & "," & _
                                                           TAGNAME_SOLUTION & "," & _
                                                           TAGNAME_VARIABLE & "," & _
                                                              TAGNAME_PARAM & "," & _
                                                           TAGNAME_CSOLUTION & "," & _
                                                                 TAGNAME_DIR & "," & _
                                                         TAGNAME_REVIEWTABLE & "," & _
                                                              TAGNAME_IF_IE & "," & _
                                                          TAGNAME_IF_NOT_IE & "," & _
                                                            TAGNAME_IF_WINIE & "," & _
                                                        TAGNAME_IF_NOT_WINIE & "," & _
                                                                TAGNAME_FRAME & "," & _
                                                               TAGNAME_IFRAME & "," & _
                                                                  TAGNAME_IMG & "," & _
                                                               TAGNAME_ANCHOR & "," & _
                                                            TAGNAME_IMGSCRIPT & "," & _
                                                      TAGNAME_STRINGRESOURCE & "," & _
                                                        TAGNAME_GROUPOPTION & "," & _
                                                           TAGNAME_AUTOLINK & "," & _
                                                               TAGNAME_MATRIX & "," & _
                                                               TAGNAME_SOURCE & "," & _
                                                               TAGNAME_TARGET & "," & _
                                                                  TAGNAME_TDL & "," & _
                                                                  TAGNAME_TDS & "," & _
                                                               TAGNAME_ANSWER & "," & _
                                                           TAGNAME_INPUTANSWER & "," & _
                                                             TAGNAME_MATCHING & "," & _
                                                             TAGNAME_NAVIGATE & "," & _
                                                           TAGNAME_HTMLSCRIPT & "," & _
                                                               TAGNAME_MARKER & "," & _
                                                           TAGNAME_SHOWMARKER & "," & _
                                                          TAGNAME_MEDIAPLAYER & "," & _
                                                         TAGNAME_MEDIAPROGRESS & "," & _
                                                                 TAGNAME_ICON & "," & _
                                                             TAGNAME_GLOSSARY & "," & _
                                                                TAGNAME_PLINK & "," & _
                                                       TAGNAME_INSERTSENTENCE & "," & _
                                                         TAGNAME_PASSAGESELECT & "," & _
                                                                TAGNAME_PLITE & "," & _
                                                            TAGNAME_DIRECTION & "," & _
                                                         TAGNAME_ILLUSTRATION & "," & _
                                                                 TAGNAME_SIGN & "," & _
                                                              TAGNAME_MCOPTION & "," & _
                                                                 TAGNAME_TEXT & "," & _
                                                                 TAGNAME_STEM & "," & _
                                                                TAGNAME_ESSAY & "," & _
                                                        TAGNAME_CONDITIONAL & "," & _
                                                       TAGNAME_OPTIONINPUT & "," & _
                                                          TAGNAME_POINTCLICK & "," & _
                                                                TAGNAME_MCROW & "," & _
                                                             TAGNAME_ICOMMENT & "," & _
                                                                  TAGNAME_U2 & "," & _
                                                            TAGNAME_READONLY & "," & _
                                                  TAGNAME_SETCORRECTANSWER & "," & _
                                                                 TAGNAME_TIP & "," & _
                                                                 TAGNAME_TTS & "," & _
                                                           TAGNAME_LISTITEMS & "," & _
                                                                 TAGNAME_CPIC & "," & _
                                                         TAGNAME_ESSAYBUTTON & "," & _
                                                        TAGNAME_ESSAYCHARCOUNT & "," & _
                                                        TAGNAME_ESSAYWORDCOUNT & "," & _
                                                         TAGNAME_ESSAYDOWNLOAD & "," & _
                                                     TAGNAME_QUERYITEMSTEM & "," & _
                                                          TAGNAME_ESSAYPREFILL & "," & _
                                                                TAGNAME_LATEX & "," & _
                                                               TAGNAME_IMGBAR & "," & _
                                                                TAGNAME_VIDEO & "," & _
                                                                TAGNAME_AUDIO & "," & _
                                                                 TAGNAME_MATH & "," & _
                                                               TAGNAME_TTABLE & "," & _
                                                                 TAGNAME_TROW & "," & _
                                                                 TAGNAME_TCOL & "," & _
                                                         TAGNAME_MCOPTIONGROUP & "," & _
                                                           TAGNAME_INSTRUCTION & "," & _
                                                      TAGNAME_DONOTSCRAMBLE & "," & _
                                                          TAGNAME_SPLITTER & "," & _
                                                        TAGNAME_NOSPLITTER & "," & _
                                                     TAGNAME_SELECT & "," & _
                                                    TAGNAME_OPTION & "," & _
                                                   TAGNAME_CORRECT & "," & _
                                                 TAGNAME_INCORRECT & "," & _
                                                     TAGNAME_GRID & "," & _
                                                        TAGNAME_SEQUENCING & "," & _
                                                             TAGNAME_TILE & "," & _
                                                    TAGNAME_MEDIAGALLERY & "," & _
                                                       TAGNAME_SHOWSTATS & "," & _
                                                                  TAGNAME_RATIONALE & "," & _
                                                     TAGNAME_LINKEDTOSECTION

  ''' <summary>
  ''' Every name here is also in TAGS_TO_PARSE, so this list is a strict subset of it.
  ''' TagParserReference hands it to the parser instead of the full list when
  ''' mblnOnlyProcessCachables is set.
  ''' </summary>
  Private Const UNCACHABLE_TAGS_TO_PARSE As String = TAGNAME_VARIABLE & "," & _
                                                               TAGNAME_HTMLSCRIPT & "," & _
                                                           TAGNAME_NAVIGATE & "," & _
                                                        TAGNAME_CONDITIONAL & "," & _
                                                            TAGNAME_LISTITEMS & "," & _
                                                                  TAGNAME_CPIC & "," & _
                                                                   TAGNAME_IMGBAR

#End Region



#Region " Private Parsing Constants "

  ''' <summary>
  ''' These attribute names are read through the tag parser's AttributeValue. RunGetHTMLScript reads
  ''' SRC through this constant and passes "Language" and "Parameter" as string literals.
  ''' </summary>
  Private Const ATTRIBUTE_NAME As String = "NAME"
  Private Const ATTRIBUTE_VALUE As String = "VALUE"
  Private Const ATTRIBUTE_SRC As String = "SRC"
  Private Const ATTRIBUTE_LANGUAGE As String = "LANGUAGE"
  Private Const VARIABLE_TESTMASTER As String = "TESTMASTER"
#End Region

#Region " Public Properties "
  Dim mstrItemType As String = ""
  ''' <summary>
  ''' Public field. It starts as an empty string rather than Nothing, so callers may concatenate or
  ''' compare it without a null check.
  ''' </summary>
  Public LinkedToSection As String = String.Empty
  Dim msbLinkedToSection As StringBuilder = Nothing
  ''' <summary>
  ''' Starts at EnumLinkedToSection, the same location value it is named after.
  ''' </summary>
  Dim mudtLocationBeforeLinkedTo As CursorLocation = CursorLocation.EnumLinkedToSection

  ''' <summary>
  ''' AppendToBody reads this only while the cursor is inside an item part. EnumPointClick and
  ''' EnumTile send text to msbPostProcessItemPart, and any other value sends it to the main body or
  ''' the current random option.
  ''' </summary>
  Private mudtCurrentItemPart As Generate.ItemPartType
  Private mstrUIName As String = String.Empty
  Private mobjMRowParamList As KeyValue = Nothing
  ''' <summary>
  ''' CurrentItemPartData always reads the last entry of this list, which makes it work as a stack
  ''' of item parts. New does not create it, so it must be assigned before any random-option text or
  ''' ParamList lookup happens.
  ''' </summary>
  Private malMCOptionItemParts As ArrayList
  Private malAvailableSequences As ArrayList
  Private mblnInMultipleChoiceRow As Boolean

  ''' <summary>
  ''' When True, AppendToBody treats item-part content like ordinary body content, whatever the
  ''' current cursor location or item part type.
  ''' </summary>
  Private mblnIsOldItemPart As Boolean

  Private mblnOldItemPartStartGenerated As Boolean

  Dim meetEssayEntryType As Generate.EssayEntry = Generate.EssayEntry.None

  ''' <summary>
  ''' Copied from the storage object when StorageObject is assigned. It is not read again if the
  ''' storage's setting changes later.
  ''' </summary>
  Private menumCachingSecurityLevel As IStorage.EnumCachingSecurity

  Private mblnHasSecuredLinks As Boolean

  ''' <summary>
  ''' Exposed read-only through HasUncachables so callers can tell whether the generated output held
  ''' content from the uncachable tag list.
  ''' </summary>
  Private mblnHasUncachables As Boolean

  ''' <summary>
  ''' Chooses between the full and uncachable tag lists. It takes effect only when
  ''' TagParserReference is assigned, so it has to be set before the parser is handed over.
  ''' </summary>
  Private mblnOnlyProcessCachables As Boolean

  Private mblnIgnoreUncachables As Boolean
  Private mblnIgnoreNavigateTags As Boolean

  'Splitter Tag should not open a new Window.
  ' Need a way to turn off parsing if necessary
  Private mblnIgnoreITSProtocolParsing As Boolean

#End Region

#Region " Private Member Variables "

  Private mstrItemPrefix As String

  'item url
  Private mstrUrid As String = Nothing

  'A variable to store if we should show/hide EssayBlocks
  Private mblnIgnoreEssayBlock As Boolean = False

  'Stores prefill string urid, to automatically add an extension
  Private mstrEssayPrefillStringUrid As String = ""
  ' To track the item part tag for postprocessing html tags.
  Private msbPostProcessItemPart As StringBuilder = Nothing


  ''' <summary>
  ''' When True, and no rationale capture is active, AppendToBody diverts all body text into
  ''' msbMCSolution, which must already be created.
  ''' </summary>
  Private mblnMCSolution As Boolean = False
  Private msbMCSolution As StringBuilder = Nothing

  ''' <summary>
  ''' Rationale capture has the highest priority in AppendToBody. Text inside a rationale goes to
  ''' msbRationale unless mblnInRationaleAnchorTag is also set. In that case the text falls through
  ''' to the remaining routing rules.
  ''' </summary>
  Private mblnInRationaleTag As Boolean = False
  Private mblnInRationaleAnchorTag As Boolean = False
  Private msbRationale As StringBuilder = Nothing

  ''' <summary>
  ''' Set and read only through QueryOptions.
  ''' </summary>
  Private mlngQueryOptions As Long = 0
  Private cachingKey As String = String.Empty

#End Region '/ Private Member Variables

#Region " Routine for returning the environment variables to get he contenttype"
  ''' <summary>
  ''' Backing field for UserAgent. It starts as Nothing, not as an empty string.
  ''' </summary>
  Private mstrUserAgent As String
  Public Property UserAgent() As String
      Get
          Return mstrUserAgent
      End Get
      Set(ByVal Value As String)
          mstrUserAgent = Value
      End Set
  End Property
#End Region

  Private mblnHasLaTeX As Boolean = False
  Private mblnHasMathML As Boolean = False
#Region " Properties useful for ItemViewer2 "

  ' used to determine if script needs to set readmode when generating,external,options for ng controls
  Private mstrUIStyle As String = String.Empty
  ''' <summary>
  ''' mblnInHtml5MultimediaTag tracks whether parsing is currently inside a multimedia tag.
  ''' mblnHasHtml5MultimediaTag records that one was seen, and callers read it through
  ''' HasHtml5MultimediaTag.
  ''' </summary>
  Private mblnInHtml5MultimediaTag As Boolean = False
  Private mblnHasHtml5MultimediaTag As Boolean = False
  Private mblnInNonScrambleTag As Boolean = False
  ''' <summary>
  ''' Prompt XML supplied from outside through VELTADORPromptsXml. Nothing in New creates it.
  ''' </summary>
  Private mxmlVELTADORPrompts As XmlDocument


  Friend Property ItemType() As String
      Get
          Return mstrItemType
      End Get
      Set(ByVal Value As String)
          mstrItemType = Value
      End Set
  End Property

  Friend Property VELTADORPromptsXml() As XmlDocument
      Get
          Return mxmlVELTADORPrompts
      End Get
      Set(ByVal Value As XmlDocument)
          mxmlVELTADORPrompts = Value
      End Set
  End Property

  Friend Property QueryOptions() As Long
      Get
          Return mlngQueryOptions
      End Get
      Set(ByVal Value As Long)
          mlngQueryOptions = Value
      End Set
  End Property
  ''' <summary>
  ''' Paired "in tag" flags for MathML and LaTeX sections. The "has" flags above are exposed through
  ''' HasMathML and HasLaTeX.
  ''' </summary>
  Private mblnInMathMLTags As Boolean = False
  Private mblnInLatexTags As Boolean = False

  Private mblnForPdf As Boolean = False
  Friend Property ForPDF() As Boolean
      Get
          Return mblnForPdf
      End Get
      Set(ByVal Value As Boolean)
          mblnForPdf = Value
      End Set
  End Property



  Friend ReadOnly Property HasLaTeX() As Boolean
      Get
          Return mblnHasLaTeX
      End Get
  End Property

  Friend ReadOnly Property HasMathML() As Boolean
      Get
          Return mblnHasMathML
      End Get
  End Property

  Friend ReadOnly Property HasHtml5MultimediaTag() As Boolean
      Get
          Return mblnHasHtml5MultimediaTag
      End Get
  End Property

  ''' <summary>
  ''' The zoom-image counter and its JavaScript array builder are shared with callers through public
  ''' properties, so a caller can carry them across several handler instances.
  ''' </summary>
  Private mintZoomImageCount As Integer = 0
  Private msbZoomImageJavascriptArray As StringBuilder = Nothing

  Public Property ZoomImageCount() As Integer
      Get
          Return mintZoomImageCount
      End Get
      Set(ByVal Value As Integer)
          mintZoomImageCount = Value
      End Set
  End Property

  Public Property ZoomImageJavascriptArray() As StringBuilder
      Get
          ' The builder is created lazily on first read. After the setter assigns Nothing, the
          ' next read returns a fresh empty builder rather than Nothing.
          If msbZoomImageJavascriptArray Is Nothing Then
              msbZoomImageJavascriptArray = New StringBuilder
          End If
          Return msbZoomImageJavascriptArray
      End Get
      Set(ByVal Value As StringBuilder)
          msbZoomImageJavascriptArray = Value
      End Set
  End Property

  Friend Property UIStyle() As String
      Get
          ' Once the navigator reports a loaded result, its UIStyle takes precedence. A value
          ' assigned through the setter is stored but hidden while that holds. Without a
          ' navigator, or before a result is loaded, the local value is returned.
          If Me.mobjNavigator IsNot Nothing AndAlso Me.mobjNavigator.IsResultLoaded Then
              Return Me.mobjNavigator.UIStyle
          Else
              Return mstrUIStyle
          End If
      End Get
      Set(ByVal Value As String)
          mstrUIStyle = Value
      End Set
  End Property

#End Region

#Region " Private Methods"
  Private mblnMCRowTBodyStartApplied As Boolean = False
  Private mblnMCRowTBodyEndApplied As Boolean = False
  ''' <summary>
  ''' mudtPreConditionalCurLoc keeps a cursor location apart from mudtCurLoc. mudtCurLoc is the
  ''' location AppendToBody consults and CursorLoc assigns.
  ''' </summary>
  Private mudtPreConditionalCurLoc As CursorLocation
  Private mblnCommentFlag As Boolean
  Private mstrCommentTag As String = String.Empty
  Private mudtCurLoc As CursorLocation
#End Region

#Region " Instantiate Shared Members "
  ''' <summary>
  ''' Exposed read-only through ItemSolutionCount. It starts at zero.
  ''' </summary>
  Private mlngSolutionCount As Integer
#End Region

#Region " New "

  ''' <summary>
  ''' Creates only the output buffers and the item-level parameter list. The parser, storage,
  ''' navigator and generator stay Nothing until their write-only properties are assigned.
  ''' </summary>
  Public Sub New()

      mobjItemHead = New StringBuilder()
      With mobjItemHead
          ' Capacity only reserves room for 32000 characters up front to cut reallocations for
          ' typical items. Longer content still grows the builder automatically.
          .Capacity = 32000
      End With

      mobjItemBody = New StringBuilder()
      With mobjItemBody
          .Capacity = 32000
      End With

      mobjBodyAttribute = New StringBuilder

      ' The item-level parameter list that ParamList returns when no random option is open.
      mobjParamList = New KeyValue

  End Sub

#End Region

#Region " Private Methods with ItemPartData "

  'KeyValue containing parameters in the PARAM tags from the Item Body.
  'If ITEMPART has attributes, they are added to the KeyValue object.
  Dim mobjParamList As KeyValue

  ''' <summary>
  ''' Returns the last entry of malMCOptionItemParts cast to ItemPartData. A Nothing entry yields
  ''' Nothing. An empty list makes the index -1, so ArrayList throws ArgumentOutOfRangeException. An
  ''' entry of another type makes CType throw InvalidCastException.
  ''' </summary>
  Private ReadOnly Property CurrentItemPartData() As ItemPartData
      Get
          Dim objItemPart As Object = malMCOptionItemParts(malMCOptionItemParts.Count - 1)
          If objItemPart Is Nothing Then
              Return Nothing
          End If
          Return CType(objItemPart, ItemPartData)
      End Get
  End Property

  ''' <summary>
  ''' Only EnumHead goes to the head buffer. Every other location, including values that have no
  ''' case here, goes through AppendToBody's routing.
  ''' </summary>
  Private Sub AppendToItem(ByVal stringData As String, ByVal location As CursorLocation)
      Select Case location
          Case CursorLocation.EnumHead
              AppendToHead(stringData)
          Case Else
              AppendToBody(stringData)
      End Select
  End Sub

  ''' <summary>
  ''' The first branch that matches wins. For example, with the cursor at EnumItemPart,
  ''' mblnIsOldItemPart False, no rationale, solution or row active, and the item part type
  ''' EnumTile, text goes to msbPostProcessItemPart even if a random option is open. With
  ''' mblnIsOldItemPart True, the same text goes to mobjItemBody.
  ''' </summary>
  Private Sub AppendToBody(ByVal stringData As String)
      If mblnInRationaleTag AndAlso Not mblnInRationaleAnchorTag Then
          msbRationale.Append(stringData)
      ElseIf mblnMCSolution Then
          msbMCSolution.Append(stringData)
      ElseIf mobjMRow IsNot Nothing Then
          ' Inside a multiple-choice row, text that belongs to a possible random option goes to
          ' that option's own contents. This keeps options apart from the row markup around them.
          If Not mblnInPossibleRandomOption Then
              mobjMRow.Append(stringData)
          Else
              ' Expects the last entry of malMCOptionItemParts to be a non-Nothing ItemPartData.
              ' If it is Nothing, Contents cannot be reached and the append throws
              ' NullReferenceException.
              CurrentItemPartData.Contents.Append(stringData)
          End If
      ElseIf (mudtCurLoc <> CursorLocation.EnumItemPart AndAlso mudtCurLoc <> CursorLocation.EnumItemPartChars) OrElse mblnIsOldItemPart Then
          If Not mblnInPossibleRandomOption Then
              mobjItemBody.Append(stringData)
          Else
              CurrentItemPartData.Contents.Append(stringData)
          End If
      Else
          ' Reached only for new-style item parts while the cursor is at EnumItemPart or
          ' EnumItemPartChars.
          Select Case mudtCurrentItemPart
              Case Generate.ItemPartType.EnumPointClick, Generate.ItemPartType.EnumTile
                  msbPostProcessItemPart.Append(stringData)
              Case Else
                  If Not mblnInPossibleRandomOption Then
                      mobjItemBody.Append(stringData)
                  Else
                      CurrentItemPartData.Contents.Append(stringData)
                  End If
          End Select
      End If
  End Sub

  ''' <summary>
  ''' Head text bypasses all the body routing flags, so rationale, solution, row and random-option
  ''' state never redirect it.
  ''' </summary>
  Private Sub AppendToHead(ByVal stringData As String)
      mobjItemHead.Append(stringData)
  End Sub

  ''' <summary>
  ''' ParamList contains the parameters in the PARAM tags from the Item Body.
  ''' If ITEMPART has attributes, they are added to the ParamList keyvalue object.
  ''' ParamList has one ParamList for each ItemPart, Conditional and MCRow.
  ''' </summary>
  ''' <value>ParamList</value>
  ''' <returns>Returns the current item part's ParamList inside a possible random option, otherwise the item's ParamList</returns>
  Private ReadOnly Property ParamList() As KeyValue
      Get
          ' Sends parameter reads and writes to the innermost random option while one is open, and
          ' to the item-wide list otherwise. This relies on the same last-entry rule as
          ' CurrentItemPartData.
          If mblnInPossibleRandomOption Then
              Return CurrentItemPartData.ParamList
          Else
              Return mobjParamList
          End If
      End Get
  End Property

#End Region

#Region " Public Properties "

  Friend Property IgnoreEssayBlock() As Boolean
      Get
          Return mblnIgnoreEssayBlock
      End Get
      Set(ByVal Value As Boolean)
          mblnIgnoreEssayBlock = Value
      End Set
  End Property

  ''' <summary>
  ''' Public counters used to build unique ids. A caller can carry them between handler instances
  ''' through the properties below.
  ''' </summary>
  Private mintTooltipCount As Integer = 0
  Private mintImageCount As Integer = 0
  ' Used for unique ids for OCX/ACTIVEX objects for tooltips

  Public Property TooltipCount() As Integer
      Get
          Return mintTooltipCount
      End Get
      Set(ByVal Value As Integer)
          mintTooltipCount = Value
      End Set
  End Property

  Public Property ImageCount() As Integer
      Get
          Return mintImageCount
      End Get
      Set(ByVal Value As Integer)
          mintImageCount = Value
      End Set
  End Property

  Public ReadOnly Property EssayEntryType() As Generate.EssayEntry
      Get
          Return meetEssayEntryType
      End Get
  End Property

  Private mblnSetToReadOnly As Boolean = False
  Public ReadOnly Property SetToReadOnly() As Boolean
      Get
          Return mblnSetToReadOnly
      End Get
  End Property

  Private mstrItemAnswer As String = String.Empty
  Private mblnSetCorrectAnswer As Boolean = False
  Private mblnHasTips As Boolean = False
  ''' <summary>
  ''' This single flag drives both ParamList and the random-option diversions in AppendToBody. It
  ''' must be cleared when an option closes, or later text keeps going to the last item part.
  ''' </summary>
  Private mblnInPossibleRandomOption As Boolean = False

  Private mstrQueryStringData As String = String.Empty
  Public Property QueryStringData() As String
      Get
          Return mstrQueryStringData
      End Get
      Set(ByVal Value As String)
          mstrQueryStringData = Value
      End Set
  End Property

  Public Property IgnoreITSProtocolParsing() As Boolean
      Get
          Return mblnIgnoreITSProtocolParsing
      End Get
      Set(ByVal Value As Boolean)
          mblnIgnoreITSProtocolParsing = Value
      End Set
  End Property

  ''' <summary>
  ''' Reads the Language, SRC and Parameter attributes of the tag the parser is currently on. It
  ''' loads the script text from storage, runs the script's GetHTML function with Parameter as its
  ''' argument, and parses the returned HTML for tags again. It returns String.Empty when SRC is
  ''' empty or the loaded script is empty.
  ''' </summary>
  Private Function RunGetHTMLScript() As String

      'Calls GetHTML method of HTMLSCRIPT Tag

      'Other variables
      Dim strScript As String = Nothing
      Dim strLanguage As String = Nothing
      Dim strSRC As String = Nothing
      Dim strParameter As String = Nothing
      Dim objScriptEngine As ScriptEngine = Nothing
      Dim strVARSOR As String = Nothing

      Try

          With mobjTagParser

              'Get LANGUAGE attribute
              strLanguage = .AttributeValue("Language")

              'Updated code to include Parameter Labels
              'Get SRC attribute
              strSRC = .AttributeValue(ATTRIBUTE_SRC)

              'Get Paramater attribute
              strParameter = .AttributeValue("Parameter")

              'Now get HTML from Script
              If Not String.IsNullOrEmpty(strSRC) Then
                  'If SRC starts with 'its://", it's a resource protocol
                  ' so truncate it and retrieve it from PVS
                  If strSRC.StartsWith("its://", StringComparison.Ordinal) Then
                      strSRC = strSRC.Remove(0, 6)
                  End If

                  ' mstrLanguage is the content language given through the Language property and
                  ' passed to storage. It is separate from strLanguage, which names the scripting
                  ' engine.
                  strScript = Me.mobjStorage.GetString(strSRC, mstrLanguage)

                  ' With no Language attribute the script runs as VBScript. Either way the name is
                  ' lower-cased before the engine is created, so "JScript" and "jscript" choose
                  ' the same engine.
                  If String.IsNullOrEmpty(strLanguage) Then
                      strLanguage = "vbscript" ' Default Scripting Language.
                  End If

                  'Init Script Control
                  objScriptEngine = New ScriptEngine(strLanguage.ToLowerInvariant())

                  'Set ScriptVariables to global object of scripting
                  'so that it's available in the script
                  objScriptEngine.SetGlobalItem("ScriptVariables", mobjNavigator.ScriptingObject)

                  ' An empty or missing script skips execution. The engine was still created and
                  ' is disposed in Finally, and the function then returns String.Empty.
                  If Not String.IsNullOrEmpty(strScript) Then
                      ' Parse the script
                      Dim script As ParsedScript = objScriptEngine.Parse(strScript)
                      ' Get the HTML from the script

                      strVARSOR = DirectCast(script.CallMethod("GetHTML", strParameter), String)

                      ' The script's HTML goes back through ParseTags, so tags written by the
                      ' script are handled like authored content. DirectCast requires GetHTML to
                      ' return a String, or Nothing.
                      Return ParseTags(strVARSOR, True)

                  End If
              End If
          End With

      Catch parseError As ScriptException
          ' Wraps the script error in a general Exception. The message lists number, source,
          ' description, line, column and text, one per tab-indented line, and the original error
          ' is kept as the inner exception.
          Dim exText As New StringBuilder

          'Catch script error and create exception
          exText.Append("RunGetHTMLScript Script Error")
          exText.Append(Utility.NewLine)
          exText.Append(Utility.NewLine)
          exText.Append(Utility.TabChar)
          exText.Append("Number: ")
          exText.Append(parseError.Number)
          exText.Append(Utility.NewLine)
          exText.Append(Utility.TabChar)
          exText.Append("Source: ")
          exText.Append(parseError.Source)
          exText.Append(Utility.NewLine)
          exText.Append(Utility.TabChar)
          exText.Append("Description: ")
          exText.Append(parseError.Description)
          exText.Append(Utility.NewLine)
          exText.Append(Utility.TabChar)
          exText.Append("Line: ")
          exText.Append(parseError.Line)
          exText.Append(Utility.NewLine)
          exText.Append(Utility.TabChar)
          exText.Append("Column: ")
          exText.Append(parseError.Column)
          exText.Append(Utility.NewLine)
          exText.Append(Utility.TabChar)
          exText.Append("Text: ")
          exText.Append(parseError.Text)
          exText.Append(Utility.NewLine)
          Throw New Exception(exText.ToString, parseError)
      Catch ex As Exception
          ' Any other exception is rethrown unchanged with its stack trace. Only ScriptException
          ' is wrapped.
          Throw
      Finally
          ' The engine is Nothing when SRC was empty or a failure happened before it was created.
          ' Otherwise it is disposed whether the script succeeded or threw.
          If Not objScriptEngine Is Nothing Then
              objScriptEngine.Dispose()
          End If
      End Try

      Return String.Empty

  End Function

#End Region

#Region " Private Methods - Generation "

  ''' <summary>
  ''' Write-only switch. The shown code only stores the value.
  ''' </summary>
  Friend WriteOnly Property IgnoreNavigateTags() As Boolean
      Set(ByVal Value As Boolean)
          mblnIgnoreNavigateTags = Value
      End Set
  End Property

#Region " Private Method - Generate "

  Private mblnDoNotScramble As Boolean = False
  ''' <summary>
  ''' Setting True also turns off scrambling on the Generate object, so GenerateObject must be
  ''' assigned first or the setter throws NullReferenceException. Setting False does not turn
  ''' scrambling back on.
  ''' </summary>
  Friend WriteOnly Property DoNotScramble() As Boolean
      Set(ByVal Value As Boolean)
          mblnDoNotScramble = Value
          If Value Then
              ' The issue was notification/bulletins were generated in the subject/body of e-mail bull creation screen
              mobjGenerate.Scramble = False
          End If
      End Set
  End Property

  ''' <summary>
  ''' Stored for the parsing code to read. It has no effect on which tag list the parser receives.
  ''' </summary>
  Friend WriteOnly Property IgnoreUncachables() As Boolean
      Set(ByVal Value As Boolean)
          mblnIgnoreUncachables = Value
      End Set
  End Property

  ''' <summary>
  ''' Must be set before TagParserReference is assigned, because the tag list is chosen only at that
  ''' moment. Changing it later does not change the parser's list unless the parser is assigned
  ''' again.
  ''' </summary>
  Friend WriteOnly Property OnlyProcessCachables() As Boolean
      Set(ByVal Value As Boolean)
          mblnOnlyProcessCachables = Value
      End Set
  End Property

  Friend ReadOnly Property HasUncachables() As Boolean
      Get
          Return mblnHasUncachables
      End Get
  End Property

  Friend ReadOnly Property HasTips() As Boolean
      Get
          Return mblnHasTips
      End Get
  End Property

  Friend ReadOnly Property HasSecuredLinks() As Boolean
      Get
          Return mblnHasSecuredLinks
      End Get
  End Property

#End Region




  ''' <summary>
  ''' Sets the location that AppendToBody tests against EnumItemPart and EnumItemPartChars when
  ''' deciding where body text goes.
  ''' </summary>
  Friend WriteOnly Property CursorLoc() As CursorLocation
      Set(ByVal Value As CursorLocation)
          mudtCurLoc = Value
      End Set
  End Property

  Private mobjStorage As IStorage
  ''' <summary>
  ''' Besides keeping the storage reference, this copies its CachingSecurity once. Assigning Nothing
  ''' clears the reference but keeps the previously copied level.
  ''' </summary>
  Public WriteOnly Property StorageObject() As IStorage
      Set(ByVal Value As IStorage)
          mobjStorage = Value
          If mobjStorage IsNot Nothing Then
              menumCachingSecurityLevel = mobjStorage.CachingSecurity
          End If
      End Set
  End Property

  Private mobjNavigator As Navigator
  ''' <summary>
  ''' Needed by RunGetHTMLScript for its ScriptingObject, and read by UIStyle when it is not
  ''' Nothing.
  ''' </summary>
  Public WriteOnly Property NavigatorObject() As Navigator
      Set(ByVal Value As Navigator)
          mobjNavigator = Value
      End Set
  End Property

  Private mobjGenerate As Generate
  Public WriteOnly Property GenerateObject() As Generate
      Set(ByVal Value As Generate)
          mobjGenerate = Value
      End Set
  End Property

  Private mstrLanguage As String
  ''' <summary>
  ''' The content language passed to storage string lookups, for example the script lookup in
  ''' RunGetHTMLScript.
  ''' </summary>
  Public WriteOnly Property Language() As String
      Set(ByVal Value As String)
          mstrLanguage = Value
      End Set
  End Property

  Private mudtBrowserType As Generate.BrowserType
  Public WriteOnly Property Browser() As Generate.BrowserType
      Set(ByVal Value As Generate.BrowserType)
          mudtBrowserType = Value
      End Set
  End Property

  Private mdecBrowserVersion As Decimal
  ''' <summary>
  ''' Stored together with Browser so browser-specific handling can use both type and version.
  ''' </summary>
  Public WriteOnly Property BrowserVersion() As Decimal
      Set(ByVal Value As Decimal)
          mdecBrowserVersion = Value
      End Set
  End Property

#End Region


#Region " Public Properties - Variables Generated from Item Content"


  'StringBuilder containing items in the HEAD section of the Item HTML.  ie. Title, Solution
  Private mobjItemHead As StringBuilder


  'StringBuilder containing items in the BODY section of the Item HTML.
  Private mobjItemBody As StringBuilder

  ''' <summary>
  ''' Collects extra attributes for the BODY element. Callers read it through BodyAttribute.
  ''' </summary>
  Private mobjBodyAttribute As StringBuilder

  ''' <summary>
  ''' A non-Nothing value means a multiple-choice row is being built. While that holds, AppendToBody
  ''' sends body text here instead of to mobjItemBody.
  ''' </summary>
  Private mobjMRow As StringBuilder

  'String containing the value for the Onload event handler attribute of the Body tag
  Private mstrOnLoadAttribute As String = String.Empty

#End Region

#Region " Static Variables "

#Region " Public Properties - Proxy Methods for Generate Class "

  ''' <summary>
  ''' Each read calls ToString and builds a new string from the whole buffer, so callers reading it
  ''' often should keep the result.
  ''' </summary>
  Public ReadOnly Property ItemHead() As String
      Get
          Return mobjItemHead.ToString
      End Get
  End Property

  Public ReadOnly Property ItemBody() As String
      Get
          Return mobjItemBody.ToString
      End Get
  End Property

  Public ReadOnly Property BodyAttribute() As String
      Get
          Return mobjBodyAttribute.ToString
      End Get
  End Property
  ''' <summary>
  ''' Returns the onload handler text for the BODY tag, kept apart from the attributes in
  ''' BodyAttribute.
  ''' </summary>
  Public ReadOnly Property BodyOnLoadValue() As String
      Get
          Return mstrOnLoadAttribute
      End Get
  End Property

  Public ReadOnly Property ItemSolutionCount() As Integer
      Get
          Return mlngSolutionCount
      End Get
  End Property

  Private mudtTarget As Generate.TargetType
  ''' <summary>
  ''' Read-write target type for generation. The shown code only stores the value.
  ''' </summary>
  Public Property Target() As Generate.TargetType
      Get
          Return mudtTarget
      End Get
      Set(ByVal Value As Generate.TargetType)
          mudtTarget = Value
      End Set
  End Property

#End Region

#Region " Private Constants "

  Private mobjTagParser As TagParser
  ''' <summary>
  ''' Installs the tag list at assignment time: TAGS_TO_PARSE normally, or UNCACHABLE_TAGS_TO_PARSE
  ''' when OnlyProcessCachables was set beforehand. Assigning Nothing skips this and leaves no
  ''' parser reference.
  ''' </summary>
  Public WriteOnly Property TagParserReference() As TagParser Implements ITagHandler.TagParserReference
      Set(ByVal Value As TagParser)
          mobjTagParser = Value
          If mobjTagParser IsNot Nothing Then
              If Not mblnOnlyProcessCachables Then
                  mobjTagParser.TagsToParse = TAGS_TO_PARSE
              Else
                  mobjTagParser.TagsToParse = UNCACHABLE_TAGS_TO_PARSE
              End If
          End If
      End Set
  End Property

#End Region

#End Region


End Class
