' Builds parts of an adaptive test: an HTML onerror attribute for images, ability and information
' estimates over answered items, and result XML for the next adaptive group or leaf.
' SetExpectedScoreAndVariance and CalculateInformation walk items the same way. Each reads at most
' maxItems entries of alItems and converts difficulties from RIT when flagged. Each then takes
' either a Rasch partial-credit branch or a ProbabilityOfSuccess/GetInformation branch.
' AddAdaptive picks items from the test XML, writes each one through AddAdaptiveResultItemXml into
' one string fragment, and updates NumDel on the caller's group node as it goes. It appends that
' fragment to the result XML's Props element only once at least one item has been picked.
Imports System.Diagnostics
Imports System.Text
Imports System.Web
Imports System.Xml
Imports BRIDATOR.Data
Imports BRIDATOR.Utilities
Imports System.Text.RegularExpressions
Imports System.Xml.XPath
Imports VELTADOR.Storage
Partial Module Utility


    ''' <summary>
    ''' Returns an onerror attribute with a leading space whose handler passes the image element,
    ''' intImageCount and urid to VELTADORImageError; urid is encoded with
    ''' PublicUtility.JavascriptEncodeURIComponent and wrapped in decodeURIComponent, so the browser
    ''' hands over the decoded value. intImageCount is read here but never changed.
    ''' </summary>
    Public Function GetImageOnErrorAttribute(urid As String, ByRef intImageCount As Integer) As String
        Dim resp As New System.Text.StringBuilder
        resp.Append(" onerror=""return VELTADORImageError(this,")
        resp.Append(intImageCount)
        resp.Append(",decodeURIComponent('")
        resp.Append(PublicUtility.JavascriptEncodeURIComponent(urid))
        ' The closing sequence ends, in order, the single-quoted string literal, the
        ' decodeURIComponent call, the VELTADORImageError call, the statement and the
        ' double-quoted attribute value.
        resp.Append("'));""")
        Return resp.ToString()
    End Function
    ''' <summary>
    ''' Set the Expected score and variance. Return the ability estimation.
    ''' </summary>
    Private Function SetExpectedScoreAndVariance(alItems As ArrayList,
                                                 maxItems As Integer,
                                                 correctItems As Decimal,
                                                 ability As Decimal,
                                                 blnValuesAreRIT As Boolean,
                                                 ByRef pExp As Decimal,
                                                 ByRef pVar As Decimal,
                                                 selectionType As String,
                                                 perfectScoreAdjustment As Decimal,
                                                 minAbility As Decimal,
                                                 maxAbility As Decimal) As Decimal


        ' count caps the walk at maxItems entries; with maxItems 0 the loop exits before reading
        ' any item.
        Dim difficulty As Decimal
        Dim count As Integer = 0

        ' newAbility starts from the current estimate; the Rasch branch adds a step to it, while
        ' the other branch replaces it outright.
        Dim newAbility As Decimal = ability

        Dim adjust As Decimal = 0
        Dim scoreSum As Decimal = 0
        Dim maxScoreSum As Decimal = 0

        Dim prob As Decimal

        ' The perfect-score adjustment only applies with two or more items; with fewer, adjust
        ' stays 0 and the Rasch target score is not pulled in from 0 or the maximum.
        If maxItems >= 2 Then
            adjust = perfectScoreAdjustment
        End If

        ' pExp and pVar are ByRef outputs and are reset here, so totals from an earlier call never
        ' carry over.
        pExp = 0
        pVar = 0

        For Each item As AdaptiveItemData In alItems
            If count = maxItems Then
                Exit For
            End If
            count += 1

            difficulty = item.Difficulty
            If blnValuesAreRIT Then difficulty = RITToLogit(difficulty)

            If selectionType.Equals("Rasch", StringComparison.OrdinalIgnoreCase) Then
                'Rasch formula
                'Scores are between 0 and item.TotalSteps
                Dim summe As Decimal = 0

                'Nenner berechnen, denn dieser wird bei allen gleich sein in der Rasch-Formel.
                Dim nenner As Decimal = 1
                ' erwartung is this item's expected score, summed over score categories 1 to
                ' TotalSteps; category 0 adds nothing to it.
                Dim erwartung As Decimal = 0
                Dim totalSteps As Integer = item.TotalSteps

                ' Observed and maximum scores are summed only in the Rasch branch, where they form
                ' the target score for the update after the loop.
                scoreSum += item.Score
                maxScoreSum += item.MaxScore

                Dim varianz As Decimal

                'Die erste Teilformel in der Rasch-Formel lautet          "exp(Summe(j=0 bis s; Fähigkeit - Schwierigkeit - schritt(j))   "
                For index As Integer = 1 To totalSteps
                    ' After step k, summe holds the sum of ability - difficulty - Steps(j) for j =
                    ' 1..k, and nenner adds exp of each partial sum to the 1 that stands for score
                    ' 0. Example: one step, ability 0, difficulty 0, Steps(1) 0 gives nenner = 1 +
                    ' e^0 = 2.
                    summe += ability - difficulty - item.Steps(index)
                    nenner += CDec(Math.Exp(summe))
                Next
                summe = 0
                'Hier wird der Beitrag eines Items zum Erwartungswert aufsummiert.
                For index As Integer = 1 To totalSteps
                    summe += ability - difficulty - item.Steps(index)
                    ' The probability of scoring exactly index is exp(summe) / nenner; in the
                    ' example P(1) = 0.5, so erwartung = 0.5.
                    prob = CDec(Math.Exp(summe)) / nenner
                    erwartung += prob * index
                Next
                pExp += erwartung

                'Neben dem Erwartungswert muss auch noch die Varianz geschätzt werden.
                varianz = CDec((0 - erwartung) ^ 2) * 1 / nenner
                summe = 0
                For index As Integer = 1 To totalSteps
                    summe += ability - difficulty - item.Steps(index)
                    prob = CDec(Math.Exp(summe)) / nenner
                    varianz += CDec((index - erwartung) ^ 2) * prob
                Next
                pVar += varianz
            Else
                ' Non-Rasch items use the model named by selectionType with the item's
                ' discrimination and guessing values.
                prob = ProbabilityOfSuccess(difficulty, ability, selectionType,
                    item.Discrimination, item.GuessProbability)

                ' Adds this item's term: the absolute integer value of Correct minus prob, times
                ' 1.702, times Discrimination / (1 - GuessProbability), times (prob -
                ' GuessProbability) / prob.
                pExp = pExp + CDec((((Math.Abs(JScriptToInt32(item.Correct)) - prob) * 1.702D) * (item.Discrimination / (1.0 - item.GuessProbability)) * (prob - item.GuessProbability)) / prob)
                ' pVar gathers item information here, which becomes the divisor of the ability
                ' step.
                pVar += GetInformation(prob, item.Discrimination, item.GuessProbability)
            End If
        Next

        If selectionType.Equals("Rasch", StringComparison.OrdinalIgnoreCase) Then
            ' The Rasch step is (target - pExp) / pVar, where target is scoreSum clamped into
            ' [adjust, maxScoreSum - adjust]. Example: adjust 0.3 with a perfect 5 of 5 gives
            ' target 4.7, so a perfect score still gives a finite step; a zero score is lifted to
            ' 0.3.
            newAbility += CDec((Math.Max(CDbl(adjust), Math.Min(CDbl(scoreSum), CDbl(maxScoreSum) - CDbl(adjust))) - CDbl(pExp)) / CDbl(pVar))
        Else
            ' The non-Rasch step is the summed residual terms divided by the summed information.
            newAbility = ability + (pExp / pVar)
        End If

        Dim delta As Decimal
        delta = newAbility - ability
        ' Each call moves the estimate by at most 1: from ability 0, a computed 2.3 becomes 1 and
        ' -1.7 becomes -1.
        If Math.Abs(delta) > 1 Then
            newAbility = ability + Math.Sign(delta)
        End If

        ' The range clamp comes after the step limit and overrides it, so the result always lies
        ' in [minAbility, maxAbility].
        If newAbility > maxAbility Then
            newAbility = maxAbility
        ElseIf newAbility < minAbility Then
            newAbility = minAbility
        End If

        ' Only the pVar handed back to the caller is floored to 1.0; the step above has already
        ' used the unfloored value.
        If pVar < 0.0001D Then
            pVar = 1.0D
        End If

        Return newAbility

    End Function
    ''' <summary>
    ''' Sums test information at ability over the first maxItems items, using the same RIT
    ''' conversion and Rasch/other split as SetExpectedScoreAndVariance but with no score terms; the
    ''' result is never below 0.0001.
    ''' </summary>
    Private Function CalculateInformation(alItems As ArrayList,
                                          maxItems As Integer,
                                          correctItems As Decimal,
                                          ability As Decimal,
                                          blnValuesAreRIT As Boolean,
                                          selectionType As String) As Decimal

        Dim difficulty As Decimal
        Dim count As Integer = 0
        Dim prob As Decimal
        Dim pVar As Decimal = 0
        Dim pInf As Decimal = 0


        For Each item As AdaptiveItemData In alItems
            If count = maxItems Then
                Exit For
            End If
            count += 1

            difficulty = item.Difficulty
            If blnValuesAreRIT Then difficulty = RITToLogit(difficulty)

            If selectionType.Equals("Rasch", StringComparison.OrdinalIgnoreCase) Then
                'Rasch formula
                'Scores are between 0 and item.TotalSteps
                Dim summe As Decimal = 0

                'Nenner berechnen, denn dieser wird bei allen gleich sein in der Rasch-Formel.
                Dim nenner As Decimal = 1
                Dim totalSteps As Integer = item.TotalSteps

                'Die erste Teilformel in der Rasch-Formel lautet          "exp(Summe(j=0 bis s; Fähigkeit - Schwierigkeit - schritt(j))   "
                For index As Integer = 1 To totalSteps
                    summe += ability - difficulty - item.Steps(index)
                    nenner += CDec(Math.Exp(summe))
                Next
                summe = 0
                ' For Rasch items each score category from 1 to TotalSteps adds GetInformation of
                ' its own probability with a fixed discrimination and zero guessing; category 0 is
                ' not included.
                For index As Integer = 1 To totalSteps
                    summe += ability - difficulty - item.Steps(index)
                    prob = CDec(Math.Exp(summe)) / nenner
                    pVar += prob

                    pInf += GetInformation(prob, 0.5875440658049353701527614571D, 0D)
                Next
            Else
                prob = ProbabilityOfSuccess(difficulty, ability, selectionType,
                    item.Discrimination, item.GuessProbability)
                pInf += GetInformation(prob, item.Discrimination, item.GuessProbability)
            End If
        Next

        ' Tiny or zero totals are raised to 0.0001, so with no items read the function returns
        ' 0.0001.
        If pInf < 0.0001D Then
            pInf = 0.0001D
        End If

        Return pInf

    End Function

    ''' <summary>
    ''' Adds adaptive item xml fragment, based on an existing item node, to result xml
    ''' </summary>
    Private Sub AddAdaptiveResultItemXml(resultXmlFragment As StringBuilder, itemNavigator As XPath.XPathNavigator,
                                forcePretest As Boolean, sequence As Integer,
                                Optional adaptiveSectionId As String = Nothing,
                                Optional grade As Short? = Nothing,
                                Optional skillId As Long? = Nothing)

        ' isPretestItem records whether the source already had PT=1, so that forcePretest does not
        ' write PT a second time.
        Dim isPretestItem As Boolean = False
        resultXmlFragment.Append("<Item")
        ' Walks every attribute of the node, writing only the names handled below and dropping the
        ' rest; the navigator is left on an attribute afterwards, so each call needs its own
        ' navigator.
        If itemNavigator.MoveToFirstAttribute Then
            Do
                Select Case itemNavigator.Name
                    ' These attributes are copied with their name and raw value inside single
                    ' quotes.
                    Case "Key", "Parent", "TimeRemaining", "MaxTime", "Strand", "Dscrm", "Guess", "PR1", "PR2", "PR3", "PR4", "AP"

                        resultXmlFragment.Append(" ")
                        resultXmlFragment.Append(itemNavigator.Name)
                        resultXmlFragment.Append("='")
                        resultXmlFragment.Append(itemNavigator.Value)
                        resultXmlFragment.Append("'")

                    ' Difficulty is written under the shorter name Diff.
                    Case "Difficulty"
                        resultXmlFragment.Append(" Diff='")
                        resultXmlFragment.Append(itemNavigator.Value)
                        resultXmlFragment.Append("'")

                    ' Written only when non-zero, so an absent OT, Del or EFPT in the result reads
                    ' as 0.
                    Case "OT", "Del", "EFPT"
                        If itemNavigator.ValueAsInt <> 0 Then
                            resultXmlFragment.Append(" ")
                            resultXmlFragment.Append(itemNavigator.Name)
                            resultXmlFragment.Append("='")
                            resultXmlFragment.Append(itemNavigator.Value)
                            resultXmlFragment.Append("'")
                        End If

                    ' Only a value of exactly 1 is kept; any other PT value is dropped.
                    Case "PT"
                        If itemNavigator.ValueAsInt = 1 Then
                            resultXmlFragment.Append(" PT='1'")
                            isPretestItem = True
                        End If

                    ' SOR follows the same rule as PT: only 1 is written.
                    Case "SOR"
                        If itemNavigator.ValueAsInt = 1 Then
                            resultXmlFragment.Append(" SOR='1'")
                        End If

                    ' ItemType itself is never copied and only turns into flags: values starting
                    ' with Essay, or exactly AudioCapture or Comment, add US, with Essay or Audio
                    ' where it applies. Matching is ordinal and case-sensitive; any other type
                    ' adds nothing.
                    Case "ItemType"
                        If itemNavigator.Value.StartsWith("Essay", StringComparison.Ordinal) Then
                            resultXmlFragment.Append(" Essay='1' US='1'")
                        ElseIf itemNavigator.Value.Equals("AudioCapture", StringComparison.Ordinal) Then
                            resultXmlFragment.Append(" Audio='1' US='1'")
                        ElseIf itemNavigator.Value.Equals("Comment", StringComparison.Ordinal) Then
                            resultXmlFragment.Append(" US='1'")
                        End If

                    ' RawMaxScore becomes MXS only when it is not 1, so a missing MXS means 1; for
                    ' example 2 gives MXS='2'.
                    Case "RawMaxScore"
                        If itemNavigator.ValueAsDouble <> 1 Then
                            resultXmlFragment.Append(" MXS='")
                            resultXmlFragment.Append(itemNavigator.Value)
                            resultXmlFragment.Append("'")
                        End If
                End Select
            Loop While itemNavigator.MoveToNextAttribute
        End If

        If forcePretest AndAlso Not isPretestItem Then
            resultXmlFragment.Append(" PT='1'")
        End If
        ' The optional extras are added after the copied attributes, in this fixed order, and each
        ' only when supplied.
        If Not String.IsNullOrWhiteSpace(adaptiveSectionId) Then
            resultXmlFragment.Append(String.Format(" AdSecId='{0}'", adaptiveSectionId))
        End If
        If grade.HasValue Then
            resultXmlFragment.Append(String.Format(" Grade='{0}'", grade))
        End If
        If skillId.HasValue Then
            resultXmlFragment.Append(String.Format(" SkillID='{0}'", skillId))
        End If
        ' A sequence of 0 or less leaves out Seq; AddAdaptive passes 0 for leading pretests.
        If sequence > 0 Then
            resultXmlFragment.Append(" Seq='")
            resultXmlFragment.Append(sequence)
            resultXmlFragment.Append("'")
        End If
        ' Each item element is self-closing and has no children.
        resultXmlFragment.Append(" />")

    End Sub

    ''' <summary>
    ''' Add new nodes to result XML tree, starting from an adaptive group/set node
    ''' </summary>
    ''' <param name="storageObject"> Storage object to use </param>
    ''' <param name="testXml"> Test XML from which new nodes are copied </param>
    ''' <param name="resultXml"> Result XML where new nodes are being appended </param>
    ''' <param name="objGroup"> Adaptive group/set node from Result XML </param>
    ''' <param name="strKey"> Key value for the adaptive group/set </param>
    ''' <param name="isItemSet"> Indicates that the adapitve segment is based as a set of items rather than a group </param>
    ''' <param name="intNumDelivered"> Total number of items delivered so far (for correct computation of sequence) </param>
    ''' <param name="intMaxItems"> If field limit is fewer than number of items in test, go with field limit </param>
    ''' <returns> Object referencing the adaptive group in the adjusted results XML. Null if no items added. </returns>
    Public Function AddAdaptive(ByVal storageObject As IStorage,
                              ByVal testXml As XmlDocument, ByVal resultXml As XmlDocument,
                              ByVal objGroup As XmlElement, ByVal strKey As String, ByVal isItemSet As Boolean, ByVal intNumDelivered As Integer, ByVal intMaxItems As Integer,
                              blnForcePretest As Boolean, intOriginalPretestSelectedItems As Integer,
                              formId As Int64, adaptiveSectionID As String, language As String, scoring As Report) As XmlElement

        ' The group's nodes are added to testXml before anything else, because the objNewGroup
        ' lookup by strKey and the item queries below read testXml.
        Try

            'copy whole test tree first
            AddToDynamicTestXml(storageObject, testXml, VELTADORUtility.GetTestElement(objGroup, testXml, True), strKey,
                                Nothing, isItemSet, formId, adaptiveSectionID, language, blnForcePretest, scoring)

            'get object from test xml
            Dim objNewGroup As XmlElement = VELTADORUtility.GetTestElement(strKey, VELTADORUtility.GetAttributeValue(objGroup, "Key", ""), testXml)
            ' objNavTestRoot serves two roles: its attributes describe the group element in the
            ' Group case, and for a leaf it is itself the single item written.
            Dim objNavTestRoot As XPath.XPathNavigator = objNewGroup.CreateNavigator
            Dim objNewPropGroup As XmlElement = Nothing
            Dim objNewPropGroupDocFrag As XmlDocumentFragment = Nothing
            Dim resultXmlFragment As New StringBuilder
            Dim objPropNavigator As XPath.XPathNavigator = Nothing

            Dim objPretests As XmlNodeList = Nothing
            Dim objAllItems As XmlNodeList = Nothing
            Dim objPretestBackupList As XmlNodeList = Nothing

            Dim intItemsToAdd As Integer
            Dim intPretestSelected As Integer = 0

            Dim intCurrentItemToAdd = 0

            Dim neededKids As ArrayList
            Dim blnRandom As Boolean = False

            ' Only a node named Group gets pretest and item lists; any other node is treated as
            ' one adaptive leaf.
            If objNewGroup.Name.Equals("Group", StringComparison.Ordinal) Then

                'get the pretests.  these must come first
                objPretests = testXml.SelectNodes("Result/Props/Item[@Parent='" & strKey & "' and @OT=7]")

                ' Regular items are this key's children with OT 4 and Active missing or 1; the OT
                ' 7 children picked just above count as pretests.
                objAllItems = testXml.SelectNodes("Result/Props/Item[@Parent='" & strKey & "' and (not(@Active) or @Active=1) and @OT=4]")
                intItemsToAdd = objAllItems.Count

                'if forcing pretests, check if we have sufficient number and strip if appropriate
                If blnForcePretest AndAlso intItemsToAdd < intOriginalPretestSelectedItems Then
                    ' Only when forcing pretests with fewer active items than the original pretest
                    ' count, inactive OT 4 items are kept as a backup. Example: 2 active items, a
                    ' target of 5 and 4 inactive items means the 2 are used first, then the
                    ' backup, stopping once 5 are picked.
                    objPretestBackupList = testXml.SelectNodes("Result/Props/Item[@Parent='" & strKey & "' and @Active=0 and @OT=4]")
                    ' With no active items at all, the backup becomes the main list at once and is
                    ' cleared, so it cannot be switched to again later.
                    If intItemsToAdd = 0 Then
                        'switched to pretest items
                        objAllItems = objPretestBackupList
                        intItemsToAdd = objAllItems.Count
                        objPretestBackupList = Nothing
                    End If
                End If

                ' The group element is written self-closing, so its items follow it as siblings in
                ' the fragment, not as children.
                resultXmlFragment.Append("<")
                resultXmlFragment.Append(objNewGroup.Name)
                If objNavTestRoot.MoveToFirstAttribute Then
                    Do
                        Dim strAttName As String = objNavTestRoot.Name
                        If strAttName.Equals("Key", StringComparison.Ordinal) _
                            OrElse strAttName.Equals("Parent", StringComparison.Ordinal) _
                            OrElse strAttName.Equals("AP", StringComparison.Ordinal) Then
                            'single-entry fields to copy from node
                            resultXmlFragment.Append(" ")
                            resultXmlFragment.Append(objNavTestRoot.Name)
                            resultXmlFragment.Append("='")
                            resultXmlFragment.Append(objNavTestRoot.Value)
                            resultXmlFragment.Append("'")
                        ElseIf strAttName.Equals("OT", StringComparison.Ordinal) _
                               OrElse strAttName.Equals("GFD", StringComparison.Ordinal) Then
                            'ints that we don't need as 0
                            If objNavTestRoot.ValueAsInt <> 0 Then
                                resultXmlFragment.Append(" ")
                                resultXmlFragment.Append(objNavTestRoot.Name)
                                resultXmlFragment.Append("='")
                                resultXmlFragment.Append(objNavTestRoot.Value)
                                resultXmlFragment.Append("'")
                            End If
                        ElseIf strAttName.Equals("Selector", StringComparison.Ordinal) Then
                            ' Selector is never copied; the value Random only switches picking to
                            ' random draws.
                            If objNavTestRoot.Value.Equals("Random", StringComparison.Ordinal) Then
                                blnRandom = True
                            End If
                        End If
                    Loop While objNavTestRoot.MoveToNextAttribute
                End If
                resultXmlFragment.Append(" />")

                If blnRandom Then
                    ' neededKids holds the indexes 0..intItemsToAdd-1 not yet drawn; it is built
                    ' after any switch to the backup list, so its size matches objAllItems.
                    neededKids = New ArrayList()
                    For Each i As Integer In Enumerable.Range(0, intItemsToAdd) ' quick way to create an integer array list
                        neededKids.Add(i)
                    Next

                Else
                    intCurrentItemToAdd = 0
                End If
            Else
                ' A leaf gets one pass; objAllItems stays Nothing, so the loop writes
                ' objNavTestRoot itself.
                intItemsToAdd = 1 'adaptive leaf object
            End If

            ' Pretests come first, with sequence 0 and no forced PT, and they do not count toward
            ' NumDel or the selection counter.
            If objPretests IsNot Nothing AndAlso objPretests.Count > 0 Then
                'pretests must show before items
                For Each objPretestItem As Xml.XmlElement In objPretests
                    objPropNavigator = objPretestItem.CreateNavigator()
                    AddAdaptiveResultItemXml(resultXmlFragment, objPropNavigator, False, 0)
                Next
            End If

            ' The loop stops when the list runs out, when a positive intMaxItems is reached, or,
            ' when forcing pretests, once intOriginalPretestSelectedItems have been picked.
            ' Example: 3 delivered, a limit of 5 and 4 items available give two items, with Seq 4
            ' and 5.
            Do While intItemsToAdd > 0 AndAlso
                (intMaxItems <= 0 OrElse intNumDelivered < intMaxItems) AndAlso
                (Not blnForcePretest OrElse intPretestSelected < intOriginalPretestSelectedItems)
                ' intPretestSelected counts every item picked here, not only pretests, and it
                ' decides below whether anything is written at all.
                intNumDelivered += 1
                intPretestSelected += 1
                ' NumDel on the result group is updated with each pick, so it always matches the
                ' last Seq written.
                VELTADORUtility.SetAttributeValue(objGroup, "NumDel", intNumDelivered.ToString())
                If objAllItems IsNot Nothing Then
                    If blnRandom Then
                        ' The upper bound of Next is exclusive, and intItemsToAdd shrinks in step
                        ' with neededKids, so rndPos always indexes neededKids; removing each
                        ' drawn index stops any item being drawn twice.
                        Dim rndPos As Integer = VELTADORUtility.rndGen.Next(0, intItemsToAdd)
                        intCurrentItemToAdd = CInt(neededKids(rndPos))
                        neededKids.RemoveAt(rndPos)
                        objPropNavigator = DirectCast(objAllItems.Item(intCurrentItemToAdd), Xml.XmlElement).CreateNavigator
                    Else
                        ' In sequential order items are taken in document order, starting from
                        ' index 0.
                        objPropNavigator = DirectCast(objAllItems.Item(intCurrentItemToAdd), Xml.XmlElement).CreateNavigator
                        intCurrentItemToAdd += 1
                    End If
                Else
                    objPropNavigator = objNavTestRoot
                End If
                AddAdaptiveResultItemXml(resultXmlFragment, objPropNavigator, blnForcePretest, intNumDelivered)
                intItemsToAdd -= 1
                If intItemsToAdd = 0 Then 'finished this set, check if want another set
                    ' When the current list runs out while forcing pretests and the target is not
                    ' yet met, the backup list is taken once; setting it to Nothing blocks a
                    ' second switch.
                    If blnForcePretest AndAlso intPretestSelected < intOriginalPretestSelectedItems AndAlso objPretestBackupList IsNot Nothing Then
                        objAllItems = objPretestBackupList
                        intItemsToAdd = objAllItems.Count
                        objPretestBackupList = Nothing
                        intCurrentItemToAdd = 0
                        If blnRandom Then neededKids = New ArrayList(Enumerable.Range(0, intItemsToAdd).ToArray())
                    End If
                End If
            Loop

            ' If nothing was picked, the whole fragment, including the group element and any
            ' pretests, is discarded and Nothing is returned.
            If intPretestSelected > 0 Then
                Dim propsElement As XmlElement = DirectCast(resultXml.DocumentElement.SelectSingleNode("Props"), XmlElement)
                objNewPropGroupDocFrag = resultXml.CreateDocumentFragment
                ' The fragment text is parsed as XML for the result document, then appended to the
                ' Props element under its root.
                objNewPropGroupDocFrag.InnerXml = resultXmlFragment.ToString
                propsElement.AppendChild(objNewPropGroupDocFrag)
                ' Returns the first Props child whose Key equals strKey.
                objNewPropGroup = DirectCast(propsElement.SelectSingleNode("*[@Key='" & strKey & "']"), XmlElement)
            End If

            Return objNewPropGroup

        Catch ex As Exception
            ' Any failure in the steps above is logged as a warning, then rethrown wrapped with
            ' the message AddAdaptive and the original exception as its inner exception.
            LogException("AddAdaptive", ex, EventLogEntryType.Warning, 1001, ".")

            Throw New Exception("AddAdaptive", ex)
        End Try

    End Function
End Module
