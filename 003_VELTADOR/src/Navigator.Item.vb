Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports VELTADOR.Storage
Imports ITS.Scripting

Public Class Item

    Public WeakNavigator As WeakReference

    Private mdsEssay As DataSet
    Private mblnEssayInDataset As Boolean
    Private mobjItem As XmlElement
    Private mobjResultItem As XmlElement
    Private mobjXMLResult As XmlDocument
    Private mobjSection As XmlElement
    Private mstrDiagnostic As String
    Private mstrSection As String
    Private mstrItemType As String = ""
    Private mstrIWItemType As String = ""
    Private mstrIWItemDescription As String = ""
    Private mstrItemEssayId As String = ""
    Private mstrCopyAnswer As String
    Private mblnAnswerCopied As Boolean = False
    Private mintCountingGroupIndex As Integer = 0

    Private Const OBJECTTYPE_SURVEY As String = "5"
    Private Const OBJECTTYPE_TUTORIAL As String = "6"


    Public Property ItemElement As XmlElement
        'For every VELTADORResult the Element values may not be known, so we are setting Element only after retirving the
        'required VELTADORResult from database through repository. On setting the Item element to Item object, the variables
        'used for caching will be reset. So the next call for variable will re-read with newly set element.
        Set(ByVal value As XmlElement)
            'when element is changed to another VELTADORResult element object, reset internal cache variables.
            mobjSection = Nothing
            ' Clearing mstrItemType makes ItemType re-read the new element. The essay fields
            ' are reset so the essay row is fetched again for the new item.
            mstrItemType = Nothing
            mstrIWItemType = ""
            mstrIWItemDescription = ""

            'Reset essay dataset related variables.
            mblnEssayInDataset = False
            mdsEssay = Nothing
            mstrItemEssayId = ""
            mblnAnswerCopied = False
            mobjItem = value
        End Set
        Get
            Return mobjItem
        End Get
    End Property

    Public ReadOnly Property RandomOptions() As Boolean
        Get
            Dim longOverrides As Int64 = 0
            Dim strValue As String
            ' Domc items are always shuffled, whatever the override or the attribute says.
            If Domc = True Then
                Return True
            End If

            '// if we are navigating with random options override then we will not take the value from ResultItemElement - 
            '// we shall use the value in ItemElement itself.
            If WeakNavigator IsNot Nothing AndAlso WeakNavigator.IsAlive Then
                longOverrides = CType(WeakNavigator.Target, Navigator).TestOverrides
            End If

            ' With override bit 8 set, the item's own RandomOptions is ignored and the value
            ' is False.
            If (longOverrides And 8) <> 8 Then
                strValue = VELTADORUtility.GetInheritedAttribute(mobjItem, "RandomOptions")
                If (String.IsNullOrEmpty(strValue) = False) Then
                    ' The attribute is numeric: "1" gives True and "0" False, while text such
                    ' as "true" throws.
                    Return (Convert.ToBoolean(Convert.ToInt16(strValue)))
                End If
            End If

            Return False
        End Get
    End Property

    Public ReadOnly Property NumDistractors() As Integer
        Get
            'Returns the total number of distractors in the item
            Dim longOverrides As Int64 = 0
            Dim strValue As String
            If WeakNavigator IsNot Nothing AndAlso WeakNavigator.IsAlive Then
                longOverrides = CType(WeakNavigator.Target, Navigator).TestOverrides
            End If

            '// if we are navigating with random options override then we will not take the "Number of Distractors" from ResultItemElement - 
            '// we shall use the value in ItemElement itself.
            If (longOverrides And 8) <> 8 Then
                ' The same override bit as RandomOptions; when it is set the count is 0.
                strValue = VELTADORUtility.GetInheritedAttribute(mobjItem, "NumDistractors")
                If (String.IsNullOrEmpty(strValue) = False) Then
                    Return (Convert.ToInt32(strValue))
                End If
            End If

            Return (0)
        End Get
    End Property

    Public ReadOnly Property UseMaxScore() As Boolean
        Get
            Dim AutoMaxScore As String = VELTADORUtility.GetAttributeValue(ItemElement, "AutoMaxScore", "0")
            Return AutoMaxScore.Equals("1", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Property PassageHighlight As String
        Get
            Return VELTADORUtility.GetAttributeValue(ResultItemElement, "PH", "")
        End Get
        Set
            VELTADORUtility.SetAttributeValue(ResultItemElement, "PH", value)
        End Set
    End Property

    Public ReadOnly Property ReportingGroups As String
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property NumRetries() As Int16
        Get
            Dim strValue As String
            strValue = VELTADORUtility.GetInheritedAttribute(ResultItemElement, "Retries")
            If (Not String.IsNullOrEmpty(strValue)) Then
                Return (Convert.ToInt16(strValue))
            Else
                Return (0)
            End If
        End Get
    End Property

    Public ReadOnly Property NumAnswers() As Integer
        Get
            Dim longOverrides As Int64 = 0
            Dim strValue As String
            If WeakNavigator IsNot Nothing AndAlso WeakNavigator.IsAlive Then
                longOverrides = CType(WeakNavigator.Target, Navigator).TestOverrides
            End If

            If (longOverrides And 8) <> 8 Then
                ' The same override bit as RandomOptions; when it is set the count is 0.
                strValue = VELTADORUtility.GetInheritedAttribute(mobjItem, "NumAnswers")
                If (String.IsNullOrEmpty(strValue) = False) Then
                    Return (Convert.ToInt32(strValue))
                End If
            End If
            Return (0)
        End Get
    End Property

    Public ReadOnly Property RandomExceptions() As String
        Get
            Dim [overrides] As Int64 = 0
            Dim value As String

            If WeakNavigator IsNot Nothing AndAlso WeakNavigator.IsAlive Then
                [overrides] = CType(WeakNavigator.Target, Navigator).TestOverrides
            End If

            ' Check whether the Random Exceptions attribute is overrided during test navigation
            If ([overrides] And 8) <> 8 Then
                value = VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "RandomExceptions", XMLResult.DocumentElement.GetAttribute("Language"))
                If (String.IsNullOrEmpty(value) = False) Then
                    Return (value)
                End If
            End If
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ItemID() As String
        Get
            Return (mobjItem.GetAttribute("Name"))
        End Get
    End Property

    Public ReadOnly Property TabTitle As String
        Get
            Dim titleValue As String = VELTADORUtility.GetAttributeValue(mobjItem, "TabTitle", "")
            If Not String.IsNullOrEmpty(titleValue) Then
                Return titleValue
            Else
                Dim localItemId As String = ItemID
                ' Without a TabTitle, the title is the part after the last '.' of the item
                ' name: "A.B.Q12" gives "Q12".
                Dim index As Integer = localItemId.LastIndexOf(".", StringComparison.Ordinal)
                If index >= 0 Then
                    Return localItemId.Substring(index + 1)
                Else
                    Return localItemId
                End If
            End If
        End Get
    End Property

    Public Property ItemEssayID() As String
        Get
            'If the item id is not available in dataset or item id is not loaded into local memory 
            'datasets then try to read latest data. While reading latest data we are overwriting the 
            'already existing itemessay id. See SaveEssay function. 
            'In some rare seneraios during the read operation dataset may contain old data if essay 
            'file record with that item id is not avaliable then reader will return empty dataset 
            'when we are overwriting itemessayid. To avoid such conditions we are skipping null check 
            'condition after the read operation.
            If (mstrItemEssayId.Length = 0 OrElse mblnEssayInDataset = False) Then
                If GetEssayData() = True Then
                    If mdsEssay.Tables(0).Rows(0).IsNull("ItemEssayId") = False Then
                        mstrItemEssayId = Convert.ToString(mdsEssay.Tables(0).Rows(0).Item("ItemEssayId"))
                    Else
                        'reset to old value if data is not available in dataset.
                        mstrItemEssayId = ""
                    End If
                End If
            End If
            Return (mstrItemEssayId)
        End Get
        Set(value As String)
            mstrItemEssayId = value
        End Set
    End Property

    Public ReadOnly Property ItemSequence As String
        Get
            If (IsTutorialItem() = True) Then
                Return "0"
            Else
                Return (VELTADORUtility.GetAttributeValue(mobjItem, "InitSeq", ""))
            End If
        End Get
    End Property

    Public ReadOnly Property ItemType() As String
        Get
            If (String.IsNullOrEmpty(mstrItemType)) Then
                ' Cached until ItemElement is set. Without an attribute, items default to
                ' MultipleChoice, remote items to RemoteItem, and anything else to Display.
                mstrItemType = VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "ItemType", XMLResult.DocumentElement.GetAttribute("Language"))
                If (mstrItemType.Length = 0) Then
                    If ObjectType = Navigator.ObjectType.objItem Then
                        mstrItemType = "MultipleChoice"
                    ElseIf ObjectType = Navigator.ObjectType.objRemoteItem Then
                        mstrItemType = "RemoteItem"
                    Else
                        mstrItemType = "Display"
                    End If
                End If
            End If
            Return mstrItemType
        End Get
    End Property

    ''' <summary>
    ''' This is the original type for each item.
    ''' Do NOT adjust the type to anything else.
    ''' </summary>
    Public ReadOnly Property IWItemType As String
        Get
            If (String.IsNullOrEmpty(mstrIWItemType)) Then
                mstrIWItemType = VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "IWItemTypeCode", XMLResult.DocumentElement.GetAttribute("Language"))
                If (mstrIWItemType.Length = 0) Then
                    If ObjectType = Navigator.ObjectType.objRemoteItem Then
                        mstrIWItemType = "RemoteItem"
                    Else
                        ' Falls back to ItemType, so it can also be one of ItemType's
                        ' defaults.
                        mstrIWItemType = ItemType
                    End If
                End If
            End If
            Return mstrIWItemType
        End Get
    End Property

    ''' <summary>
    ''' This type is not always populated.
    ''' To find the original type of each item, use the IWItemType property.
    ''' </summary>
    Public ReadOnly Property IWItemDescription As String
        Get
            If (String.IsNullOrEmpty(mstrIWItemDescription)) Then
                mstrIWItemDescription = VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "IWItemTypeDescription", XMLResult.DocumentElement.GetAttribute("Language"))
                If (mstrIWItemDescription.Length = 0) Then
                    If ObjectType = Navigator.ObjectType.objRemoteItem Then
                        mstrIWItemDescription = "RemoteItem"
                    Else
                        mstrIWItemDescription = ItemType
                    End If
                End If
            End If
            Return mstrIWItemDescription
        End Get
    End Property

    Public ReadOnly Property Weight As Decimal
        Get
            ' Invariant culture, default 1. It multiplies the calculated raw score, and it is
            ' the score given to a correct Domc item.
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValue(mobjItem, "Weight", "1"), CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property CountMe As String
        Get
            Return VELTADORUtility.GetAttributeValue(mobjItem, "CountMe", "1")
        End Get
    End Property

    Public Property Deliverable As Navigator.DeliverableOptions
        Get
            ' Stored as the integer value of the enum.
            Return CType(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Del", "0")), Navigator.DeliverableOptions)
        End Get
        Set(ByVal value As Navigator.DeliverableOptions)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "Del", Convert.ToInt32(value).ToString())
        End Set
    End Property

    Public ReadOnly Property MinHeight As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(ItemElement, "MinHeight", "0"))
        End Get
    End Property

    Public ReadOnly Property MinWidth As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(ItemElement, "MinWidth", "0"))
        End Get
    End Property

    Public ReadOnly Property NotTouch() As Boolean
        Get
            Dim value = VELTADORUtility.GetAttributeValue(ItemElement, "NotTouch", "0")
            ' Any value other than "0", including "false", counts as set.
            Return (Not value.Equals("0"))
        End Get
    End Property

    Public ReadOnly Property IsVisible As Boolean
        Get
            If Deliverable = Navigator.DeliverableOptions.delvNeverShow Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property DefaultOptionWeight() As Decimal
        Get
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "DefaultOptionWeight", XMLResult.DocumentElement.GetAttribute("Language"), "0"), CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return (VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "Description", XMLResult.DocumentElement.GetAttribute("Language")))
        End Get
    End Property

    Public ReadOnly Property ReviewDescription() As String
        Get
            Return (VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "ReviewDescription", XMLResult.DocumentElement.GetAttribute("Language"), Description))
        End Get
    End Property

    Public ReadOnly Property SkipOnReview As Boolean
        Get
            Dim value = VELTADORUtility.GetAttributeValue(ResultItemElement, "SOR", "0")
            Return (value.Equals("1", StringComparison.Ordinal) OrElse (Not value.Equals("0", StringComparison.Ordinal) AndAlso Convert.ToBoolean(value)))
        End Get
    End Property

    Public ReadOnly Property URID As String
        Get
            Return VELTADORUtility.GetAttributeValue(mobjItem, "URID", "").Replace("\"c, "/"c)
        End Get
    End Property


    Public ReadOnly Property IsAnswerLock As Boolean
        Get
            Dim parentElement As XmlElement = VELTADORUtility.GetParentElement(mobjItem)
            ' Needs both GFD 2 and a non-zero AnswerLock on the parent element, and both are
            ' read as integers.
            Return ((Convert.ToInt32(VELTADORUtility.GetAttributeValue(parentElement, "GFD", "0")) = 2) AndAlso
                    Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(parentElement, "AnswerLock", "0"))))
        End Get
    End Property

    Public ReadOnly Property AnswerLockSequence As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "ALS", "0"))
        End Get
    End Property

    Public ReadOnly Property AnswerLockCount As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(VELTADORUtility.GetParentElement(mobjResultItem), "ALC", "0"))
        End Get
    End Property

    Public ReadOnly Property IsTimedOut() As Boolean
        Get
            Return (VELTADORUtility.GetAttributeValue(mobjResultItem, "TO", "0").Equals("1"))
        End Get
    End Property

    Public Property IsReadOnly() As Boolean
        Get
            ' Stored as the text "True". Setting False removes the attribute instead of
            ' writing it.
            Return (Convert.ToBoolean(VELTADORUtility.GetAttributeValue(ResultItemElement, "ronly", "False")))
        End Get
        Set(ByVal value As Boolean)
            If (value = True) Then
                VELTADORUtility.SetAttributeValue(ResultItemElement, "ronly", "True")
            Else
                If Not (ResultItemElement.GetAttribute("ronly") Is Nothing) Then
                    ResultItemElement.RemoveAttribute("ronly")
                End If
            End If
        End Set
    End Property

    Public Property StrikeoutList() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(ResultItemElement, "so", ""))
        End Get
        Set(ByVal value As String)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "so", value)
        End Set
    End Property

    ''' <summary>
    ''' Adds completeModifier to TC on objElement and on every ancestor whose TQ is above 0;
    ''' elements without TQ are passed through. Recursion stops when the element is Nothing.
    ''' </summary>
    Private Sub SetCompleteCount(ByVal objElement As XmlElement, ByVal completeModifier As Integer)
        Dim CompleteCount As Integer

        If Not (objElement Is Nothing) Then
            If Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "TQ", "0")) > 0 Then
                CompleteCount = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objElement, "TC", "0"))
                VELTADORUtility.SetAttributeValue(objElement, "TC", (CompleteCount + completeModifier).ToString)
            End If

            SetCompleteCount(VELTADORUtility.GetParentElement(objElement), completeModifier)
        End If

    End Sub

    ''' <summary>
    ''' Marks the item complete and correct. The stored answer becomes CorrectAnswer, or else
    ''' the first Key1 alternative (Key1 "2,4;1" gives "2,4"), converted to the shuffled order
    ''' when there is one. Writing Answer also grades it, before the flags below force complete
    ''' and correct. Domc items keep their ans.
    ''' </summary>
    Public Sub SetCorrectAnswer()
        ' Notes: The answer must be stored in this process to avoid the answer never updated with the correct 
        '        answer in the atimon result when the student is navigated to another item previous to first 
        '        attempt to switch from the current item.
        Dim correctAnswer As String = VELTADORUtility.GetAttributeValue(mobjItem, "CorrectAnswer")
        If String.IsNullOrEmpty(correctAnswer) Then
            Dim result() As String = Me.Key.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            If result IsNot Nothing AndAlso result.Length > 0 Then correctAnswer = result(0)
        End If

        If Not String.IsNullOrEmpty(correctAnswer) AndAlso Not String.IsNullOrEmpty(Me.RandomOptionOrder) Then correctAnswer = Utility.ConvertResponseToRandomOptionResponse(correctAnswer, Me.RandomOptionOrder)

        ' Update the answer if we are not in Do Not Click-On mode
        If Not Me.Domc Then Answer = correctAnswer

        Me.IsComplete = True
        Me.IsCorrect = True
    End Sub

    Public Property IsComplete() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Complete", "0"))))
        End Get
        Set(ByVal bolValue As Boolean)
            ' Written only when NumRetries is 0; with retries recorded, the flag keeps its
            ' stored value.
            Dim [overrides] As Int64 = 0

            If (NumRetries = 0) Then
                ' if we 'Set Correct' on a timed-out item, treat the item as complete.

                If (WeakNavigator IsNot Nothing AndAlso WeakNavigator.IsAlive) Then
                    [overrides] = CType(WeakNavigator.Target, Navigator).TestOverrides
                End If

                ' With the 2097152 override set, a timed-out item is always stored as
                ' complete.
                If (([overrides] And 2097152) = 2097152) Then
                    If (IsTimedOut = True) Then
                        bolValue = True
                    End If
                End If

                ' Compared with the stored flag before it is overwritten, so ancestor counts
                ' change only on a real transition. delvNoNoNavigation items never change the
                ' counts.
                If (bolValue <> IsComplete) AndAlso (Deliverable <> Navigator.DeliverableOptions.delvNoNoNavigation) Then
                    If (bolValue = True) Then
                        SetCompleteCount(VELTADORUtility.GetParentElement(ResultItemElement), 1)
                    Else
                        SetCompleteCount(VELTADORUtility.GetParentElement(ResultItemElement), -1)
                    End If
                End If

                ' Convert.ToInt32(True) is 1, while VB's CInt(True) would be -1. Math.Abs
                ' keeps the stored value at 0 or 1.
                VELTADORUtility.SetAttributeValue(ResultItemElement, "Complete", Math.Abs(Convert.ToInt32(bolValue)).ToString)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns &lt;answers/&gt; with one answer element per "key=value" pair from SQ, but only
    ''' while SQS is "1". Reading resets SQS to "0", so the same answers are returned once.
    ''' Example: "q1=a|q2=b" gives two elements, while "q3=" and "=x" are dropped because empty
    ''' parts are removed.
    ''' </summary>
    Public Function GetQSurveyAnswerList() As XmlDocument
        Dim objXML As New XmlDocument
        Dim strAnswers As String = String.Empty

        If (VELTADORUtility.GetAttributeValue(ResultItemElement, "SQS", "0").Equals("1")) Then
            strAnswers = QSurveyAnswers
        End If
        Dim arrAnswers As String() = strAnswers.Split("|".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

        objXML.LoadXml("<answers />")
        Dim objAnswers = objXML.DocumentElement

        If arrAnswers IsNot Nothing AndAlso arrAnswers.Length > 0 Then
            For Each strAnswer In arrAnswers
                Dim arrAnswer As String() = strAnswer.Split("=".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                If arrAnswer IsNot Nothing AndAlso arrAnswer.Length > 1 Then
                    Dim objAnswer As XmlElement = objXML.CreateElement("answer")
                    VELTADORUtility.SetAttributeValue(objAnswer, "key", arrAnswer(0))
                    VELTADORUtility.SetAttributeValue(objAnswer, "value", arrAnswer(1))
                    objAnswers.AppendChild(objAnswer)
                End If
            Next
            'Reset the status of the Question Survey Answers to be returned
            VELTADORUtility.SetAttributeValue(ResultItemElement, "SQS", "0")
        End If

        Return objXML
    End Function

    '/// <summary>
    '/// Gets or sets the danswer for a Question Survey Item 
    '/// </summary>
    '/// <value>A list of answers for survey items</value>
    Public Property QSurveyAnswers() As String
        Get
            ' Get the SQ attribute and store it in strAnswer. If SQ attribute is not found then empty string is returned.
            Return (VELTADORUtility.GetAttributeValue(ResultItemElement, "SQ", ""))
        End Get
        Set(ByVal strAnswer As String)
            ' An empty value is ignored and leaves the previous answers and SQS as they were.
            If (String.IsNullOrEmpty(strAnswer) = False) Then
                ' If the Question Survey Item is answered then Save the answers alon with a flag (SQS = 1)
                ' Status Flag = 1 => Question Survey Answers provided after the validation got failed 
                VELTADORUtility.SetAttributeValue(ResultItemElement, "SQ", strAnswer)
                VELTADORUtility.SetAttributeValue(ResultItemElement, "SQS", "1")
            End If
        End Set
    End Property

    Public Property IsMarkedComplete() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "MarkedComplete", "0"))))
        End Get
        Set(ByVal bolValue As Boolean)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "MarkedComplete", Math.Abs(Convert.ToInt32(bolValue)).ToString)
        End Set
    End Property

    Public ReadOnly Property IsOriginalCorrect As Boolean
        Get
            Dim Correct As String = VELTADORUtility.GetAttributeValue(ResultItemElement, "origCorrect")
            If Not String.IsNullOrEmpty(Correct) Then
                Return Convert.ToBoolean(Convert.ToInt32(Correct))
            Else
                Return IsCorrect
            End If
        End Get
    End Property

    Public Property IsCorrect() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Correct", "0"))))
        End Get
        Set(ByVal bolValue As Boolean)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "Correct", Math.Abs(Convert.ToInt32(bolValue)).ToString)
        End Set
    End Property

    Public Property IsAttemptCorrect() As Boolean
        Get
            ' Falls back to IsCorrect when no attempt has been recorded.
            If ResultItemElement.HasAttribute("AttemptCorrect") Then
                Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "AttemptCorrect", "0"))))
            Else
                Return IsCorrect
            End If
        End Get
        Set(ByVal value As Boolean)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "AttemptCorrect", Math.Abs(Convert.ToInt32(value)).ToString)
        End Set
    End Property

    Public ReadOnly Property IsPretest() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "PT", "0"))))
        End Get
    End Property

    Public ReadOnly Property IsUnscored() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "US", "0"))))
        End Get
    End Property

    Public ReadOnly Property FormQuestionID() As Long
        Get
            Return (Convert.ToInt64(VELTADORUtility.GetAttributeValue(ItemElement, "FormQuestionID", "0")))
        End Get
    End Property

    Public ReadOnly Property TestBlockID() As Long
        Get
            Return (Convert.ToInt64(VELTADORUtility.GetAttributeValue(ItemElement, "TestBlockID", "0")))
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(ItemElement, "Version", ""))
        End Get
    End Property

    Public ReadOnly Property Retry() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ItemElement, "Retry", "0"))))
        End Get
    End Property

    Public ReadOnly Property Rollover() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ItemElement, "Rollover", "0"))))
        End Get
    End Property

    Public ReadOnly Property Primary() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ItemElement, "Primary", "0"))))
        End Get
    End Property

    Public ReadOnly Property Clone() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Clone", "0"))))
        End Get
    End Property

    Public ReadOnly Property CloneFamily() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(ItemElement, "CloneFamily", ""))
        End Get
    End Property

    Public ReadOnly Property IsEssay() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Essay", "0"))))
        End Get
    End Property

    ' Set UseEssayScoring to True for EssaySelect Items
    Public ReadOnly Property UseEssayScoring() As Boolean
        Get
            Dim strType As String
            Dim blnValue As Boolean
            strType = ItemType
            ' Essay, EssaySelect and RemoteItem always use essay storage; other types use it
            ' only with UseEssayScoring set to 1.
            If ((strType = "Essay") OrElse (strType = "EssaySelect") OrElse (strType = "RemoteItem")) Then
                Return (True)
            Else
                blnValue = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ItemElement, "UseEssayScoring", "0")))
                Return (blnValue)
            End If
        End Get
    End Property

    Public Property IsEssayFile() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "EF", "0"))))
        End Get
        Set(ByVal value As Boolean)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "EF", Convert.ToInt32(value).ToString)
        End Set
    End Property

    Public Property IsMarked() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Marked", "0"))))
        End Get
        Set(ByVal bolValue As Boolean)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "Marked", Math.Abs(Convert.ToInt32(bolValue)).ToString)
        End Set
    End Property

    Public Property IsMarkedForComment() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Comark", "0"))))
        End Get
        Set(ByVal bolValue As Boolean)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "Comark", Math.Abs(Convert.ToInt32(bolValue)).ToString)
        End Set
    End Property

    Public Property DiagnosticCode() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(ResultItemElement, "DiagnosticCode", ""))
        End Get
        Set(ByVal strDiagnosticCode As String)
            ' Empty or non-numeric values are ignored and leave the stored code unchanged.
            If (String.IsNullOrEmpty(strDiagnosticCode) = False) Then
                If (Utility.IsStringNumeric(strDiagnosticCode) = True) Then
                    VELTADORUtility.SetAttributeValue(ResultItemElement, "DiagnosticCode", strDiagnosticCode)
                End If
            End If
        End Set
    End Property

    Public WriteOnly Property Diagnostic() As String
        Set(ByVal Value As String)
            mstrDiagnostic = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the essay row for this result and item once. A dataset with no rows stays in
    ''' mdsEssay, so later calls return False without asking storage again. It is cleared only
    ''' by setting ItemElement or by the Answer setter.
    ''' </summary>
    Private Function GetEssayData() As Boolean

        If mblnEssayInDataset = True Then
            Return True
        Else
            'Retrieves objEssay data if it does not already exist in the dataset.
            If (mdsEssay Is Nothing AndAlso WeakNavigator IsNot Nothing AndAlso WeakNavigator.IsAlive) Then
                mdsEssay = CType(WeakNavigator.Target, Navigator).StorageObject.GetEssayData(CType(WeakNavigator.Target, Navigator).ResultID, ItemID)
            End If

            If ((Not (mdsEssay Is Nothing)) AndAlso
                (mdsEssay.Tables.Count > 0) AndAlso
                (mdsEssay.Tables(0).Rows.Count > 0)) Then
                mblnEssayInDataset = True
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public ReadOnly Property IWBankID() As Long
        Get
            Return (Convert.ToInt64(VELTADORUtility.GetAttributeValue(ItemElement, "IWBankID", "0")))
        End Get
    End Property

    Public ReadOnly Property IWItemID() As Long
        Get
            Return (Convert.ToInt64(VELTADORUtility.GetAttributeValue(ItemElement, "IWItemID", "0")))
        End Get
    End Property

    Public ReadOnly Property ScoringScript() As String
        Get
            Return VELTADORUtility.GetLanguageAttributeValue(ItemElement, "ScoringScript", "", NavigatorObject.StorageObject, NavigatorObject.Language)
        End Get
    End Property

    Public ReadOnly Property ScoringData() As String
        Get
            Return VELTADORUtility.GetLanguageAttributeValue(ItemElement, "ScoringData", "", NavigatorObject.StorageObject, NavigatorObject.Language)
        End Get
    End Property

    Public ReadOnly Property InitializationData() As String
        Get
            Dim retval As String = VELTADORUtility.GetLanguageAttributeValue(ItemElement, "InitializationData", "", NavigatorObject.StorageObject, NavigatorObject.Language)
            If String.IsNullOrEmpty(retval) Then
                ' An empty object keeps the value valid JSON.
                retval = "{}"
            End If
            Return retval
        End Get
    End Property

    Public ReadOnly Property ExternalUrid() As String
        Get
            Return VELTADORUtility.GetAttributeValue(ItemElement, "ExternalURID", "")
        End Get
    End Property

    Public Property ScoringScriptReturn() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(ResultItemElement, "ScoringScriptReturn", ""))
        End Get
        Set(ByVal value As String)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "ScoringScriptReturn", value)
        End Set
    End Property

    Public Property ItemData() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(ResultItemElement, "idata", ""))
        End Get
        Set(ByVal value As String)
            If (String.IsNullOrEmpty(value)) Then
                ' An empty value removes idata rather than storing an empty attribute.
                ResultItemElement.RemoveAttribute("idata")
            Else
                VELTADORUtility.SetAttributeValue(ResultItemElement, "idata", value)
            End If
        End Set
    End Property

    Public ReadOnly Property Ability As Decimal
        Get
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValue(ResultItemElement, "Abil", "0"), CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property Difficulty As Decimal
        Get
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValue(ResultItemElement, "Diff", "0"), CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property Discrimination As Decimal
        Get
            ' The default is the invariant string of 1 / 1.702, so it parses back with
            ' invariant culture.
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValue(
                                      ResultItemElement,
                                      "Dscrm",
                                      Convert.ToString(1D / 1.702D, CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property GuessProbability As Decimal
        Get
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValue(ResultItemElement, "Guess", Convert.ToString(Decimal.Zero)), CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property Strand As Long
        Get
            Return (Convert.ToInt64(VELTADORUtility.GetAttributeValue(ResultItemElement, "Strand", "0")))

        End Get
    End Property

    ''' <summary>
    ''' True when the result element has a Diff attribute, whatever its value; the item element
    ''' is not checked.
    ''' </summary>
    Public ReadOnly Property IsAdaptive As Boolean

        Get
            'Fix for Breaking Check Item, If the Result rather than the Item has the attribute we're adaptive.
            Return (ResultItemElement.GetAttributeNode("Diff") IsNot Nothing)

        End Get
    End Property

    ''' <summary>
    ''' Maps displayed positions back to original option keys through RandomOptionOrder. Each
    ''' entry must be an integer from 1 to the number of OO entries. Example: OO "3,1,2" and
    ''' response "1,3" give "3" and "2", which are then sorted with ItemAnswerSort. An empty
    ''' response gives "".
    ''' </summary>
    Public Function CreateRandomOptionResponse(strResponseList As String) As String
        Dim objResponsePos As String()
        Dim objOOArray As String()
        Dim intResponsePos As Integer
        Dim objResponse As String()
        Dim i As Integer

        If Not String.IsNullOrEmpty(strResponseList) Then

            objResponsePos = strResponseList.Split(",".ToCharArray)
            objOOArray = RandomOptionOrder.Split(",".ToCharArray)
            intResponsePos = 0
            ReDim objResponse(objResponsePos.Length - 1)
            For Each strResponsePos In objResponsePos
                i = Convert.ToInt32(strResponsePos) - 1
                Dim optionKey As String = objOOArray(i)
                objResponse(intResponsePos) = optionKey
                intResponsePos = intResponsePos + 1
            Next

            Array.Sort(objResponse, New ItemAnswerSort)
            Return String.Join(",", objResponse)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Updates an element in the Answers string.
    ''' </summary>
    ''' <param name="response"></param>
    Private Sub UpdateAnswersString(response As String)
        ' nav.Answers holds one string per counting group, separated by '|', with one
        ' character per item. CountingGroupIndex and Sequence are 1-based. Either one at 0, or
        ' an index beyond the string, leaves the string alone.
        If CountingGroupIndex > 0 AndAlso Sequence > 0 Then
            Dim nav = CType(WeakNavigator.Target, Navigator)

            Dim groupIndex As Integer = CountingGroupIndex - 1
            Dim itemIndex As Integer = Sequence - 1

            Dim answers() As String = nav.Answers.Split("|".ToCharArray())

            If ((groupIndex < answers.Length) AndAlso
                (itemIndex < answers(groupIndex).Length)) Then

                Dim state As String

                If (IsComplete) Then
                    ' Marks: "." for incomplete, a one-character response as it is, the last
                    ' character for ActiveArea and Matching (a space if empty), and "@" for
                    ' any other response. Example: Answers "AB|C..", group 2, Sequence 3,
                    ' complete with response "D" gives "AB|C.D".
                    If (response.Length = 1) Then
                        state = response
                    Else
                        Select Case ItemType
                            Case "ActiveArea", "Matching"
                                If (response.Length > 0) Then
                                    state = response.Substring(response.Length - 1)
                                Else
                                    state = " "
                                End If
                            Case Else
                                state = "@"
                        End Select
                    End If
                Else
                    state = "."
                End If

                ' The navigator string is rewritten only when the mark changes.
                If Not answers(groupIndex).Substring(itemIndex, 1).Equals(state, StringComparison.Ordinal) Then
                    answers(groupIndex) = answers(groupIndex).Remove(itemIndex, 1).Insert(itemIndex, state)
                    nav.Answers = String.Join("|", answers)
                End If
            End If

        End If
    End Sub


    Private ReadOnly Property NavigatorObject() As Navigator
        Get
            Return CType(WeakNavigator.Target, Navigator)
        End Get
    End Property

    Public ReadOnly Property OriginalAnswer() As String
        Get
            Dim blnUseEssayScoring = UseEssayScoring
            Dim strAnswer As String = String.Empty

            If (blnUseEssayScoring) Then
                If (GetEssayData() = True AndAlso (mdsEssay.Tables(0).Rows(0).IsNull("Essay") = False)) Then
                    strAnswer = Convert.ToString(mdsEssay.Tables(0).Rows(0).Item("Essay"))
                End If
            Else
                strAnswer = VELTADORUtility.GetAttributeValue(ResultItemElement, "origans", "")
            End If
            ' Essay items have no fallback. Other items fall back to the current Answer,
            ' including a copied one.
            If String.IsNullOrEmpty(strAnswer) AndAlso Not blnUseEssayScoring Then
                strAnswer = Answer
            End If

            Return (strAnswer)
        End Get
    End Property

    ''' <summary>
    ''' Runs the item's JavaScript scoring script, which must define scoreItem. The script
    ''' reaches this item through the ItemScriptVariables global.
    ''' </summary>
    Private Sub ScriptedScoreItem()
        Dim objScriptEngine As ScriptEngine = Nothing
        Dim strScript As String

        Try
            ' A plain substring test, so the name inside a comment or a string literal also
            ' lets the script run.
            strScript = Me.ScoringScript

            ' IndexOf is 10 times faster than Contains.
            ' Scripts must have a function called scoreItem. Come up with different names for everything else.
            If strScript.IndexOf("scoreItem", StringComparison.Ordinal) >= 0 Then
                Dim objItemScriptVariables As New ItemScriptVariables
                Dim strJSPolyfill As String
                ' A weak reference, so the script global does not keep this item alive.
                objItemScriptVariables.VELTADORItemObject = New WeakReference(Me)

                ' Set up the item script variables object and polyfill for JScript.
                objScriptEngine = New ScriptEngine("javascript")
                objScriptEngine.SetGlobalItem("ItemScriptVariables", objItemScriptVariables)
                ' Because the polyfill is prepended, Line in a script error counts from the
                ' start of the polyfill, not from the item script.
                strJSPolyfill = Storage.Resources.GetResource("JavascriptPolyfill")

                ' Prepend the polyfill to the script itself.
                objScriptEngine.Parse(strJSPolyfill & NewLine & strScript).CallMethod("scoreItem")
            End If
        Catch ex As ScriptException
            Dim objMessage As StringBuilder

            objMessage = New StringBuilder
            objMessage.Append(NewLine)
            objMessage.Append("ScriptedScoreItem Script Error")
            objMessage.Append(NewLine)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Number: ")
            objMessage.Append(ex.Number)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Source: ")
            objMessage.Append(ex.Source)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Description: ")
            objMessage.Append(ex.Description)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Line: ")
            objMessage.Append(ex.Line)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Column: ")
            objMessage.Append(ex.Column)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Text: ")
            objMessage.Append(ex.Text)
            objMessage.Append(NewLine)

            Throw New Exception(objMessage.ToString(), ex)
        Catch ex As Exception
            ' One impossible to repeat event log entry - reason
            '                     altering navigator get into an inconsistent state
            '
            Throw
        Finally
            If Not objScriptEngine Is Nothing Then
                objScriptEngine.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Essay-scored items read their text from the essay dataset, and all others read ans. An
    ''' empty answer falls back to the item named by Custom_copyanswer.
    ''' </summary>
    Public Property Answer As String
        Get
            Dim strAnswer As String = String.Empty

            '==============================================================================
            ' Essay answers come from the essay data, all others from the result element.
            '==============================================================================
            If UseEssayScoring Then
                If GetEssayData() AndAlso (Not mdsEssay.Tables(0).Rows(0).IsNull("Essay")) Then
                    strAnswer = Convert.ToString(mdsEssay.Tables(0).Rows(0).Item("Essay"))
                End If
            Else
                strAnswer = VELTADORUtility.GetAttributeValue(ResultItemElement, "ans", "")
            End If

            '==============================================================================
            ' If there is no answer, check to see if this Item is an "Answer Copy" item.
            '==============================================================================
            If String.IsNullOrEmpty(strAnswer) Then
                ' Custom_copyanswer names another item. The first one under Props that has a
                ' result element supplies the answer.
                Dim custcopyanswer = mobjItem.GetAttribute("Custom_copyanswer")

                If Not String.IsNullOrEmpty(custcopyanswer) Then
                    ' Explicit call to GetEnumerator to avoid .NET Runtime 4 bug
                    If Not mblnAnswerCopied Then
                        Dim itor = mobjItem.OwnerDocument.DocumentElement.SelectNodes("Props/Item[@Name = '" & custcopyanswer & "']").GetEnumerator

                        Dim objTargetItem As XmlElement = Nothing
                        Dim objTargetResultItem As XmlElement = Nothing

                        While itor.MoveNext
                            Dim objXmlElem = DirectCast(itor.Current, XmlElement)

                            If Not (objXmlElem Is Nothing) Then
                                Dim objResultElem = VELTADORUtility.GetResultElement(objXmlElem, mobjXMLResult, True)

                                If Not (objResultElem Is Nothing) Then
                                    objTargetResultItem = objResultElem
                                    objTargetItem = objXmlElem
                                    Exit While
                                End If
                            End If
                        End While

                        If objTargetResultItem IsNot Nothing AndAlso objTargetItem IsNot Nothing Then

                            ' A temporary Item over the source's elements shares this
                            ' navigator and result document, so its Answer follows the same
                            ' rules, including its own copy source.
                            Dim objItem As New Item

                            objItem.WeakNavigator = WeakNavigator
                            objItem.XMLResult = mobjXMLResult
                            objItem.ItemElement = objTargetItem
                            objItem.ResultItemElement = objTargetResultItem

                            ' The copied answer is cached only once a source is found. Until
                            ' then every read repeats the lookup, and mstrCopyAnswer, still
                            ' Nothing, is returned.
                            mblnAnswerCopied = True
                            mstrCopyAnswer = objItem.Answer
                        End If
                    End If

                    strAnswer = mstrCopyAnswer
                End If
            End If

            Return strAnswer
        End Get
        Set(ByVal strAnswerList As String)
            ' Stores the answer and, for graded types, grades it at once, setting Score,
            ' IsCorrect, DiagnosticCode and, with retries, IsAttemptCorrect. dateans is
            ' stamped at the end on every path, even when nothing else was written.
            Dim strAnswer As String
            Dim decRawScore As Decimal

            ' Trim off leading and trailing spaces
            If Not UseEssayScoring Then
                ' Only the types listed next are trimmed and graded here. LiveApplication,
                ' External and Comment have their own branches, and every other type is stored
                ' as sent without grading.
                Select Case ItemType
                    Case "MultipleChoice",
                         "PassageSelect",
                         "PassageHighlight",
                         "OptionSelect",
                         "ShortAnswer",
                         "InputNumber",
                         "InputText",
                         "InputFraction",
                         "Matrix",
                         "Matching",
                         "InsertSentence",
                         "PointClick",
                         "HotArea",
                         "DragDrop",
                         "BuildList",
                         "ActiveScreen",
                         "Programming",
                         "ActiveArea",
                         "Interlinear",
                         "WordSelect",
                         "GriddedResponse",
                         "Sequencing"

                        ' If don't do not retain the original option order is not checked then a student may
                        ' be navigated to his previous attempted item and the random option order 
                        ' may have changed, reshuffling the options
                        If String.IsNullOrEmpty(RandomOptionOrder) Then
                            ' Programming, ShortAnswer and InputText keep their leading and
                            ' trailing spaces. Characters rejected by XmlConvert.IsXmlChar are
                            ' removed so the attribute can be written as XML. That test also
                            ' rejects each half of a surrogate pair, so characters outside the
                            ' Basic Multilingual Plane are removed.
                            Dim rvs As String
                            Select Case ItemType
                                Case "Programming", "ShortAnswer", "InputText"
                                    ' Eliminate illegal characters that are escaped in Facets prior to SQL Server insertion
                                    rvs = New String(strAnswerList.Where(Function(ch) XmlConvert.IsXmlChar(ch)).ToArray())

                                Case Else
                                    rvs = strAnswerList.Trim
                            End Select

                            strAnswer = rvs
                        Else
                            ' With a shuffled order the response holds displayed positions.
                            ' They are mapped back to the original option keys before storing,
                            ' so ans and Key1 use the same numbering.
                            strAnswer = CreateRandomOptionResponse(strAnswerList.Trim)
                        End If

                        VELTADORUtility.SetAttributeValue(ResultItemElement, "ans", strAnswer)
                        ' UpdateAnswersString reads IsComplete, which this setter does not
                        ' change.
                        UpdateAnswersString(strAnswer)

                        ' NOTE: the cnvans attribute is used to store the "Selected List" which is used by
                        '       BuildList options "IsAdditionalOption" evaluations. If additional code changes
                        '       are required to deal with "Selected List" related displays, then the Result
                        '       Option Order should be taken into consideration such that randomized options
                        '       remain consistent. For now however, we've decided to periodically sort this
                        '       string "cnvans" in GetSelected*Options() using numeric option (ascii) orders.

                        If Not UseMaxScore Then
                            ' MultiKeyExpression is graded by ExpressionScoring on a converted
                            ' answer. All other methods go through CalculateRawScore or
                            ' CalculateInputFractionRawScore.
                            If ScoringMethod = ItemScoringMethod.MultiKeyExpression Then
                                Dim ParsedAnswer = strAnswer
                                Dim objProgramming As Programming
                                'Selected Options fields are not retaining incorrect selections upon navigation within the test
                                Select Case ItemType

                                    Case "MultipleChoice", "PassageSelect", "PassageHighlight", "OptionSelect", "PointClick"
                                        'changes uri value from a number to a letter
                                        Dim ResponseArray As String() = strAnswer.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

                                        If ResponseArray.Length > 0 Then
                                            For I = 0 To ResponseArray.Length - 1
                                                If Utility.IsStringNumeric(ResponseArray(I)) Then
                                                    'add 64 to change numbers to letters (65 = A)
                                                    ResponseArray(I) = Convert.ToChar(Convert.ToInt32(ResponseArray(I)) + 64).ToString
                                                End If
                                            Next

                                            ' Example: "1,3" becomes "A,C". Only the value
                                            ' passed to ExpressionScoring changes; ans keeps the
                                            ' numbers.
                                            ParsedAnswer = String.Join(",", ResponseArray)
                                        End If

                                    Case "Programming"
                                        'Remove characters from the answer string
                                        objProgramming = New Programming
                                        Dim objXmlDoc As New XmlDocument()
                                        ' Choices supplies the Choice nodes and the Language
                                        ' attribute, TSQL when absent, used to parse the
                                        ' answer.
                                        objXmlDoc.LoadXml(Choices)
                                        Dim objHotSpotPosNodes As XmlNodeList = objXmlDoc.DocumentElement.SelectNodes("Choice")
                                        Dim LanguageAttribute = VELTADORUtility.GetAttributeValue(objXmlDoc.DocumentElement, "Language", "TSQL")


                                        ParsedAnswer = objProgramming.ParseAnswer(ParsedAnswer, objHotSpotPosNodes, LanguageAttribute)
                                        VELTADORUtility.SetAttributeValue(ResultItemElement, "cnvans", ParsedAnswer)
                                End Select

                                Dim objJudgeItem As New ExpressionScoring(Key, KeyWeight, ParsedAnswer)
                                decRawScore = objJudgeItem.ScoreAnswer()
                            Else
                                If ItemType.Equals("InputFraction", StringComparison.Ordinal) Then
                                    decRawScore = CalculateInputFractionRawScore(strAnswer)
                                Else
                                    If ItemType.Equals("GriddedResponse", StringComparison.Ordinal) Then

                                        ' Find the actual answer if the current answer has itemdata values
                                        Dim strActualAnswer As String = ""
                                        If (strAnswer.Length > 0) Then
                                            Try
                                                ' A gridded answer may contain item variables. If
                                                ' they cannot be resolved, the answer is graded as
                                                ' empty, which never matches.
                                                strActualAnswer = CType(WeakNavigator.Target, Navigator).ProcessVariable(strAnswer, ResultItemElement)
                                            Catch objException As Exception
                                                strActualAnswer = ""
                                            End Try
                                        End If

                                        decRawScore = CalculateRawScore(strActualAnswer, ItemType)
                                    Else
                                        decRawScore = CalculateRawScore(strAnswer, ItemType)
                                    End If
                                End If
                            End If
                        Else
                            ' With AutoMaxScore set, every answer receives MaxScore, including
                            ' an empty one.
                            decRawScore = MaxScore
                        End If

                        If NavigatorObject.RetryCount > 0 Then
                            ' AttemptCorrect records this attempt before any retry penalty.
                            If decRawScore >= CutScore OrElse CType(WeakNavigator.Target, Navigator).SetCorrectOnNavigation Then
                                IsAttemptCorrect = True
                            Else
                                IsAttemptCorrect = False
                            End If

                            If NumRetries > 0 Then
                                ' Penalty after a retry: NoScore gives 0 and LessDeduction
                                ' halves the score, so 4 becomes 2. Any other option leaves
                                ' the score as it is.
                                Select Case NavigatorObject.RetryScore
                                    Case Navigator.RetryScoreOption.NoScore
                                        decRawScore = 0

                                    Case Navigator.RetryScoreOption.LessDeduction
                                        decRawScore = decRawScore / 2
                                End Select
                            End If
                        End If

                        ' Compared with the stored RawScore so Score is written only when it
                        ' changes.
                        Dim bolScoreChanged As Boolean = (decRawScore <> Convert.ToDecimal(VELTADORUtility.GetAttributeValue(ResultItemElement, "RawScore", "0"), CultureInfo.InvariantCulture))

                        ' IsCorrect uses the penalised score. With MaxScore 4 and no
                        ' RawCutScore, the cut is 4, so a halved retry of 2 is marked
                        ' incorrect unless SetCorrectOnNavigation is on.
                        If decRawScore >= CutScore OrElse CType(WeakNavigator.Target, Navigator).SetCorrectOnNavigation Then
                            ' Update the diag code to a blank if correct
                            IsCorrect = True
                            DiagnosticCode = ""
                        Else
                            IsCorrect = False
                            DiagnosticCode = mstrDiagnostic
                        End If

                        If bolScoreChanged Then Score = decRawScore

                    Case "LiveApplication"
                        'Set decRawScore from the value returned by the external web service

                        If Not String.IsNullOrWhiteSpace(strAnswerList) Then

                            Try
                                If Not UseMaxScore Then
                                    ' The answer is JSON, and its Score is converted with
                                    ' invariant culture. Any failure, including malformed
                                    ' JSON, marks the item incorrect and leaves Score
                                    ' unchanged.
                                    Dim objScoreReturn = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ScoreReturn)(strAnswerList)
                                    decRawScore = Convert.ToDecimal(objScoreReturn.Score, CultureInfo.InvariantCulture)
                                Else
                                    decRawScore = MaxScore
                                End If

                                If NavigatorObject.RetryCount > 0 Then
                                    If (decRawScore >= CutScore) OrElse CType(WeakNavigator.Target, Navigator).SetCorrectOnNavigation Then
                                        IsAttemptCorrect = True
                                    Else
                                        IsAttemptCorrect = False
                                    End If

                                    If NumRetries > 0 Then


                                        Select Case NavigatorObject.RetryScore
                                            Case Navigator.RetryScoreOption.NoScore
                                                decRawScore = 0
                                            Case Navigator.RetryScoreOption.LessDeduction
                                                decRawScore = decRawScore / 2
                                        End Select

                                    End If
                                End If

                                Score = decRawScore

                                ' Here SetCorrectOnNavigation does not affect IsCorrect; only
                                ' the cut score does.
                                If (Score >= CutScore) Then
                                    IsCorrect = True
                                Else
                                    IsCorrect = False
                                End If

                            Catch ex As Exception
                                IsCorrect = False
                            End Try


                        End If
                        ' ans is written even when the JSON is blank or fails to parse.
                        VELTADORUtility.SetAttributeValue(ResultItemElement, "ans", strAnswerList)

                    Case "External"
                        VELTADORUtility.SetAttributeValue(ResultItemElement, "ans", strAnswerList)
                        UpdateAnswersString(strAnswerList)
                        ' The script runs after ans and the summary string are stored, so it
                        ' sees the new answer.
                        ScriptedScoreItem()
                    Case "Comment"
                        ' Comments are stored untrimmed, with the same XML character filter,
                        ' and are never graded.
                        strAnswer = New String(strAnswerList.Where(Function(ch) XmlConvert.IsXmlChar(ch)).ToArray())
                        VELTADORUtility.SetAttributeValue(ResultItemElement, "ans", strAnswer)
                        UpdateAnswersString(strAnswer)
                    Case Else
                        ' All other item types.
                        VELTADORUtility.SetAttributeValue(ResultItemElement, "ans", strAnswerList)
                        UpdateAnswersString(strAnswerList)
                End Select


            Else
                '===================================================================
                '// Essay data will now be stored IN THE DATABASE.
                '===================================================================
                '// Only save if the answer is not blank
                If Me.IsEssayFile = False Then
                    ' Reached only for typed essays. When IsEssayFile is set, only dateans is
                    ' written.
                    strAnswer = strAnswerList.Trim()
                    UpdateAnswersString(strAnswer)

                    ' An essay made only of NUL, tab, LF, CR and spaces is not saved, although
                    ' the summary string above has already been updated.
                    If strAnswer.Trim(ChrW(0), ChrW(9), ChrW(10), ChrW(13), ChrW(32)).Length <> 0 Then
                        '// Save the essay. 

                        CType(WeakNavigator.Target, Navigator).StorageObject.SaveEssayData(CType(WeakNavigator.Target, Navigator).ResultID, ItemID, mstrItemEssayId, strAnswer, False)
                        '// In case the Navigator object is pointing to an older result set
                        '// get rid of the cached essay data so that future requests to 
                        '// retrieve the essay data will go directly to the relational data
                        '// store (NOTE:  This problem has not been ocurred because AT has 
                        '// always passed us an itemid in the socap parameter which seems to
                        '// always indicate the _NEXT_ item, but we still need to deal with 
                        '// the possibility that the itemid might ever point to the current
                        '// item!
                        If mdsEssay IsNot Nothing Then
                            'In case of when essay file is found and saved as blank,
                            'need to update the data in essay dataset
                            'in-order to avoid sql error for inserting record twice while running group scoring it is require to reset the dataset along with flag
                            If mblnEssayInDataset = True Then
                                ' A loaded row is updated in place so later reads return the
                                ' new text. A dataset without a loaded row is dropped, so the
                                ' next read goes to storage.
                                mdsEssay.Tables(0).Rows(0).Item("Essay") = strAnswer
                                mdsEssay.Tables(0).Rows(0).Item("ItemEssayId") = mstrItemEssayId
                            Else
                                mdsEssay = Nothing
                            End If
                        End If
                    End If
                End If
            End If

            ' Invariant culture, so AnswerDateUTC can parse the value back under any server
            ' culture.
            VELTADORUtility.SetAttributeValue(ResultItemElement, "dateans", DateTime.UtcNow.ToString(CultureInfo.InvariantCulture))
        End Set
    End Property

    Public ReadOnly Property OriginalAnswerDateUTC As Date
        Get
            ' Falls back to AnswerDateUTC. A missing or unparsable date therefore reads as the
            ' current time and changes between calls.
            Dim origAnswerDateUTC As Date = DateTime.UtcNow
            ' Get stored answerdate if answer hasn't changed because existing answerdate honors Daylight Saving Time, wheras AnswerDateUTC does not....
            Dim origAnswerDateUTCStr As String = VELTADORUtility.GetAttributeValue(ResultItemElement, "origdateans")
            If (Not String.IsNullOrEmpty(origAnswerDateUTCStr)) Then
                Dim parsedDate As Date = DateTime.UtcNow
                If (DateTime.TryParse(origAnswerDateUTCStr, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, parsedDate) = True) Then
                    origAnswerDateUTC = parsedDate
                End If
            Else ' Store answerdate if answer has changed...
                origAnswerDateUTC = AnswerDateUTC
            End If
            Return origAnswerDateUTC
        End Get
    End Property

    Public ReadOnly Property AnswerDateUTC As Date
        Get
            Dim answerDateUTCStr As String
            ' The current time is returned when dateans is missing or cannot be parsed.
            Dim answerDate As Date = DateTime.UtcNow
            answerDateUTCStr = VELTADORUtility.GetAttributeValue(ResultItemElement, "dateans")
            If (Not String.IsNullOrEmpty(answerDateUTCStr)) Then
                Dim parsedDate As Date = DateTime.UtcNow
                If (DateTime.TryParse(answerDateUTCStr, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, parsedDate) = True) Then
                    answerDate = parsedDate
                End If
            End If

            Return answerDate
        End Get
    End Property

    Public ReadOnly Property Key() As String
        Get
            Return (VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "Key1", XMLResult.DocumentElement.GetAttribute("Language"), ""))
        End Get
    End Property

    Public ReadOnly Property Choices() As String
        Get
            Dim storageInstance As IStorage = Nothing

            If (WeakNavigator IsNot Nothing AndAlso WeakNavigator.IsAlive) Then
                storageInstance = CType(WeakNavigator.Target, Navigator).StorageObject
            End If

            ' Falls back to an empty <Choices /> document so callers can always load the value
            ' as XML.
            Return VELTADORUtility.GetLanguageAttributeValue(mobjItem, "Choices", "<Choices />", storageInstance, XMLResult.DocumentElement.GetAttribute("Language"))
        End Get
    End Property

    Public ReadOnly Property ItemHeader As String
        Get
            Dim headerElem As XmlElement
            headerElem = VELTADORUtility.GetElementWithInheritedAttribute(mobjItem, "ItemHeader")

            If (headerElem IsNot Nothing) Then
                Return VELTADORUtility.GetAttributeValueByLanguageCode(headerElem, "ItemHeader", XMLResult.DocumentElement.GetAttribute("Language"))
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property JudgingCriteria() As String
        Get
            Return (VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "JudgingCriteria", XMLResult.DocumentElement.GetAttribute("Language")))
        End Get
    End Property

    Public ReadOnly Property KeyCriteria() As String
        Get
            Return (VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "KeyCriteria1", XMLResult.DocumentElement.GetAttribute("Language")))
        End Get
    End Property

    '/// <summary>
    '/// Key Weight attribute is an optional one. we started including this attribute from Item Generator.
    '/// varified the attributes hold the value by default if not present.
    '/// </summary>
    Public ReadOnly Property KeyWeight() As String
        Get
            ' The default "1" is a single weight, which GetScoringList and
            ' GetScoringListItemByIndex then reuse for every key.
            Return (VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "KeyWeight1", XMLResult.DocumentElement.GetAttribute("Language"), "1"))
        End Get
    End Property

    ''' <summary>
    ''' OT numbers of ITS item kinds; a matrix (matching) item. The value is not known: it follows
    ''' Navigator.EnumItemTypeCodes and is set by no element of the first commit's content.
    ''' </summary>
    Public Enum EnumITSItem
        matrix = 19
    End Enum

    Public Enum ItemScoringMethod
        Standard
        WeightedKey
        WeightedAnswer
        MinMax
        Scripted
        ScoringMethodScrewedUpByPat
        MultiKeyExpression
    End Enum

    Public ReadOnly Property ScoringMethod() As ItemScoringMethod
        Get
            ' Stored as the enum's integer value; a missing attribute gives Standard.
            Return (CType(Convert.ToInt32(VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "ScoringMethod", XMLResult.DocumentElement.GetAttribute("Language"), "0")), ItemScoringMethod))
        End Get
    End Property

    '/// <summary>
    '/// optional attribute
    '/// </summary>
    Public ReadOnly Property ScoringModifier() As Decimal
        Get
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "ScoreModifier", XMLResult.DocumentElement.GetAttribute("Language"), "0"), CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property MaximumAnswersAllowed() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "MaximumSelected", XMLResult.DocumentElement.GetAttribute("Language"), "1")))
        End Get
    End Property

    Public ReadOnly Property MinimumAnswersRequired() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "MinimumSelected", XMLResult.DocumentElement.GetAttribute("Language"), "0")))
        End Get
    End Property

    Public ReadOnly Property MinimumGroups() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "MinimumGroups", XMLResult.DocumentElement.GetAttribute("Language"), "0")))
        End Get
    End Property

    Public ReadOnly Property Pass() As Boolean
        Get
            If (IsCorrect() = True) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property Section() As String
        Get
            If Not (mstrSection Is Nothing) Then
                Return mstrSection
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)
            mstrSection = value
        End Set
    End Property

    Public Property CountingGroupIndex As Integer
        Get
            Return mintCountingGroupIndex
        End Get
        Set(value As Integer)
            mintCountingGroupIndex = value
        End Set
    End Property

    Public ReadOnly Property SectionID As String
        Get
            Return VELTADORUtility.GetAttributeFromInheritedObjectType(ResultItemElement, "Key", Navigator.ObjectType.objResultSection)
        End Get
    End Property

    Public ReadOnly Property SectionSequence As String
        Get
            Return VELTADORUtility.GetAttributeFromInheritedObjectType(ResultItemElement, "SeqNum", Navigator.ObjectType.objResultSection)
        End Get
    End Property

    Public ReadOnly Property SectionSequenceDelivered As String
        Get
            ' Sections are never randomly delivered, only given a single position no 
            ' matter how many children they contain.
            Return ""
        End Get
    End Property

    Public ReadOnly Property Scenario As String
        Get
            '//Coverity Fix 0338:Operands don't affect result (CONSTANT_EXPRESSION_RESULT) 
            '//Result Attribute is not available for RemoteItem Scenarios.Removed Navigator.ObjectType.objResultScenario
            Return VELTADORUtility.GetAttributeFromInheritedObjectType(ResultItemElement, "Name", Navigator.ObjectType.objScenario)
        End Get
    End Property

    Public ReadOnly Property ScenarioID As String
        Get
            Return VELTADORUtility.GetAttributeFromInheritedObjectType(ResultItemElement, "Key", Navigator.ObjectType.objScenario)
        End Get
    End Property

    Public ReadOnly Property ScenarioSequence As String
        Get
            Return VELTADORUtility.GetAttributeFromInheritedObjectType(ResultItemElement, "ScenSeqNum", Navigator.ObjectType.objScenario)
        End Get
    End Property

    Public ReadOnly Property ScenarioSequenceDelivered As String
        Get
            ' Scenarios are never randomly delivered, only given a single position no 
            ' matter how many children they contain.
            Return ""
        End Get
    End Property


    '/// <summary>
    '/// get the optional section name from the section object in the item.
    '/// </summary>
    Public ReadOnly Property OptionalSectionName() As String
        Get
            Dim strOptionalName = GetSectionProperty(mobjItem, "OptionalName")
            Select Case strOptionalName
                ' An empty OptionalName falls back to Section, and "%sequence%" is replaced by
                ' the section's sequence number.
                Case ""
                    Return Section
                Case "%sequence%"
                    Return SectionSequence
                Case Else
                    Return strOptionalName
            End Select
        End Get
    End Property

    Public ReadOnly Property SectionIsScorable() As Boolean
        Get
            Return (GetSectionProperty(mobjItem, "ScorerProgID").Length() <> 0)
        End Get
    End Property

    Public ReadOnly Property OriginalScore As Decimal
        Get
            Dim origScore As String = VELTADORUtility.GetAttributeValue(ResultItemElement, "origRawScore")
            If Not String.IsNullOrEmpty(origScore) Then
                Return Convert.ToDecimal(origScore, CultureInfo.InvariantCulture)
            Else
                Return Me.Score
            End If
        End Get
    End Property

    Public Property Score As Decimal
        Get
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValue(ResultItemElement, "RawScore", "0"), CultureInfo.InvariantCulture))
        End Get
        Set(ByVal decScore As Decimal)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "RawScore", decScore.ToString(CultureInfo.InvariantCulture))
        End Set
    End Property

    '/// <summary>
    '/// Returns any property value based on propertyName
    '/// </summary>
    '/// <param name="propertyName"></param>

    Default Public ReadOnly Property Properties(propertyName As String) As String
        Get
            Return (VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, propertyName, XMLResult.DocumentElement.GetAttribute("Language")))
        End Get
    End Property

    Public ReadOnly Property MinScore() As Decimal
        Get
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "RawMinScore", XMLResult.DocumentElement.GetAttribute("Language"), "0"), CultureInfo.InvariantCulture))
        End Get
    End Property

    Public ReadOnly Property CutScore() As Decimal
        Get
            Dim strCutScore As String = VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "RawCutScore", XMLResult.DocumentElement.GetAttribute("Language"))
            ' A missing or non-numeric RawCutScore makes MaxScore the cut, so only a full
            ' score counts as correct.
            If (Utility.IsStringNumeric(strCutScore) = True) Then
                Return (Convert.ToDecimal(strCutScore, CultureInfo.InvariantCulture))
            Else
                Return (MaxScore)
            End If
        End Get
    End Property

    Public ReadOnly Property MaxScore() As Decimal
        Get
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "RawMaxScore", XMLResult.DocumentElement.GetAttribute("Language"), "1"), CultureInfo.InvariantCulture))
        End Get
    End Property

    '/// <summary>
    '/// Returns the Objective Code for Cast Generator Items
    '/// </summary>
    Public ReadOnly Property Objective() As String
        Get
            Return (VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "ScoreReportDiagnostic", XMLResult.DocumentElement.GetAttribute("Language")))
        End Get
    End Property

    Public ReadOnly Property ObjectType() As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "OT", "0"))
        End Get
    End Property


    Public ReadOnly Property ApplicationType() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(ItemElement, "ApplicationType", ""))
        End Get
    End Property

    Public ReadOnly Property Tolerance() As Decimal
        Get
            ' Parsed with the thread's current culture, unlike the invariant-culture decimals
            ' elsewhere in this class.
            Return (Convert.ToDecimal(VELTADORUtility.GetAttributeValue(ItemElement, "Tolerance", "0")))
        End Get
    End Property

    Public ReadOnly Property ID() As Long
        Get
            'used to be 'Key' but Secutiry has a make believe class named ID so that didn't quite work out.
            'Lots of other Key's in the picture as well.
            Return Convert.ToInt64(VELTADORUtility.GetAttributeValue(ResultItemElement, "Key", "0"))
        End Get
    End Property

    Public ReadOnly Property SectionDescription() As String
        Get
            Return (GetSectionProperty(mobjItem, "Description"))
        End Get
    End Property

    Public ReadOnly Property Sequence() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Seq", "0")))
        End Get
    End Property

    Public ReadOnly Property OverallSequence() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "OverallSeq", "0")))
        End Get
    End Property

    '/// ItemultVisitTime property is used to Get/Set the total time spent on item results
    '///
    Public Property VisitTime() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Time", "0")))
        End Get
        Set(ByVal value As Integer)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "Time", value.ToString)
        End Set
    End Property

    Public Property RationaleTime() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "RationaleTime", "0")))
        End Get
        Set(ByVal value As Integer)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "RationaleTime", value.ToString)
        End Set
    End Property

    '/// <summary>The total time spent viewing this Item as a result 
    '/// of the student reviewing his/her answers (i.e., "Comment 
    '/// Mode.").</summary>
    Public Property CommentVisitTime() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "CoTime", "0")))
        End Get
        Set(ByVal value As Integer)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "CoTime", value.ToString)
        End Set
    End Property

    '/// <summary>The number of separate times this Item has been viewed.</summary>
    Public Property NumVisits() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Visits", "0")))
        End Get
        Set(ByVal value As Integer)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "Visits", value.ToString)
        End Set
    End Property

    Public Property NumExits() As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "NumExits", "0"))
        End Get
        Set(ByVal value As Integer)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "NumExits", value.ToString)
        End Set
    End Property

    Public Property NumRestarts() As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "NumRestarts", "0"))
        End Get
        Set(ByVal value As Integer)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "NumRestarts", value.ToString)
        End Set
    End Property

    '/// <summary>The total number of separate times this Item was viewed
    '/// as a result of the student reviewing his/her answers (i.e., 
    '/// "Comment Mode") and toggling between screens.</summary>
    Public Property NumCommentVisits() As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "CoVisits", "0"))
        End Get
        Set(value As Integer)
            VELTADORUtility.SetAttributeValue(ResultItemElement, "CoVisits", value.ToString)
        End Set
    End Property

    '/// MaxTime property is used to Get/Set the maximum time allowed on item results
    '///
    Public Property MaxTime() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "MaxTime", "0")))
        End Get
        Set(ByVal value As Integer)
            If (value = 0) Then
                If Not (ResultItemElement.GetAttribute("MaxTime") Is Nothing) Then
                    ' 0 removes the attribute, which then reads back as 0.
                    ResultItemElement.RemoveAttribute("MaxTime")
                End If
            Else
                VELTADORUtility.SetAttributeValue(ResultItemElement, "MaxTime", value.ToString)
            End If
        End Set
    End Property

    '/// TimeRemaining property is used to Get/Set the time remaining for the item
    '///
    Public Property TimeRemaining() As Integer
        Get

            ' Reads as MaxTime when it was never written.
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "TimeRemaining", MaxTime.ToString)))

        End Get

        Set(ByVal value As Integer)
            '/// If MaxTime is 0, then TimeRemaining shouldn't be there either
            If (MaxTime = 0) Then
                ' With no MaxTime the attribute is removed, so MaxTime must be set before
                ' TimeRemaining.
                If Not (ResultItemElement.GetAttribute("TimeRemaining") Is Nothing) Then
                    ResultItemElement.RemoveAttribute("TimeRemaining")
                End If
            Else
                VELTADORUtility.SetAttributeValue(ResultItemElement, "TimeRemaining", value.ToString)
            End If
        End Set
    End Property

    ' Short-hand method for accessing the comment mode of the navigator object
    Private ReadOnly Property CommentMode() As Boolean
        Get
            If Not WeakNavigator Is Nothing AndAlso WeakNavigator.IsAlive Then
                Return DirectCast(WeakNavigator.Target, Navigator).CommentMode
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ShowInReview As Boolean
        Get
            ' Check to see if the user can see this question in 'Comment' mode (Review) according the property's Deliverable attribute
            ' setting in ITS.
            Dim deliverableOption As Navigator.DeliverableOptions = Deliverable

            ' Case where the item is always deliverable
            If deliverableOption = 0 OrElse (deliverableOption = Navigator.DeliverableOptions.delvReviewNavigateOnce AndAlso CommentMode()) Then
                ' Shown when Deliverable is 0, or when it is delvReviewNavigateOnce during
                ' comment mode, unless SIR is 2.
                Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjItem, "SIR", "0")) <> 2))
            Else
                ' Error condition - no other case applies.
                Return False
            End If
        End Get
    End Property

    '/// Required property is used to get/set the Required flag.
    Public ReadOnly Property Required As String
        Get
            ' check to see if TestWide override of 'Required' flag has been applied.
            If WeakNavigator IsNot Nothing AndAlso WeakNavigator.IsAlive AndAlso
                ((CType(WeakNavigator.Target, Navigator).TestOverrides And 32768) = 32768) Then
                ' The 32768 override forces "3", and an unset or "0" value also becomes "3".
                Return ("3")
            Else
                Dim strRequired As String = VELTADORUtility.GetInheritedAttribute(mobjItem, "Required")
                If strRequired.Length = 0 OrElse strRequired.Equals("0", StringComparison.Ordinal) Then strRequired = "3"
                Return strRequired
            End If
        End Get
    End Property

    Public ReadOnly Property NoReviewNavigate As Boolean
        Get

            ' Check to see if NRN property exists.
            '
            Dim NRN As String = VELTADORUtility.GetInheritedAttribute(mobjResultItem, "NRN")

            ' Domc items always report true.
            If Not String.IsNullOrEmpty(NRN) Then
                ' When the student toggles from Atimon Score Screen,Atimon always to
                ' ITS  with NRN flag set to true. as every time student returns from 
                ' the score screen to last attempted question rather than the first question
                ' hence always  NRN option  should be ignored.
                Return NRN.Equals("1", StringComparison.Ordinal) OrElse Domc
            Else
                ' NRN attribute was not found
                Return (Domc)
            End If
        End Get
    End Property

    Public ReadOnly Property Domc As Boolean
        Get
            Dim attributeValue As String
            ' We will only apply the Domc attribute to item which are of type "MultipleChoice".
            If (ItemType.Equals("MultipleChoice", StringComparison.Ordinal)) Then
                ' Only MultipleChoice items can be Domc, and the attribute may come from an
                ' ancestor.
                attributeValue = VELTADORUtility.GetInheritedAttribute(mobjItem, "Domc")
                If (Not (String.IsNullOrEmpty(attributeValue))) Then
                    Return (attributeValue.Equals("1", StringComparison.Ordinal))
                End If
            End If

            Return (False)
        End Get
    End Property

    Public ReadOnly Property DomcRandom() As Decimal
        Get
            Dim attributeValue As String
            attributeValue = VELTADORUtility.GetInheritedAttribute(mobjItem, "DomcRandom")
            If (Not (String.IsNullOrEmpty(attributeValue)) AndAlso
                (Utility.IsStringNumeric(attributeValue) = True)) Then
                ' A probability compared with a uniform draw in SaveDomcAnswer; it is 0 when
                ' missing or not numeric.
                Return (Convert.ToDecimal(attributeValue))
            Else
                Return (0)
            End If
        End Get
    End Property

    Public Property DomcCurrentOption() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjResultItem, "DomcIdx", "0")))
        End Get
        Set(ByVal value As Integer)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "DomcIdx", value.ToString())
        End Set
    End Property

    Public ReadOnly Property NumOptionsToSelect As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjItem, "NumOptionsToSelect", "0"))
        End Get
    End Property

    Public Property DomcRandomAdditionalOption() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(mobjResultItem, "DomcRAO", ""))
        End Get
        Set(ByVal value As String)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "DomcRAO", value)
        End Set
    End Property

    Public Property DomcStoppedRandomAdditionalOption() As Boolean
        Get
            Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjResultItem, "DomcStopRAO", "0"))))
        End Get
        Set(ByVal value As Boolean)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "DomcStopRAO", Math.Abs(Convert.ToInt32(value)).ToString)
        End Set
    End Property

    Public Property DomcRandomAdditionalOptionAnswer() As Integer
        Get
            Return (Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjResultItem, "DomcRAOAns", "0")))
        End Get
        Set(ByVal value As Integer)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "DomcRAOAns", value.ToString())
        End Set
    End Property

    Public Property DomcRandomAdditionalOptionTime() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(mobjResultItem, "DomcRAOTime", ""))
        End Get
        Set(ByVal value As String)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "DomcRAOTime", value)
        End Set
    End Property

    Public Property DomcTime() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(mobjResultItem, "DomcTime", ""))
        End Get
        Set(ByVal value As String)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "DomcTime", value)
        End Set
    End Property

    Public Property DomcAnswers() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(mobjResultItem, "DomcAns", ""))
        End Get
        Set(ByVal value As String)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "DomcAns", value)
        End Set
    End Property

    Public ReadOnly Property DomcNumCorrect As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjItem, "NumCorrect", "1"))
        End Get
    End Property

    Public ReadOnly Property DomcNumIncorrect As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjItem, "NumIncorrect", "0"))
        End Get
    End Property

    Public ReadOnly Property DomcMissedAnswers As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjItem, "MissedAnswers", "1"))
        End Get
    End Property

    Public ReadOnly Property DomcMissedDistractors As Integer
        Get
            Return Convert.ToInt32(VELTADORUtility.GetAttributeValue(mobjItem, "MissedDistractors", "1"))
        End Get
    End Property

    Public ReadOnly Property DomcUseOldMethod As Boolean
        Get
            ' True only when both attributes are absent; the defaults of DomcNumCorrect and
            ' DomcNumIncorrect do not count.
            Return Not (mobjItem.HasAttribute("NumCorrect")) AndAlso Not (mobjItem.HasAttribute("NumIncorrect"))
        End Get
    End Property


    ''' <summary>
    ''' Records one step of an item whose options are shown one at a time (Domc) and decides
    ''' whether the item is finished. optionSeq is the 1-based step just shown, and 0 means the
    ''' item is starting. Returns the next step to show, or "0" once the item is scored.
    ''' </summary>
    Public Function SaveDomcAnswer(optionSeq As Integer, answerValue As String, random As Decimal, timeSpent As Integer) As String
        Dim keys As String()
        Dim answers As String()
        Dim responses As String()
        Dim times As String()
        Dim orders As String()
        Dim upperAnswers As Integer
        Dim upperTimes As Integer
        Dim upperResponses As Integer
        Dim scored As Boolean = False
        Dim nextPos As String = "0"
        Dim scoredAllDistractors As Boolean = False
        Dim numCorrect As Integer = 0
        Dim numIncorrect As Integer = 0

        Dim upperNumCorrect As Integer
        Dim upperNumIncorrect As Integer
        Dim upperMissedAnswers As Integer
        Dim upperMissedDistractors As Integer
        Dim missedAnswers As Integer = 0
        Dim missedDistractors As Integer = 0

        Dim keyList As String = String.Empty
        Dim additionalOption As String
        Dim stopRandomAdditional As Boolean

        ' Load the keys
        keys = Key.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)

        ' Load the answers
        Dim strAnswers = Answer
        answers = strAnswers.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        times = DomcTime.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        responses = DomcAnswers.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        orders = Me.RandomOptionOrder.Split(",".ToCharArray())

        ' Set the stuff
        upperAnswers = answers.GetUpperBound(0)
        upperTimes = times.GetUpperBound(0)
        upperResponses = responses.GetUpperBound(0)
        upperNumCorrect = DomcNumCorrect
        upperNumIncorrect = DomcNumIncorrect
        upperMissedAnswers = DomcMissedAnswers
        upperMissedDistractors = DomcMissedDistractors
        ' Read once here. Setting the stop flag later in this call does not change this local
        ' copy.
        stopRandomAdditional = DomcStoppedRandomAdditionalOption

        Dim possibleKeys As New ArrayList(keys)

        ' First item?
        If optionSeq = 0 Then
            ' Step 0 only moves to the first option; nothing is recorded or scored.
            DomcCurrentOption = optionSeq + 1
            Return (optionSeq + 1).ToString()
        Else
            ' Get the distractor count
            If (DomcRandomAdditionalOption.Length = 0) Then
                ' The old method applies when the item has neither NumCorrect nor
                ' NumIncorrect, and it decides only by pruning possibleKeys.
                If Me.DomcUseOldMethod Then
                    scoredAllDistractors = False
                Else
                    ' Get the stopping point
                    If possibleKeys.Count = 1 Then
                        ' With exactly one key the count rules apply. The key is wrapped in
                        ' commas so option numbers match whole: key "1,3" gives ",1,3,", and
                        ' ",1," is not found in ",13,".
                        scoredAllDistractors = True
                        keyList = "," & Convert.ToString(possibleKeys(0)) & ","
                    ElseIf possibleKeys.Count = 0 Then
                        ' With no keys at all keyList stays empty, so every selected option
                        ' counts as a missed distractor and every unselected one toward
                        ' numIncorrect.
                        scoredAllDistractors = True
                        keyList = ""
                    End If
                End If

                '// Calculate score
                For i As Integer = 1 To optionSeq
                    ' orders maps a step to the original option number. With OO "3,1,2", step
                    ' 1 shows option 3 and step 2 shows option 1.
                    Dim intPos As Integer = Convert.ToInt32(orders(i - 1))
                    Dim selected As Boolean = False

                    ' Check if previously selected...
                    If i < optionSeq Then
                        ' Earlier steps are judged from the stored answer list, so sending the
                        ' same step again does not count an earlier option twice.
                        selected = Array.IndexOf(answers, intPos.ToString()) >= 0
                    Else
                        'verify incase randamized option clicked by user is already selected
                        selected = answerValue.Equals("1", StringComparison.Ordinal)
                        ' Only the current step comes from answerValue. A "1" adds the option
                        ' to the sorted answer list and writes ans at once, so later steps see
                        ' it.
                        If selected = True Then
                            'update answers and answers array if option is already selected
                            upperAnswers = upperAnswers + 1
                            ReDim Preserve answers(upperAnswers)
                            answers(upperAnswers) = intPos.ToString()
                            Array.Sort(answers, New ItemAnswerSort())
                            strAnswers = String.Join(",", answers)
                            VELTADORUtility.SetAttributeValue(Me.ResultItemElement, "ans", strAnswers)
                        End If
                        ' Check if we are past the answer array time boundaries, if so make the previously read
                        If i > (upperTimes + 1) Then
                            ' The end of the times array needs to have an entry.
                            upperTimes = i - 1
                            ' Reached only when times has fewer than i entries, so a repeated
                            ' step keeps the time recorded the first time.
                            ReDim Preserve times(upperTimes)

                            ' The value of the time needs to be set.
                            times(upperTimes) = timeSpent.ToString()

                            ' Save it.
                            DomcTime = String.Join(",", times)
                        End If

                        ' Check if we are past the answer array response boundaries, if so make the previously read
                        If i > (upperResponses + 1) Then
                            ' The end of the response array needs to have an entry.
                            upperResponses = i - 1
                            ' Same rule for responses: a repeated step keeps its first
                            ' recorded response.
                            ReDim Preserve responses(upperResponses)

                            ' The value of the time needs to be set.
                            responses(upperResponses) = answerValue

                            ' Save it.
                            DomcAnswers = String.Join(",", responses)
                        End If
                    End If

                    ' Flag as a correct guess?
                    If selected Then
                        ' In count mode a selected option is either a key (numCorrect) or a
                        ' distractor picked by mistake (missedDistractors). Under the old
                        ' method every selection counts toward numCorrect.
                        If scoredAllDistractors AndAlso (keyList.IndexOf("," & intPos.ToString() & ",", StringComparison.Ordinal) = -1) Then
                            missedDistractors = missedDistractors + 1
                        Else
                            numCorrect = numCorrect + 1
                        End If
                    Else
                        ' Flag as incorrect guess?
                        If scoredAllDistractors AndAlso (keyList.IndexOf("," & intPos.ToString() & ",", StringComparison.Ordinal) >= 0) Then
                            ' In count mode an unselected key is a missed answer, and an
                            ' unselected distractor counts toward numIncorrect.
                            missedAnswers = missedAnswers + 1
                        Else
                            numIncorrect = numIncorrect + 1
                        End If
                    End If

                    ' Pruning: a selected option drops every key alternative that lacks it,
                    ' and a rejected option drops every alternative that contains it. Example:
                    ' keys "1,2;1,3" with option 2 rejected leaves only "1,3". The loop runs
                    ' backwards so RemoveAt does not shift entries still to be visited.
                    If Not scoredAllDistractors Then
                        ' Update what is left to be selected based on this run through.
                        For t As Integer = possibleKeys.Count To 1 Step -1
                            ' Flag for removal
                            Dim trash As Boolean = False

                            ' Set the key to work with.
                            Dim cur As String = "," & Convert.ToString(possibleKeys(t - 1)) & ","

                            ' Check for update
                            If selected Then
                                If cur.IndexOf("," & intPos.ToString() & ",", StringComparison.Ordinal) = -1 Then trash = True
                            Else
                                If cur.IndexOf("," & intPos.ToString() & ",", StringComparison.Ordinal) >= 0 Then trash = True
                            End If

                            ' Remove?
                            If trash Then possibleKeys.RemoveAt(t - 1)
                        Next
                    End If
                Next

                ' With no alternative left, the choices so far can no longer equal any key, so
                ' the item ends at 0.
                If possibleKeys.Count = 0 AndAlso Not scoredAllDistractors Then
                    ' Selected all options and all answers are not correct. - 0
                    Me.Score = 0
                    Me.IsCorrect = False
                    scored = True
                ElseIf scoredAllDistractors Then
                    ' No correct sequence logic triggered.

                    ' Missed too many answers or distractors?
                    If (missedAnswers >= upperMissedAnswers) OrElse (missedDistractors >= upperMissedDistractors) Then
                        ' Misses are tested before hits. With MissedAnswers 1, one unselected
                        ' key ends the item at 0 even if numCorrect has also reached
                        ' NumCorrect.
                        Me.Score = 0
                        Me.IsCorrect = False
                        scored = True

                        ' Selected allowed number of answers and none of them are distractors?
                    ElseIf (upperNumCorrect > 0) AndAlso (numCorrect >= upperNumCorrect) Then
                        ' A NumCorrect or NumIncorrect of 0 turns that rule off. A hit scores
                        ' Weight passed through CheckRange. Example: key "2", NumCorrect 1 and
                        ' OO "3,2,1": rejecting option 3 and then selecting option 2 ends the
                        ' item as correct at step 2.
                        Me.Score = CheckRange(Me.Weight, Me.MinScore, Me.MaxScore)
                        Me.IsCorrect = True
                        scored = True

                        ' Selected allowed number of options that are not answers?
                    ElseIf (upperNumIncorrect > 0) AndAlso (numIncorrect >= upperNumIncorrect) Then
                        Me.Score = CheckRange(Me.Weight, Me.MinScore, Me.MaxScore)
                        Me.IsCorrect = True
                        scored = True
                    End If
                End If
            Else
                ' Once an extra option has been added, this step is only logged. The answer
                ' flag is set to 1 whatever answerValue is, the time is appended, and the item
                ' ends with the score it already had.
                additionalOption = Me.DomcRandomAdditionalOptionTime
                If (additionalOption.Length > 0) Then
                    Me.DomcRandomAdditionalOptionAnswer = 1
                    Me.DomcRandomAdditionalOptionTime = additionalOption + "," + timeSpent.ToString()
                Else
                    Me.DomcRandomAdditionalOptionAnswer = 1

                    Me.DomcRandomAdditionalOptionTime = timeSpent.ToString()
                End If
                scored = True
            End If

            If Not scored Then
                ' Every option has been shown without a decision, so the item is scored as
                ' correct.
                If optionSeq = orders.Length Then
                    ' If scored all the options, the item must be completed
                    Me.Score = CheckRange(Me.Weight, Me.MinScore, Me.MaxScore)
                    Me.IsCorrect = True
                    scored = True
                ElseIf Not scoredAllDistractors Then
                    ' If still options available and all answers not keyed yet then check if possible key now!
                    For Each objKey As String In possibleKeys
                        'Score on Item is not updated according to the answer provided by the student of ITSCASTMONO Test
                        If strAnswers.Equals(objKey, StringComparison.Ordinal) Then
                            ' The whole sorted answer string must equal a remaining
                            ' alternative exactly. Answers "1,3" match key "1,3" but not a key
                            ' written "3,1".
                            Me.Score = CheckRange(Me.Weight, Me.MinScore, Me.MaxScore)
                            Me.IsCorrect = True
                            scored = True
                        End If
                    Next
                End If
            End If

            ' Check to see if more random additional options should be selected
            If scored AndAlso (Not stopRandomAdditional) AndAlso
                    (optionSeq < orders.Length) Then
                ' After a decision, one random draw may show one more option. With DomcRandom
                ' 0.25, about a quarter of items continue one step. The stop flag is set on
                ' both outcomes, so this draw happens at most once per item.
                If (VELTADORUtility.rndGen.NextDouble() < CDbl(Me.DomcRandom)) Then
                    additionalOption = Me.DomcRandomAdditionalOption

                    If (additionalOption.Length > 0) Then
                        Me.DomcRandomAdditionalOption = additionalOption + "," + (optionSeq + 1).ToString()
                    Else
                        Me.DomcRandomAdditionalOption = (optionSeq + 1).ToString()
                    End If
                    scored = False
                    Me.DomcStoppedRandomAdditionalOption = True
                Else
                    Me.DomcStoppedRandomAdditionalOption = True
                End If
            End If

            ' Check to see if the next position is valid...
            If (Not scored) AndAlso (optionSeq < orders.Length) Then
                nextPos = (optionSeq + 1).ToString()
                Me.DomcCurrentOption = optionSeq + 1
            End If

            ' If we're scored, set as complete.
            If scored Then
                ' Deliverable is also set so callers can tell the one-at-a-time sequence has
                ' ended.
                Me.IsComplete = True

                'UI needs to know the item results dialog is complete
                '
                Me.Deliverable = Navigator.DeliverableOptions.delvDomcComplete
            End If

            ' Return the next option or finished item 
            Return (nextPos)
        End If
    End Function

    Public Property XMLResult() As XmlDocument
        Get
            Return (mobjXMLResult)
        End Get

        Set(ByVal value As XmlDocument)
            mobjXMLResult = value

        End Set
    End Property


    Public Property RandomOptionOrder() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(mobjResultItem, "OO"))
        End Get
        Set(ByVal value As String)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "OO", value)
        End Set
    End Property

    Public Property RandomDistractorOrder() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(mobjResultItem, "RDO", ""))
        End Get
        Set(ByVal value As String)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "RDO", value)
        End Set
    End Property

    Public Property RandomOptionKey() As String
        Get
            Return (VELTADORUtility.GetAttributeValue(mobjResultItem, "RK", ""))
        End Get

        Set(value As String)
            VELTADORUtility.SetAttributeValue(mobjResultItem, "RK", value)
        End Set
    End Property

    ''' <summary>
    ''' Checks to see if this Item is part of a Shared Option Randomization
    ''' Group, and if so then updates all the other items in the group to share
    ''' this Item's Random Option Order, Random Distractor Order, and Random Option
    ''' Key.
    ''' </summary>
    Friend Sub UpdateSharedOptionRandomization()
        Dim itemGroup As String
        Dim siblings As XmlNodeList
        Dim orderN As String
        Dim orderD As String

        ' Is the item part of a group?
        itemGroup = VELTADORUtility.GetAttributeValue(mobjResultItem, "SOptR", "")

        ' Every other result item with the same SOptR gets this item's OO. RDO is copied only
        ' when set. RK is rebuilt from the sibling's own Key1 so that each key follows the
        ' shared order.
        If Not String.IsNullOrEmpty(itemGroup) Then
            ' Load the other items in the group
            siblings = Me.XMLResult.DocumentElement.SelectNodes("Props/Item[@SOptR = '" & itemGroup & "' and @Key != '" & Me.ID.ToString() & "']")
            orderN = Me.RandomOptionOrder
            orderD = Me.RandomDistractorOrder

            ' Update all siblings
            For Each sibling As XmlElement In siblings
                ' Update O.O.
                VELTADORUtility.SetAttributeValue(sibling, "OO", orderN)

                ' Update D.O. if exists
                If Not String.IsNullOrEmpty(orderD) Then
                    VELTADORUtility.SetAttributeValue(sibling, "RDO", orderD)
                End If

                ' Re-create the random key.
                VELTADORUtility.SetAttributeValue(sibling, "RK", ConvertKeyToRandomOptionKey(VELTADORUtility.GetAttributeValueByLanguageCode(sibling, "Key1", XMLResult.DocumentElement.GetAttribute("Language")), orderN))
            Next
        End If
    End Sub

    '/// <summary>
    '/// The Result representation of this item.  We use compressed data to store results.
    '/// rather than store information in this representation we store indicators that are
    '/// used at run time to gather data that should be resident in this element.
    '/// </summary>
    Public Property ResultItemElement() As XmlElement
        Get
            Return (mobjResultItem)
        End Get
        Set(ByVal value As XmlElement)
            mobjResultItem = value
        End Set
    End Property

    ''' <summary>
    ''' Walks up from objElement to the first element whose OT is objResultSection and caches it
    ''' in mobjSection. Later calls read the cache whatever objElement is passed, until
    ''' ItemElement is set. Returns "" when there is no section ancestor.
    ''' </summary>
    Private Function GetSectionProperty(ByRef objElement As XmlElement, ByRef strPropertyName As String) As String
        If (Not (mobjSection Is Nothing)) Then
            Return (VELTADORUtility.GetAttributeValue(mobjSection, strPropertyName))
        End If

        If (objElement Is Nothing) Then
            Return ("")
        End If

        If (Convert.ToInt32((VELTADORUtility.GetAttributeValue(objElement, "OT", "0"))) = CInt(Navigator.ObjectType.objResultSection)) Then
            mobjSection = objElement
            Return (VELTADORUtility.GetAttributeValue(objElement, strPropertyName))
        End If

        Return GetSectionProperty(VELTADORUtility.GetParentElement(objElement), strPropertyName)
    End Function

    ' IncrementVisit checks for CommentMode first before adjusting visit stats
    Friend Sub IncrementVisit(lngVisitTime As Integer, Optional ByVal blnIncrementNumVisits As Boolean = True, Optional ByVal totalVisits As Integer = 1)

        ' Time and visits during comment mode go to CoTime and CoVisits, so they never add to
        ' Time or Visits.
        Dim blnInCommentMode As Boolean = False

        If WeakNavigator IsNot Nothing AndAlso WeakNavigator.IsAlive Then
            blnInCommentMode = DirectCast(WeakNavigator.Target, Navigator).CommentMode
        End If

        If (Not blnInCommentMode) Then
            VisitTime = VisitTime + lngVisitTime

            If (blnIncrementNumVisits = True) Then
                NumVisits = NumVisits + totalVisits
            End If
        Else
            CommentVisitTime = CommentVisitTime + lngVisitTime

            If (blnIncrementNumVisits = True) Then
                NumCommentVisits = NumCommentVisits + totalVisits
            End If
        End If

    End Sub

    Friend Sub IncrementRationaleTime(lngTimeSpent As Integer)
        RationaleTime = RationaleTime + lngTimeSpent
    End Sub

    ''' <summary>
    ''' Answer Lock support functions
    ''' </summary>
    ''' <param name="intVisitTime"></param>
    ''' <param name="intNumVisits"></param>
    ''' <param name="blnIsReadOnly"></param>
    Friend Sub UpdateAnswerLockSettings(intVisitTime As Integer, intNumVisits As Integer, blnIsReadOnly As Boolean)
        VisitTime = VisitTime + intVisitTime
        ' Time accumulates, but the visit count is replaced, not added to.
        NumVisits = intNumVisits
        IsReadOnly = blnIsReadOnly
    End Sub

    Public ReadOnly Property ReviewGroupForItems() As XmlElement
        Get
            Dim objElement As XmlElement
            Dim attrVal As String

            ' Examine the output from this function to verify the jump code is correctly
            ' changing the result group for items attribute. 02-26-2010
            '
            attrVal = VELTADORUtility.GetAttributeValue(ItemElement, "RGFI", "0")

            ' return values in Utility type an index that can be used, rather than a pointer/ref.
            objElement = VELTADORUtility.GetResultElement(attrVal, XMLResult)

            Return objElement
        End Get
    End Property

    Public Function IsTutorialItem() As Boolean
        Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Tut", "0"))))
    End Function


    ''//Check if the current is a valid Item which has to be counted while calculating various scores or total number of items are answered i.e. OmitScoring=TRUE 
    Public Function IsQueryable() As Boolean
        If (Me.ObjectType = Navigator.ObjectType.objItem) OrElse
           (Me.ObjectType = Navigator.ObjectType.objRemoteItem) Then
            Return True
        End If
        Return False
    End Function

    'If it is not a tutorial item or a survey item or a non-queryable item; count it for reviews and score calculations.
    Public Function IsQuestion() As Boolean
        If IsQueryable() AndAlso
            Not IsSurveyItem() AndAlso
            Not IsTutorialItem() Then
            Return True
        End If
        Return False
    End Function

    Public Function IsSurveyItem() As Boolean
        Return (Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultItemElement, "Svy", "0"))))
    End Function

    Public ReadOnly Property AllowedLanguageFormats() As String
        Get
            Return (VELTADORUtility.GetAttributeValueByLanguageCode(mobjItem, "AllowedLanguageFormats", XMLResult.DocumentElement.GetAttribute("Language")))
        End Get
    End Property

    ''' <summary>
    ''' Compares one response part with one key part. GriddedResponse compares numbers within
    ''' Tolerance. InputText, InputNumber and ShortAnswer follow the judging criteria. Every
    ''' other type uses trimmed, case-insensitive equality.
    ''' </summary>
    Private Function KeyFoundInResponse(strResponse As String, strKey As String, Optional ByVal jdgCriteria As String = "") As Boolean
        Dim arrKeys As String() = Nothing
        Dim strNewResponse As String
        Select Case Me.ItemType
            Case "GriddedResponse"
                Dim decKeyAnswer As Decimal = 0

                Dim strTempResponse As String = String.Empty
                Dim decTempResult As Decimal = 0

                ' A blank gridded response never matches, not even a key of 0.
                If String.IsNullOrWhiteSpace(strResponse) Then Return False

                Try
                    ' The key may name item variables, which ProcessVariable resolves against
                    ' this result. Any failure turns the key into 0.
                    strTempResponse = CType(WeakNavigator.Target, Navigator).ProcessVariable(strKey, ResultItemElement)
                Catch
                    strTempResponse = "0"
                End Try

                ' TryParse uses the current culture and leaves 0 when parsing fails. The key's
                ' value must lie within Tolerance of the response: with Tolerance 0.5 and
                ' response 3.2, a key of 3 is accepted because it is inside 2.7 to 3.7.
                Decimal.TryParse(strResponse, decKeyAnswer)
                Decimal.TryParse(strTempResponse, decTempResult)

                If decTempResult < (decKeyAnswer - Me.Tolerance) OrElse decTempResult > (decKeyAnswer + Me.Tolerance) Then
                    Return False
                Else
                    Return True
                End If

            Case "InputText", "InputNumber", "ShortAnswer"
                ' create a regex string, removing white space and adding options as appropriate...
                Dim options As RegexOptions = RegexOptions.IgnorePatternWhitespace
                Dim regexCompare As Boolean = True
                Dim strRetVal As StringBuilder = New StringBuilder()
                Dim ignorePunct As Boolean = False
                Dim ignoreSpaces As Boolean = False
                Dim comparisonType As StringComparison = StringComparison.Ordinal
                Dim skipCharMatch As Boolean = False
                Dim prevCharWasSpace As Boolean = False
                Dim noKeyFound As Boolean = False

                ' Default is to ignore case (RegexOptions.IgnoreCase), have the Culture property
                ' be used, and accent characters are the same (RegexOptions.CultureInvariant).
                If String.IsNullOrEmpty(jdgCriteria) Then
                    ' Empty criteria mean a regex match that ignores case and keeps every
                    ' whitespace character. The criteria letters are: N numeric, E plain
                    ' string instead of regex, C case sensitive, W keep every whitespace
                    ' character, P drop punctuation. N overrides all the others.
                    options = options Or RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant

                ElseIf jdgCriteria.IndexOf("N", StringComparison.Ordinal) <> -1 Then
                    ' Numeric comparison.
                    noKeyFound = True

                Else
                    ' Exact match?
                    If jdgCriteria.IndexOf("E", StringComparison.Ordinal) <> -1 Then
                        ' With E the key is plain text, and case sensitivity still follows C
                        ' through comparisonType.
                        regexCompare = False
                    End If

                    ' Case sensitive?
                    If jdgCriteria.IndexOf("C", StringComparison.Ordinal) = -1 Then
                        options = options Or RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant
                        comparisonType = StringComparison.OrdinalIgnoreCase
                    End If

                    ' Whitespace sensitive?
                    If jdgCriteria.IndexOf("W", StringComparison.Ordinal) = -1 Then ignoreSpaces = True

                    ' Ignore punctuation?
                    If jdgCriteria.IndexOf("P", StringComparison.Ordinal) <> -1 Then ignorePunct = True
                End If

                ' remove whitespace
                strNewResponse = strResponse.Replace("%2C", ",").Trim
                ' ',', ';' and '|' separate keys, so literal ones are stored as %2C, %3B and
                ' %7C and decoded only here. A response can only carry %2C, the character it
                ' is split on.
                strKey = strKey.Replace("%2C", ",").Replace("%3B", ";").Replace("%7C", "|")
                ' Numeric comparison: read the response as a number in each allowed language format.
                If noKeyFound Then
                    Dim ci As CultureInfo = Nothing
                    Dim userValue As Decimal = 0
                    Dim languages() As String = AllowedLanguageFormats.Split(",".ToCharArray())
                    Dim formatIndex As Integer = languages.Length - 1
                    Dim format As String = String.Empty
                    Dim isRange As Boolean = False
                    Dim languageAttr As String

                    ' Do we have a range specified?
                    If strKey.IndexOf("-", StringComparison.Ordinal) <> -1 AndAlso strKey.Length > 1 Then
                        ' The search starts at index 1 so a leading minus belongs to the low
                        ' bound. "-5-5" gives -5 to 5, and "-5" alone is not a range.
                        Dim intDash As Integer = strKey.IndexOf("-", 1, StringComparison.Ordinal)

                        ' Is there a range?
                        If intDash <> -1 Then
                            ' Allocate the key array.
                            ReDim arrKeys(1)

                            ' Pull the keys out.
                            arrKeys(0) = strKey.Substring(0, intDash)
                            arrKeys(1) = strKey.Substring(intDash + 1)
                            isRange = True
                        End If
                    End If

                    languageAttr = XMLResult.DocumentElement.GetAttribute("Language")

                    ' The current language first, then each allowed format.
                    For c As Integer = -1 To formatIndex

                        ' Set the language.
                        If c = -1 Then
                            ' The test language is tried first, then each allowed format. A
                            ' format equal to the test language is skipped, and empty entries,
                            ' such as the one from an empty AllowedLanguageFormats, are
                            ' ignored.
                            format = languageAttr
                        Else
                            format = languages(c)
                        End If

                        ' Are we checking a format?
                        If String.IsNullOrEmpty(format) = False Then

                            If c = -1 OrElse Not format.Equals(languageAttr, StringComparison.Ordinal) Then

                                ' Set up the culture.
                                ci = Utility.GetCultureInfoByThreeLetterWindowsLanguageName(format)

                                ' Calculate the user's input value.
                                If Decimal.TryParse(strNewResponse, NumberStyles.Any, ci.NumberFormat, userValue) Then
                                    'Compare the value with that of the dash separated range of keys.
                                    If isRange Then
                                        ' Key bounds are read with invariant culture and the
                                        ' response with each candidate culture; the bounds are
                                        ' inclusive. Example: key "1.5-2.5" and, under a
                                        ' culture with a decimal comma, response "2,0" reads
                                        ' as 2.0 and matches.
                                        If Utility.IsStringNumeric(arrKeys(0)) AndAlso
                                           Utility.IsStringNumeric(arrKeys(1)) AndAlso
                                           userValue >= Convert.ToDecimal(arrKeys(0), CultureInfo.InvariantCulture) AndAlso
                                           userValue <= Convert.ToDecimal(arrKeys(1), CultureInfo.InvariantCulture) Then

                                            Return True
                                        End If
                                    Else
                                        ' A non-numeric key never matches in numeric mode.
                                        If Utility.IsStringNumeric(strKey) AndAlso userValue = Convert.ToDecimal(strKey, CultureInfo.InvariantCulture) Then
                                            Return True
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Next

                    ' No culture produced a matching value.
                    Return False
                End If

                For j As Integer = 1 To strNewResponse.Length
                    Dim currentChar As String = strNewResponse(j - 1).ToString()

                    skipCharMatch = False

                    ' 'whitespace tag' (Ignore Spaces) should ignore the quantity of 
                    ' spaces supplied by the student, not just the number of spaces
                    ' in the strKey.
                    Select Case currentChar
                        ' The first character of a whitespace run always becomes one space.
                        ' Later ones are dropped when spaces are ignored and kept as spaces
                        ' otherwise. Example: "a<tab><tab>b" becomes "a b" when criteria lack
                        ' W, and "a  b" with W or with empty criteria.
                        Case " ", TabChar, CrChar, LfChar, FormFeedChar, VerticalTabChar
                            If (prevCharWasSpace = True) Then
                                If (ignoreSpaces = True) Then
                                    ' Only ignore the space tag if it's after the first space.
                                    skipCharMatch = True
                                End If
                            Else
                                prevCharWasSpace = True
                            End If

                        Case Else
                            prevCharWasSpace = False
                    End Select

                    ' Check for a punctuation character
                    If ignorePunct And Not skipCharMatch AndAlso "`!()[]{}-:;'"",.?".IndexOf(currentChar, StringComparison.Ordinal) <> -1 Then
                        skipCharMatch = True
                    End If

                    If Not skipCharMatch Then
                        If Not prevCharWasSpace Then
                            strRetVal.Append(strNewResponse(j - 1))
                        Else
                            strRetVal.Append(" ")
                        End If
                    End If
                Next

                strNewResponse = strRetVal.ToString()

                If regexCompare Then
                    ' Regex.IsMatch finds the key anywhere in the response, so a key matches
                    ' only the whole answer when it is anchored with ^ and $.
                    ' IgnorePatternWhitespace also drops unescaped spaces and # comments from
                    ' the key pattern, so a space the key needs must be escaped or written as
                    ' \s.
                    If Not (Regex.IsMatch(strNewResponse, strKey, options)) Then
                        Return False
                    End If
                Else
                    ' do a strict comparison (not a regex compare) but respect case-insensitivity settings.
                    If Not (String.Compare(strNewResponse, strKey, comparisonType) = 0) Then
                        Return False
                    End If
                End If
            Case Else

                ' Other types: trimmed, case-insensitive ordinal equality.
                If Not (String.Compare(strResponse.Trim(), strKey.Trim(), StringComparison.OrdinalIgnoreCase) = 0) Then
                    Return False
                End If
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Returns the entry at currentIndex split by splitCharacter, or entry 0 when the index is
    ''' past the end, so one weight or criteria entry can serve every key. Example: KeyWeight
    ''' "2" with Key1 "1;3" uses "2" for both alternatives.
    ''' </summary>
    Private Function GetScoringList(stringToSplit As String(), currentIndex As Integer, splitCharacter As String) As String()
        If currentIndex < stringToSplit.Length Then
            Return stringToSplit(currentIndex).Split(splitCharacter.ToCharArray())
        End If
        Return stringToSplit(0).Split(splitCharacter.ToCharArray())
    End Function

    ''' <summary>
    ''' Same fallback for a single list: index 3 of a two-entry list returns entry 0.
    ''' </summary>
    Private Function GetScoringListItemByIndex(scoringList As String(), currentIndex As Integer) As String
        If currentIndex < scoringList.Length Then
            Return scoringList(currentIndex)
        Else
            Return scoringList(0)
        End If
    End Function


    ''' <summary>
    ''' Scores a response against Key1 for every method except MultiKeyExpression and
    ''' InputFraction. Key1 holds alternatives split by ';'. Each alternative lists positions
    ''' split by ',', and a position may list accepted answers split by '|'. The first
    ''' alternative that matches ends the search. The result is multiplied by Weight and then
    ''' passed to CheckRange with MinScore and MaxScore.
    ''' </summary>
    Private Function CalculateRawScore(strResponse As String, itemTypeName As String) As Decimal
        Dim decScore As Decimal = 0
        Dim upperKeys As Integer = -1
        Dim upperResponses As Integer
        Dim ScoringMethod = Me.ScoringMethod
        Dim upperResponseList As Integer
        Dim keyFound As Boolean

        Dim arrKeyWeights() As String = Nothing
        Dim arrKeys() As String = Nothing
        Dim arrResponses() As String = Nothing
        Dim arrJudgingCriteria() As String = Nothing
        Dim keyList As String()
        Dim criteriaList As String()

        ' MinMax is a script based item with a different calculation method
        If ScoringMethod <> ItemScoringMethod.MinMax Then
            ' Load up the response and keys.
            arrResponses = strResponse.Split(",".ToCharArray())
            ' Key1 and JudgingCriteria are split the same way, so the criteria at an index
            ' apply to the key at that index. A shorter criteria list falls back to its entry
            ' 0 through GetScoringList.
            arrKeys = Me.Key.Split(";".ToCharArray())
            arrJudgingCriteria = Me.JudgingCriteria.Split(";".ToCharArray())

            If _
                ScoringMethod = ItemScoringMethod.WeightedKey OrElse
                ScoringMethod = ItemScoringMethod.WeightedAnswer Then

                arrKeyWeights = Me.KeyWeight.Split(";".ToCharArray())
                ' upperKeys stays -1 unless a weighted method is used. WeightedKey then scores
                ' a matching alternative only when that alternative has its own weight entry.
                upperKeys = arrKeyWeights.GetUpperBound(0)
            End If

            For i As Integer = 0 To arrKeys.GetUpperBound(0)
                ' An empty alternative, as in Key1 "1;;2", leaves keyFound False and is
                ' skipped.
                keyFound = False

                ' First guard against key lists that contain no keys.
                ' With the History Tool implementation, DOES Operation could return partially
                ' constructed atoms where some of the keys are unfilled.
                If arrKeys(i).Length <> 0 Then
                    ' An AND is understood to be a , where as an OR is understood to be a |
                    ' Get the response and keys for this position.
                    keyList = GetScoringList(arrKeys, i, ",")
                    criteriaList = GetScoringList(arrJudgingCriteria, i, ",")

                    ' Get the upper bounds of the response and key list.
                    upperResponses = arrResponses.GetUpperBound(0)
                    upperResponseList = keyList.GetUpperBound(0)

                    If ScoringMethod = ItemScoringMethod.WeightedAnswer Then

                        ' Set up the weightList for the conitinuation criteria.
                        ' (A Quick Fix) to fix the array out of boundary exception when item type is not mentioned in switch case.

                        ' If an additional popup is closed then key list weight variable will be empty.

                        Dim weightList = GetScoringList(arrKeyWeights, i, ",")

                        Select Case itemTypeName
                            Case "MultipleChoice",
                                 "PassageSelect", "PassageHighlight", "OptionSelect", "Matrix",
                                 "Matching", "InsertSentence", "PointClick", "HotArea", "DragDrop", "BuildList",
                                 "ActiveScreen", "ActiveArea", "Interlinear", "WordSelect", "Sequencing",
                                 "GriddedResponse"

                                ' For choice types, WeightedAnswer always counts as found, so
                                ' only the first alternative is ever scored. Each response
                                ' adds the weight of the first key position it equals, or
                                ' DefaultOptionWeight when it equals none; keys that were not
                                ' chosen cost nothing. Example: keys "1,3", weights "2,1" and
                                ' response "1,2" give 2 plus DefaultOptionWeight.
                                keyFound = True

                                For i2 As Integer = 0 To upperResponses
                                    Dim wasKeyFound As Boolean = True

                                    For i3 As Integer = 0 To upperResponseList

                                        If KeyFoundInResponse(arrResponses(i2), keyList(i3)) Then
                                            'add weight for selected keys.
                                            decScore =
                                                decScore +
                                                Convert.ToDecimal(GetScoringListItemByIndex(weightList, i3),
                                                                  CultureInfo.InvariantCulture)
                                            wasKeyFound = False
                                            Exit For
                                        End If
                                    Next

                                    'add default option weight for un selected keys.
                                    If wasKeyFound Then decScore = decScore + Me.DefaultOptionWeight
                                Next

                            Case "InputText", "InputNumber", "ShortAnswer"
                                'do not need to check for judgingcriteria since key cantains them.
                                If upperResponseList = upperResponses Then
                                    'Resolved the problem of an incomplete or incorrect answer,
                                    'the problem of scoring was reported but failed to remedy this error. While this
                                    'was the problem at that time, it did not resolve the issue for <appendix> startups
                                    'which involve two definations separated by a comma.
                                    For i2 As Integer = 0 To upperResponses
                                        ' Typed answers need exactly as many responses as key
                                        ' positions. Each position takes the highest weight
                                        ' among its matching '|' alternatives. Example: key
                                        ' "cat|kitten", weights "1|2" and response "kitten"
                                        ' add 2.
                                        Dim scoringList() As String = GetScoringList(keyList, i2, "|")
                                        Dim answerWeightList() As String = GetScoringList(weightList, i2, "|")
                                        Dim judgingCriteriaArray() As String = GetScoringList(criteriaList, i2, "|")

                                        Dim upperScoringList As Integer = scoringList.GetUpperBound(0)

                                        ' Start at the first weight set
                                        Dim maxWeight As Decimal = 0

                                        ' A position with no matching alternative adds
                                        ' nothing, but it does not stop the other positions
                                        ' from adding theirs.
                                        keyFound = False

                                        ' define key answer iteration
                                        For i3 As Integer = 0 To upperScoringList
                                            'Get judging criteria for current distractor
                                            Dim tmpJC = GetScoringListItemByIndex(judgingCriteriaArray, i3)

                                            'Increase speed for checking numeric type of question with no judging criteria
                                            'NOTE judging criteria currently not allowed for IN scoring type but might
                                            '     be in the future. (AT nav status 14)
                                            If itemTypeName.Equals("InputNumber", StringComparison.Ordinal) Then tmpJC = "N"

                                            ' Does the key match?
                                            If KeyFoundInResponse(arrResponses(i2), scoringList(i3), tmpJC) Then
                                                ' if this is the first answer weight, set the max to this one
                                                Dim jdgWeight = Convert.ToDecimal(GetScoringListItemByIndex(answerWeightList, i3),
                                                                                  CultureInfo.InvariantCulture)
                                                If Not keyFound _
                                                    OrElse jdgWeight > maxWeight Then
                                                    maxWeight = jdgWeight
                                                    keyFound = True
                                                End If
                                            End If
                                        Next

                                        ' Cannot spoof for 2nd, 3rd, etc... but we're flagged as correct.
                                        If keyFound Then decScore = decScore + maxWeight

                                    Next

                                    ' We've got a set, we're done.
                                    keyFound = True
                                End If

                            Case Else
                                ' Other types also need equal counts and compare position by
                                ' position. A miss adds DefaultOptionWeight instead of the key
                                ' weight. With unequal counts keyFound stays False and the
                                ' next alternative is tried.
                                If upperResponseList = upperResponses Then
                                    keyFound = True

                                    For i2 As Integer = 0 To upperResponses
                                        If KeyFoundInResponse(arrResponses(i2), keyList(i2)) Then
                                            decScore = decScore + Convert.ToDecimal(weightList(i2),
                                                                                    CultureInfo.InvariantCulture)
                                        Else
                                            decScore = decScore + Me.DefaultOptionWeight
                                        End If
                                    Next
                                End If
                        End Select

                        weightList = Nothing
                    Else
                        ' If this isn't the weight answer criteria then its a standard type of answer looking
                        ' for a direct comparison.
                        If upperResponseList = upperResponses Then

                            ' Standard comparison: every position must match, and the first
                            ' miss clears keyFound and abandons this alternative.
                            keyFound = True
                            For i2 As Integer = 0 To upperResponses
                                Select Case itemTypeName
                                    Case "InputText", "InputNumber", "ShortAnswer"
                                        ' Do the judged comparison.
                                        Dim scoringList = GetScoringList(keyList, i2, "|")
                                        Dim judgingCriteriaArray() = GetScoringList(criteriaList, i2, "|")
                                        Dim upperScoringList As Integer = scoringList.GetUpperBound(0)

                                        keyFound = False

                                        ' Each '|' alternative may carry its own judging
                                        ' criteria. InputNumber replaces them with "N", so it
                                        ' always compares numerically.
                                        For i3 As Integer = 0 To upperScoringList
                                            'Get judging criteria for current distractor
                                            Dim tmpJC = GetScoringListItemByIndex(judgingCriteriaArray, i3)
                                            'Increase speed for checking numeric type of question with no judging criteria
                                            'NOTE judging criteria currently not allowed for IN scoring type but might
                                            '     be in the future. (AT nav status 14)
                                            If itemTypeName.Equals("InputNumber", StringComparison.Ordinal) Then tmpJC = "N"
                                            ' the answer is found.
                                            If KeyFoundInResponse(arrResponses(i2), scoringList(i3), tmpJC) Then
                                                keyFound = True
                                                Exit For
                                            End If
                                        Next

                                        ' Stop if the key was not in the set.
                                        If Not keyFound Then Exit For

                                    Case Else
                                        ' Do a non-judged comparison.
                                        If Not KeyFoundInResponse(arrResponses(i2), keyList(i2)) Then
                                            keyFound = False
                                            Exit For
                                        End If
                                End Select
                            Next
                        End If
                    End If

                    ' Null out key.
                    keyList = Nothing
                End If

                ' if all keys are found in the student's answers then give keyweight
                If keyFound Then
                    Select Case ScoringMethod
                        Case ItemScoringMethod.Standard
                            ' Standard ignores KeyWeight and ScoringModifier, so a match is
                            ' worth 1 before Weight is applied.
                            decScore = 1
                            Exit For

                        Case ItemScoringMethod.WeightedKey
                            ' Example: Key1 "1;2", KeyWeight "3;1" and response "2".
                            ' Alternative 0 fails and alternative 1 matches, scoring 1 +
                            ' ScoringModifier before Weight.
                            If i <= upperKeys Then
                                decScore =
                                    Convert.ToDecimal(GetScoringListItemByIndex(arrKeyWeights, i),
                                                      CultureInfo.InvariantCulture) + Me.ScoringModifier
                            End If
                            Exit For

                        Case ItemScoringMethod.WeightedAnswer
                            ' WeightedAnswer adds ScoringModifier once to the summed weights.
                            decScore = decScore + Me.ScoringModifier
                            Exit For

                        Case Else
                            ' Any other method that reaches here scores 1 on a match, the same
                            ' as Standard.
                            decScore = 1
                            Exit For
                    End Select
                End If
            Next

            'Lets get rid of key list it is no longer needed
            arrKeys = Nothing
            arrKeyWeights = Nothing
        Else
            ' MinMax keys are scripts, not lists. The whole Key1 goes to IsMinMaxCorrect, and
            ' KeyWeight is read as a single number.
            keyFound = IsMinMaxCorrect(strResponse, Me.Key)

            If keyFound Then
                decScore = Convert.ToDecimal(Me.KeyWeight, CultureInfo.InvariantCulture) + Me.ScoringModifier
            Else
                ' A wrong MinMax answer still receives ScoringModifier.
                decScore = Me.ScoringModifier
            End If
        End If

        'Weight is a multiplier
        'Score should be raw score * weight

        decScore = decScore * Me.Weight

        ' Weight multiplies the raw score before the range check. A match worth 1 with Weight
        ' 2.5 reaches CheckRange as 2.5.
        Return (CheckRange(decScore, Me.MinScore, Me.MaxScore))
    End Function

    '// Logic pulled out of method CalculateRawScore() for debugging.
    '
    Private Function CalculateInputFractionRawScore(strResponse As String) As Decimal
        ' It's a single fraction response item type.  Example of data contained within strResponse is 1&2,3&4.
        ' Keys could be coded like 1&2,{*:?&?}. In this case the regular keys are 1&2,3&4 and 2/5 and any equivalent 
        ' fraction is also correct. Allows use the wildcard character '*' for any valid numerator or denominator in the key.
        ' Also, allows a range of values like 1&{1-3}.
        ' Note 1: in-line modifier is needed to prevent \r and other special characters from affecting matches
        ' Note 2: Total attempts does not get incremented for invalid responses 

        Dim decScore As Decimal = 0
        Dim intUpperKeys As Integer = -1
        ' intRandomNumber holds the upper bound of the KeyWeight list, and stays -1 when
        ' weights are not used.
        Dim intRandomNumber As Integer = -1

        Dim ScoringMethod = Me.ScoringMethod
        Dim scored As Boolean

        Dim arrKeyWeights() As String = Nothing
        Dim arrKeys() As String = Nothing
        Dim arrKeyParts() As String = Nothing

        Dim arrDelimitedResponses() As String
        Dim arrDelimitedKeys() As String

        Dim arrTempSplit() As String

        ' --------- Convert the response into an array of fractions

        arrDelimitedResponses = strResponse.ToUpperInvariant().Split(",".ToCharArray())
        ' Responses and keys are upper-cased. Fractions are separated by ',' and written
        ' numerator&denominator, for example "1&2,3&4".
        Dim intUpperResponses As Integer = arrDelimitedResponses.GetUpperBound(0)

        ' --------- Convert the keys into an array of fractions

        arrKeys = Me.Key.ToUpperInvariant().Split(";".ToCharArray())
        intUpperKeys = arrKeys.GetUpperBound(0)

        If (ScoringMethod = ItemScoringMethod.WeightedKey OrElse ScoringMethod = ItemScoringMethod.WeightedAnswer) Then
            ' Changes the KeyWeight attribute which is always being encoded in ItemGenerator for all
            ' InputFraction question types to InputFractionKeyWeight.  This is the old method describe in the
            ' technical specifications before InputFraction handled as a special case in the compiler.

            arrKeyWeights = Me.KeyWeight.Split(";".ToCharArray())
            intRandomNumber = arrKeyWeights.GetUpperBound(0)
        End If

        ' We exit the loop if condition is matched.
        For i As Integer = 0 To intUpperKeys
            ' Each ';' alternative is compared in full, and only when it has the same number
            ' of fractions as the response.
            scored = False
            ' Check to make sure there is a key to get at.
            If arrKeys(i).Length <> 0 Then
                ' First compare the number of fractions in the responses to the number of fractions in the key.
                ' Divide these strings into individual fractions
                arrDelimitedKeys = arrKeys(i).ToUpperInvariant().Split(",".ToCharArray())

                ' Compare the number of fractions in the key and the response. If these match, start score checking

                If arrDelimitedKeys.GetUpperBound(0) = intUpperResponses Then

                    ' Assume the response is correct until we find a discrepancy
                    scored = True

                    ' Compare each fraction in the key to the matching fraction in the response
                    For j As Integer = 0 To intUpperResponses
                        ' Divide the fractions in the key into individual numbers: 1&2  3-4  {*:?&?}

                        ' Check for wildcard character in key. If present, the response must be evaluated slightly differently
                        ' This logic assumes that the wildcard will only be used in "denominator boxes"
                        If arrDelimitedKeys(j).IndexOf("*", StringComparison.Ordinal) <> -1 Then

                            ' A '*' in a key fraction accepts any equivalent fraction. Key
                            ' "*2&4" becomes 2&4 = 0.5, so responses "1&2" and "3&6" match.
                            Dim decKeyAnswer As Decimal = 0

                            ' Divide the fraction from the response into two numbers: 1&2  3-4  {*:?&?}
                            arrTempSplit = arrDelimitedResponses(j).Split("&"c)

                            ' If the user enters only the numerator, the denominator may be a zero. In both cases, return false
                            ' because the dividing by zero throws a System.DivideByZeroException.
                            ' Example: if the answer is 1/3 and the user enters only 1, the fraction is converted to 1/0 
                            If Utility.IsStringNumeric(arrTempSplit(0)) AndAlso
                               Utility.IsStringNumeric(arrTempSplit(1)) AndAlso
                               Convert.ToDecimal(arrTempSplit(1), CultureInfo.InvariantCulture) > 0 Then
                                ' A non-numeric or zero denominator leaves the response value
                                ' at 0, so such a response can match only a key whose value is
                                ' 0.
                                decKeyAnswer = Convert.ToDecimal(arrTempSplit(0), CultureInfo.InvariantCulture) / Convert.ToDecimal(arrTempSplit(1), CultureInfo.InvariantCulture)
                            End If

                            arrDelimitedKeys(j) = arrDelimitedKeys(j).Replace("*", "")
                            arrKeyParts = arrDelimitedKeys(j).Split("&"c)

                            ' No need to confirm that these are numerics in the expression below because the Key has been
                            ' checked on input in Item Tool and any '-' characters that are part of a range, not a '/', are a
                            ' part of the answer not in the key.

                            ' Divide the fraction from the key into two numbers: 1&2  3-4  {*:?&?}

                            If (Convert.ToDecimal(arrKeyParts(0), CultureInfo.InvariantCulture) / Convert.ToDecimal(arrKeyParts(1), CultureInfo.InvariantCulture)) <> decKeyAnswer Then
                                scored = False
                                Exit For
                            End If

                        Else
                            ' There is no wildcard, compare the fractions as in the original logic

                            arrTempSplit = arrDelimitedResponses(j).Split("&"c)
                            arrKeyParts = arrDelimitedKeys(j).Split("&"c)
                            Dim arrRangeSplit() As String

                            ' Both sides need at least a numerator and a denominator;
                            ' otherwise this alternative fails.
                            If (arrTempSplit.Length >= 2) AndAlso (arrKeyParts.Length >= 2) Then


                                ' The numerator is checked, then the denominator. Plain parts
                                ' compare as trimmed text, so "2" and "2.0" differ.
                                For k As Integer = 0 To 1
                                    ' Handle the cases like 1&{1-3}. If no range is specified, then compare normally.
                                    ' Check for dash to see if it is a range. (If not, use check from before)

                                    If (arrKeyParts(k).IndexOf("-", StringComparison.Ordinal) <> -1) Then
                                        arrRangeSplit = arrKeyParts(k).Split("-"c)
                                        ' A part containing '-' is an inclusive range: key
                                        ' "1&2-4" accepts "1&3" and rejects "1&5". A bound
                                        ' that is not numeric is not checked.
                                        If Utility.IsStringNumeric(arrTempSplit(k)) AndAlso
                                           ((Utility.IsStringNumeric(arrRangeSplit(0)) AndAlso Convert.ToDecimal(arrTempSplit(k), CultureInfo.InvariantCulture) < Convert.ToDecimal(arrRangeSplit(0), CultureInfo.InvariantCulture)) OrElse
                                            (Utility.IsStringNumeric(arrRangeSplit(1)) AndAlso Convert.ToDecimal(arrTempSplit(k), CultureInfo.InvariantCulture) > Convert.ToDecimal(arrRangeSplit(1), CultureInfo.InvariantCulture))) Then
                                            scored = False
                                            Exit For
                                        End If

                                    ElseIf Not arrTempSplit(k).Trim().Equals(arrKeyParts(k).Trim(), StringComparison.Ordinal) Then
                                        ' Compare the individual numbers - numerator then denominator. Use string compare and avoid changing the
                                        ' data type from decimal to int etc. 
                                        ' Note: atimon always returns valid fractions in the respose and end with either "&" or "&integer".

                                        ' Atimon won't launch from the Student Master
                                        ' Returned in the score to the Atimon when student master tool clicks the score button
                                        scored = False
                                        Exit For
                                    End If
                                Next

                            Else
                                scored = False
                            End If
                        End If
                    Next

                End If
                arrDelimitedKeys = Nothing
            End If
            ' If the answer has been found correct then no need to iterate other keys (and also scored value will be set to false in the other iterations)
            If scored Then
                Select Case ScoringMethod
                    Case ItemScoringMethod.Standard
                        decScore = 1
                        Exit For

                    Case ItemScoringMethod.WeightedKey
                        If i <= intRandomNumber Then
                            ' WeightedKey here uses the matching alternative's weight with no
                            ' ScoringModifier. An alternative without a weight entry scores 0.
                            decScore = Convert.ToDecimal(arrKeyWeights(i), CultureInfo.InvariantCulture)
                        End If
                        Exit For

                    Case ItemScoringMethod.WeightedAnswer
                        If i <= intRandomNumber Then
                            ' WeightedAnswer does not leave the loop, so every matching
                            ' alternative adds its weight, and no ScoringModifier is added.
                            ' Example: Key1 "1&2;*2&4", KeyWeight "1;2" and response "1&2"
                            ' score 3.
                            decScore = decScore + Convert.ToDecimal(arrKeyWeights(i), CultureInfo.InvariantCulture)
                        End If

                    Case Else
                        decScore = 1
                        Exit For
                End Select
            End If
        Next

        'Lets get rid of key list it is no longer needed
        arrKeys = Nothing
        'Lets get rid of keyweight array as its no longer needed
        arrKeyWeights = Nothing

        ' The remaining logic is the same as in the original logic

        ' Weight is a multiplier
        ' Score should be raw score*weight

        decScore = decScore * Me.Weight

        Return (CheckRange(decScore, Me.MinScore, Me.MaxScore))
    End Function

    ''' <summary>
    ''' Key1 holds two VBScript expressions split by '@'. The one after '@' decides whether the
    ''' answer is in range, and the one before decides whether it is correct; %Answer% is
    ''' replaced in both. Each must evaluate to a Boolean. Example: "%Answer% = 7@%Answer% &gt;=
    ''' 0" with answer "7" gives True.
    ''' </summary>
    Private Function IsMinMaxCorrect(answerText As String, keyText As String) As Boolean
        Dim objScriptEngine As ScriptEngine = Nothing
        Dim objScriptDefs As ScriptedScoringGlobal = New ScriptedScoringGlobal
        Dim arrTemp() As String
        Dim decAnswer As Decimal
        Dim strAnswerLiteral As String

        ' The answer is placed into the expressions as a numeric literal only.
        If Not Decimal.TryParse(answerText, NumberStyles.Float, CultureInfo.InvariantCulture, decAnswer) Then
            ' A non-numeric answer is wrong, and no script is run.
            Return False
        End If
        ' Only the parsed number, written with invariant culture, goes into the expressions: "
        ' 7.50 " becomes "7.50" and "1e3" becomes "1000".
        strAnswerLiteral = decAnswer.ToString(CultureInfo.InvariantCulture)

        Try
            ' Create the script engine
            objScriptEngine = New ScriptEngine("vbscript")

            ' Add a ScriptingScriptGlobal object
            objScriptEngine.SetGlobalItem("ScoringScriptGlobal", objScriptDefs)

            ' Generate answer and condition script
            arrTemp = keyText.Split("@"c)

            ' Check to see if the answer is in range.
            If arrTemp.Length >= 2 AndAlso DirectCast(objScriptEngine.Eval(arrTemp(1).Replace("%Answer%", strAnswerLiteral)), Boolean) Then
                ' An answer out of range, or a key with fewer than two parts, is scored wrong.
                Return DirectCast(objScriptEngine.Eval(arrTemp(0).Replace("%Answer%", strAnswerLiteral)), Boolean)
            Else
                Return False
            End If

        Catch ex As ScriptException
            Dim objMessage As StringBuilder

            objMessage = New StringBuilder
            objMessage.Append("IsMinMaxCorrect Script Error")
            objMessage.Append(NewLine)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Number: ")
            objMessage.Append(ex.Number)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Source: ")
            objMessage.Append(ex.Source)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Description: ")
            objMessage.Append(ex.Description)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Line: ")
            objMessage.Append(ex.Line)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Column: ")
            objMessage.Append(ex.Column)
            objMessage.Append(NewLine)
            objMessage.Append(TabChar)
            objMessage.Append("Text: ")
            objMessage.Append(ex.Text)
            objMessage.Append(NewLine)

            ' Script errors are rethrown with the engine's number, source, description, line,
            ' column and text. The engine is disposed in Finally on every path.
            Throw New Exception(objMessage.ToString(), ex)
        Catch ex As Exception
            ' One impossible to repeat event log entry - reason
            '                  altering navigator get into an inconsistent state
            '
            Throw
        Finally
            If objScriptEngine IsNot Nothing Then
                objScriptEngine.Dispose()
            End If
        End Try

    End Function

End Class
