' Builds the Item XML for the adaptive items of a test group and provides related test-XML
' helpers. BuildGroupItems walks the rows of the adaptive data set's Tables(1) and calls
' BuildAdaptiveItemXml for each row. It then adds properties from the row and RP names from
' Tables(3), and appends the Item to the group element. BuildAdaptiveItemXml reuses a row's stored
' ItemXML when its version matches the storage's resource version. Otherwise it rebuilds the Item
' from the storage's item document and adds a record to a shared "<Items />" document, which
' BuildGroupItems sends to storage once, after its loop. The remaining helpers append report XML
' to a named report group, transform a test document through the storage's XSL into a cached copy,
' and percent-escape score-table text.
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security
Imports ITS.Extensions
Imports System.Runtime.CompilerServices
Imports VELTADOR.Storage

Partial Friend Module Utility
    ''' <summary>
    ''' Indicates an Item node should be inserted
    ''' </summary>
    ''' <param name="objTestXml">The target XML object that will contain the item node.</param>
    ''' <param name="itemName">The name of the item.</param>
    ''' <param name="urid">The urid (string) of the item.</param>
    ''' <param name="adaptiveItemId">The AdaptiveItemID (Long) of the item.</param>
    ''' <param name="adaptiveData">An adaptive data set containing enough information about the item to generate the appropriate Item XML.</param>
    ''' <param name="storageObject">The IStorage object</param>
    ''' <returns>An XmlDocumentFragment containing the Item node</returns>
    ''' <remarks>This method will return a populated XmlDocumentFragment.  Otherwise, it 
    ''' may return null to indicate there was a problem creating the Item node.</remarks>
    Private Function BuildAdaptiveItemXml(ByVal objTestXml As XmlDocument, ByVal itemName As String, ByVal urid As String, _
                                          ByVal adaptiveItemId As Long, ByVal adaptiveData As DataSet, ByVal storageObject As IStorage, _
                                          ByVal LanguageCode As String, ByVal xmlItemUpdate As XmlDocument) As XmlDocumentFragment
        ' resourceID starts empty so that, when no database row supplies one, the fallbacks to the
        ' item document's ResourceID and PublishingKey attributes run further down.
        Dim resourceID As String = String.Empty
        ' Stays 0 when the row's Version is null, so in that case stored XML is reused only if the
        ' storage also reports version 0.
        Dim existingVersion As Integer = 0
        Dim xmlItemDocFrag As XmlDocumentFragment = Nothing
        ' Read before anything else because it both decides whether stored ItemXML can be reused
        ' and becomes the Version written into the update record.
        Dim resourceVersion As Integer = storageObject.GetResourceVersion(urid, LanguageCode)
        '
        ' For existing adaptive items, try to grab the item's current version
        ' from the database.
        If adaptiveItemId <> 0 Then
            ' Filters Tables(1) to this item's rows; the filter is built by concatenating the
            ' numeric id, so id 42 gives the expression "AdaptiveItemID=42".
            Dim dv As New DataView(adaptiveData.Tables(1), "AdaptiveItemID=" & adaptiveItemId.ToString(), "", DataViewRowState.CurrentRows)
            ' Only an exact single match is used; zero or duplicate rows leave resourceID empty
            ' and the item is rebuilt from storage.
            If dv.Count = 1 Then
                resourceID = Convert.ToString(dv(0).Row("ResourceID"))
                If Not dv(0).Row.IsNull("Version") Then
                    existingVersion = Convert.ToInt32(dv(0).Row("Version"))
                End If
                ' Stored XML is reused only when the stored version equals the current one and
                ' ItemXML is not null; e.g. stored 3 against storage 4 falls through to a rebuild,
                ' while a reused item skips the whole rebuild block and adds no update record.
                If existingVersion = resourceVersion AndAlso Not dv(0).Row.IsNull("ItemXML") Then
                    xmlItemDocFrag = objTestXml.CreateDocumentFragment()
                    ' Setting InnerXml parses the stored text in the context of objTestXml, so the
                    ' resulting nodes belong to the test document and can be appended to it.
                    xmlItemDocFrag.InnerXml = Convert.ToString(dv(0).Row("ItemXML"))
                End If
            End If
        End If
        '
        ' We were unable to grab the item XML from the database.
        If xmlItemDocFrag Is Nothing Then
            ' The fragment is created even if GetItem returns Nothing, so that case yields an
            ' empty fragment, which BuildGroupItems skips because it holds no Item.
            xmlItemDocFrag = objTestXml.CreateDocumentFragment()
            Dim xmlItemDoc As XmlDocument = storageObject.GetItem(urid, LanguageCode)
            If xmlItemDoc IsNot Nothing Then
                ' Elements are created from objTestXml rather than from the item document so the
                ' finished Item can be appended to the test document.
                Dim xmlItemElem As XmlElement = objTestXml.CreateElement("Item")
                Dim xmlPropertiesElem As XmlElement = objTestXml.CreateElement("Properties")
                xmlItemElem.AppendChild(xmlPropertiesElem)
                '
                'Initialize the Resource ID to the ResourceID attribute in case there 
                'is no ResourceID element.
                If String.IsNullOrEmpty(resourceID) Then
                    ' Resource id fallback order is: the database row's ResourceID, then the
                    ' ResourceID attribute, then the PublishingKey attribute; if all are empty,
                    ' Key is written empty.
                    resourceID = VELTADORUtility.GetAttributeValue(xmlItemDoc.DocumentElement, "ResourceID", "")
                End If
                If String.IsNullOrEmpty(resourceID) Then
                    resourceID = VELTADORUtility.GetAttributeValue(xmlItemDoc.DocumentElement, "PublishingKey", "")
                End If
                VELTADORUtility.SetAttributeValue(xmlItemElem, "Name", itemName)
                VELTADORUtility.SetAttributeValue(xmlItemElem, "Key", resourceID)

                'Set all of the properties
                For Each xmlItemAttribute As XmlAttribute In xmlItemDoc.DocumentElement.Attributes
                    Dim name As String = xmlItemAttribute.Name
                    Dim value As String = xmlItemAttribute.InnerText
                    ' Copies each root attribute into Properties as an element, except names
                    ' starting with Key or Enable (case-sensitive) and the listed names
                    ' (case-insensitive); the Key prefix also excludes KeyN and KeyWeightN, which
                    ' the loop below handles.
                    If Not name.StartsWith("Key", StringComparison.Ordinal) AndAlso _
                                            Not name.StartsWith("Enable", StringComparison.Ordinal) AndAlso _
                                            String.Compare(name, "SystemID", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                            String.Compare(name, "ResourceID", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                            String.Compare(name, "PublishingKey", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                            String.Compare(name, "ElementDisplayProgID", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                            String.Compare(name, "ScorerProgID", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                            String.Compare(name, "PreviewTestMaster", StringComparison.OrdinalIgnoreCase) <> 0 Then
                        ' Primary is normalised: "True" in any casing becomes "1" and any other
                        ' value becomes "0", so "true" gives "1" and "Yes" gives "0".
                        If Not name.Equals("Primary") Then
                            VELTADORUtility.SetElementValue(xmlPropertiesElem, name, value)
                        Else
                            If (value.Equals("True", StringComparison.OrdinalIgnoreCase)) Then
                                VELTADORUtility.SetElementValue(xmlPropertiesElem, name, "1")
                            Else
                                VELTADORUtility.SetElementValue(xmlPropertiesElem, name, "0")
                            End If
                        End If
                    End If
                Next
                ' Set keys
                Dim keys As New StringBuilder
                Dim keyWeights As New StringBuilder
                ' Key attributes are numbered from 1 and read until the first missing number, so
                ' with Key1 and Key3 present only Key1 is read.
                Dim i As Integer = 1
                Dim attribute As XmlAttribute = xmlItemDoc.DocumentElement.GetAttributeNode("Key" & i.ToString())
                While (Not attribute Is Nothing)
                    ' A separator goes before every value after the first, giving "A;B;C" for Key1
                    ' to Key3.
                    If keys.Length > 0 Then
                        keys.Append(";")
                    End If
                    keys.Append(attribute.InnerText)
                    ' A KeyWeightN is optional for each key and is skipped when absent; with Key1,
                    ' Key2 and only KeyWeight2, the weights string holds just the second weight.
                    Dim keyWeightAttribute As XmlAttribute = xmlItemDoc.DocumentElement.GetAttributeNode("KeyWeight" & i.ToString())
                    If Not keyWeightAttribute Is Nothing Then
                        If keyWeights.Length > 0 Then
                            keyWeights.Append(";")
                        End If
                        keyWeights.Append(keyWeightAttribute.InnerText)
                    End If
                    i += 1
                    attribute = xmlItemDoc.DocumentElement.GetAttributeNode("Key" & i.ToString())
                End While
                If keys.Length > 0 Then
                    ' All keys are stored in a single Key1 property as a semicolon-joined list
                    ' rather than as one property per key.
                    VELTADORUtility.SetElementValue(xmlPropertiesElem, "Key1", keys.ToString())
                End If
                If keyWeights.Length > 0 Then
                    VELTADORUtility.SetElementValue(xmlPropertiesElem, "KeyWeight1", keyWeights.ToString())
                End If
                VELTADORUtility.SetElementValue(xmlPropertiesElem, "Name", itemName)
                'Set the Object Type based on adaptive or generated item
                If adaptiveItemId <> 0 Then
                    ' ObjectType is 4 for a non-zero AdaptiveItemID and 7 when the id is 0.
                    VELTADORUtility.SetElementValue(xmlPropertiesElem, "ObjectType", "4")
                Else
                    VELTADORUtility.SetElementValue(xmlPropertiesElem, "ObjectType", "7")
                End If
                VELTADORUtility.SetElementValue(xmlPropertiesElem, "URID", urid)
                ' The Item joins the fragment only after all its properties are set.
                xmlItemDocFrag.AppendChild(xmlItemElem)
                '
                ' Update the ResourceSite value if we have a valid
                ' adaptive data object.
                If Not adaptiveData Is Nothing Then
                    ' Only positive ids are matched here; a negative id still gets ObjectType 4
                    ' above, but no Tables(3) rows are touched.
                    If adaptiveItemId > 0 Then
                        Dim contentReference As New DataView(adaptiveData.Tables(3), "AdaptiveItemID=" & adaptiveItemId.ToString(), "", DataViewRowState.CurrentRows)
                        If (Not contentReference Is Nothing) AndAlso (contentReference.Count > 0) Then
                            For Each resourceLocation As DataRowView In contentReference
                                If resourceLocation.Row.IsNull("Key") Then
                                    ' Back-fills a null Key on each matching content-reference row
                                    ' with the resource id as Int64; this changes the caller's
                                    ' data set in memory, and Convert.ToInt64 throws if resourceID
                                    ' is empty or not numeric.
                                    resourceLocation.Row("Key") = Convert.ToInt64(resourceID)
                                End If
                            Next
                        End If
                    End If
                End If
                '
                ' Add an element for the observed item
                If adaptiveItemId <> 0 Then
                    ' Created by xmlItemUpdate itself because it is appended to that document, not
                    ' to the test document.
                    Dim observedRID As XmlElement = xmlItemUpdate.CreateElement("Item")
                    VELTADORUtility.SetAttributeValue(observedRID, "AdaptiveItemID", Convert.ToString(adaptiveItemId))
                    VELTADORUtility.SetAttributeValue(observedRID, "ResourceID", resourceID)
                    VELTADORUtility.SetAttributeValue(observedRID, "Version", resourceVersion.ToString())
                    ' Records the rebuilt XML with the ResourceID and Version it was built from,
                    ' in the same fields that the reuse check reads from Tables(1).
                    VELTADORUtility.SetElementValue(observedRID, "ItemXML", xmlItemDocFrag.InnerXml)
                    xmlItemUpdate.DocumentElement.AppendChild(observedRID)
                End If
            End If
        End If
        ' Returns an empty fragment when storage has no item document.
        Return xmlItemDocFrag
    End Function

    ''' <summary>
    ''' Indicates an Item node should be inserted
    ''' </summary>
    ''' <param name="objTestXml">The target XML object that will contain the item node.</param>
    ''' <param name="itemName">The name of the item.</param>
    ''' <param name="urid">The urid (string) of the item.</param>
    ''' <param name="adaptiveItemId">The AdaptiveItemID (Long) of the item.</param>
    ''' <param name="adaptiveData">An adaptive data set containing enough information about the item to generate the appropriate Item XML.</param>
    ''' <param name="objStorage">The IStorage object</param>
    ''' <returns>An XmlDocumentFragment containing the Item node</returns>
    ''' <remarks>This method will return a populated XmlDocumentFragment.  Otherwise, it 
    ''' may return null to indicate there was a problem creating the Item node.</remarks>
    Private Function OldBuildAdaptiveItemXml(ByVal objTestXml As XmlDocument, ByVal itemName As String, ByVal urid As String, _
                                          ByVal adaptiveItemId As Long, ByVal adaptiveData As DataSet, ByVal objStorage As IStorage, _
                                          ByVal LanguageCode As String) As XmlDocumentFragment
        ' Always rebuilds from storage, with no version check and no update record, unlike
        ' BuildAdaptiveItemXml.
        Dim xmlItemDocFrag As XmlDocumentFragment = objTestXml.CreateDocumentFragment()
        Dim xmlItemDoc As XmlDocument = objStorage.GetItem(urid, LanguageCode)
        If Not xmlItemDoc Is Nothing Then
            Dim xmlItemElem As XmlElement = objTestXml.CreateElement("Item")
            Dim xmlPropertiesElem As XmlElement = objTestXml.CreateElement("Properties")
            xmlItemElem.AppendChild(xmlPropertiesElem)
            'Initialize the Resource ID to the ResourceID attribute in case there 
            'is no ResourceID element.
            Dim resourceID As String = String.Empty
            ' For an adaptive item, takes the resource id from the single matching Tables(1) row;
            ' zero or duplicate matches leave it empty.
            If Not adaptiveItemId = 0 Then
                Dim dv As New DataView(adaptiveData.Tables(1), "AdaptiveItemID=" & adaptiveItemId.ToString(), "", DataViewRowState.CurrentRows)
                If dv.Count = 1 Then
                    resourceID = Convert.ToString(dv(0).Row("ResourceID"))
                End If
            End If
            If String.IsNullOrEmpty(resourceID) Then
                VELTADORUtility.GetAttributeValue(xmlItemDoc.DocumentElement, "PublishingKey", "")
            End If
            If String.IsNullOrEmpty(resourceID) Then
                ' Falls back to the item document's ResourceID attribute when the row gave no id.
                resourceID = VELTADORUtility.GetAttributeValue(xmlItemDoc.DocumentElement, "ResourceID", "")
            End If
            VELTADORUtility.SetAttributeValue(xmlItemElem, "Name", itemName)
            VELTADORUtility.SetAttributeValue(xmlItemElem, "Key", resourceID)
            'Set all of the properties
            For Each xmlItemAttribute As XmlAttribute In xmlItemDoc.DocumentElement.Attributes
                Dim name As String = xmlItemAttribute.Name
                Dim value As String = xmlItemAttribute.InnerText
                ' Applies the same attribute exclusions as BuildAdaptiveItemXml.
                If Not name.StartsWith("Key", StringComparison.Ordinal) AndAlso _
                                        Not name.StartsWith("Enable", StringComparison.Ordinal) AndAlso _
                                        String.Compare(name, "SystemID", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                        String.Compare(name, "ResourceID", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                        String.Compare(name, "PublishingKey", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                        String.Compare(name, "ElementDisplayProgID", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                        String.Compare(name, "ScorerProgID", StringComparison.OrdinalIgnoreCase) <> 0 AndAlso _
                                        String.Compare(name, "PreviewTestMaster", StringComparison.OrdinalIgnoreCase) <> 0 Then
                    ' Unlike BuildAdaptiveItemXml, Primary is copied verbatim here instead of
                    ' being turned into "1" or "0".
                    VELTADORUtility.SetElementValue(xmlPropertiesElem, name, value)
                End If
            Next
            ' Set keys
            Dim keys As New StringBuilder
            Dim keyWeights As New StringBuilder
            Dim i As Integer = 1
            ' Reads consecutive KeyN and KeyWeightN attributes into semicolon-joined lists,
            ' stopping at the first missing KeyN.
            Dim attribute As XmlAttribute = xmlItemDoc.DocumentElement.GetAttributeNode("Key" & i.ToString())
            While (Not attribute Is Nothing)
                If keys.Length > 0 Then
                    keys.Append(";")
                End If
                keys.Append(attribute.InnerText)
                Dim keyWeightAttribute As XmlAttribute = xmlItemDoc.DocumentElement.GetAttributeNode("KeyWeight" & i.ToString())
                If Not keyWeightAttribute Is Nothing Then
                    If keyWeights.Length > 0 Then
                        keyWeights.Append(";")
                    End If
                    keyWeights.Append(keyWeightAttribute.InnerText)
                End If
                i += 1
                attribute = xmlItemDoc.DocumentElement.GetAttributeNode("Key" & i.ToString())
            End While
            If keys.Length > 0 Then
                VELTADORUtility.SetElementValue(xmlPropertiesElem, "Key1", keys.ToString())
            End If
            If keyWeights.Length > 0 Then
                VELTADORUtility.SetElementValue(xmlPropertiesElem, "KeyWeight1", keyWeights.ToString())
            End If
            VELTADORUtility.SetElementValue(xmlPropertiesElem, "Name", itemName)
            'Set the Object Type based on adaptive or generated item
            If adaptiveItemId <> 0 Then
                ' ObjectType is 4 for adaptive items and 7 when the id is 0, as in
                ' BuildAdaptiveItemXml.
                VELTADORUtility.SetElementValue(xmlPropertiesElem, "ObjectType", "4")
            Else
                VELTADORUtility.SetElementValue(xmlPropertiesElem, "ObjectType", "7")
            End If
            VELTADORUtility.SetElementValue(xmlPropertiesElem, "URID", urid)
            xmlItemDocFrag.AppendChild(xmlItemElem)
            '
            ' Update the ResourceSite value if we have a valid
            ' adaptive data object.
            If Not adaptiveData Is Nothing Then
                If adaptiveItemId > 0 Then
                    Dim contentReference As New DataView(adaptiveData.Tables(3), "AdaptiveItemID=" & adaptiveItemId.ToString(), "", DataViewRowState.CurrentRows)
                    If (Not contentReference Is Nothing) AndAlso (contentReference.Count > 0) Then
                        For Each resourceLocation As DataRowView In contentReference
                            If resourceLocation.Row.IsNull("Key") Then
                                ' Back-fills null Key values on matching Tables(3) rows; this
                                ' throws if resourceID is empty or not numeric.
                                resourceLocation.Row("Key") = Convert.ToInt64(resourceID)
                            End If
                        Next
                    End If
                End If
            End If
        End If
        ' Returns an empty fragment when storage has no item document.
        Return xmlItemDocFrag
    End Function

    ''' <summary>
    ''' Appends one Item to xmlGroup for each Tables(1) row, in row order, setting row-level
    ''' properties after the base Item is built; items rebuilt from storage are batched and sent in
    ''' one UpdateAdaptiveItems call at the end.
    ''' </summary>
    Private Sub BuildGroupItems(ByVal adaptiveData As DataSet, ByVal testXml As XmlDocument, ByVal storageObject As IStorage, _
                                    ByVal languageCode As String, ByVal xmlGroup As XmlElement, ByVal isPretest As Boolean, _
                                    ByVal allowBack As Boolean, ByVal cacheKeys As List(Of String))
        Dim initSeq As Integer = 0
        ' Shared by every BuildAdaptiveItemXml call in this loop; each rebuilt item adds an Item
        ' child under the Items root.
        Dim xmlItemUpdateDoc As XmlDocument = New XmlDocument()
        xmlItemUpdateDoc.LoadXml("<Items />")
        For Each adaptiveItem As DataRow In adaptiveData.Tables(1).Rows
            Try
                Dim xmlItemDocFrag As XmlDocumentFragment = Nothing
                ' Counts every row, including rows later skipped for lack of an Item, so InitSeq
                ' can have gaps; if the second row builds nothing, the third item gets InitSeq 3.
                initSeq += 1
                Dim itemName As String = Convert.ToString(adaptiveItem("Name"))
                Dim urid As String = Convert.ToString(adaptiveItem("URID"))
                Dim adaptiveItemId As Long = Convert.ToInt64(adaptiveItem("AdaptiveItemID"))

                If Not cacheKeys Is Nothing Then
                    ' The cache key is collected before the item is built, so a location is
                    ' recorded even for a row that is later skipped.
                    Dim cachKey As String = storageObject.GetResourceLocationFromURID(urid)
                    cacheKeys.Add(cachKey)
                End If

                xmlItemDocFrag = BuildAdaptiveItemXml(testXml, itemName, urid, adaptiveItemId, adaptiveData, storageObject, _
                                                      languageCode, xmlItemUpdateDoc)
                ' Looks for a direct Item child of the fragment; an empty fragment yields Nothing
                ' and the row is skipped.
                Dim xmlItemElem As XmlElement = DirectCast(xmlItemDocFrag.SelectSingleNode("Item"), XmlElement)
                If xmlItemElem Is Nothing Then
                    Continue For
                End If
                VELTADORUtility.SetPropertyValue(xmlItemElem, "AdaptiveItemID", Convert.ToString(adaptiveItem("AdaptiveItemID")))
                VELTADORUtility.SetPropertyValue(xmlItemElem, "InitSeq", initSeq.ToString())
                If Not adaptiveItem.IsNull("AdaptiveStrandID") Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "Strand", Convert.ToString(adaptiveItem("AdaptiveStrandID")))
                End If
                ' Exposure is written only when ExposureNum is present and positive.
                If Not adaptiveItem.IsNull("ExposureNum") AndAlso Convert.ToInt16(adaptiveItem("ExposureNum")) > 0 Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "Exposure", Convert.ToString(adaptiveItem("ExposureNum")))
                End If
                VELTADORUtility.SetPropertyValue(xmlItemElem, "Difficulty", Convert.ToString(adaptiveItem("Difficulty")))
                ' The boolean Active column becomes the text "1" or "0".
                VELTADORUtility.SetPropertyValue(xmlItemElem, "Active", (Math.Abs(Convert.ToInt16(Convert.ToBoolean(adaptiveItem("Active"))))).ToString())
                ' Discrimination is written only when present and different from the fixed decimal
                ' constant compared here.
                If Not adaptiveItem.IsNull("Discrimination") AndAlso Convert.ToDecimal(adaptiveItem("Discrimination")) <> 0.5875440658049353701527614571D Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "Discrimination", Convert.ToString(adaptiveItem("Discrimination")))
                End If
                If Not adaptiveItem.IsNull("GuessProbability") Then
                    Dim guessProbability As Decimal = Convert.ToDecimal(adaptiveItem("GuessProbability"))
                    ' Accepted only within 0 to 1 inclusive; values such as 1.2 or -0.1 are left
                    ' out.
                    If guessProbability >= 0 AndAlso guessProbability <= 1 Then
                        VELTADORUtility.SetPropertyValue(xmlItemElem, "GuessProbability", Convert.ToString(adaptiveItem("GuessProbability")))
                    End If
                End If
                ' This and the next three probability properties are written only when present and
                ' strictly positive; null or zero leaves them out.
                If Not adaptiveItem.IsNull("ProbabilityBelowAverage") AndAlso Convert.ToDecimal(adaptiveItem("ProbabilityBelowAverage")) > 0 Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "ProbabilityBelowAverage", Convert.ToString(adaptiveItem("ProbabilityBelowAverage")))
                End If
                If Not adaptiveItem.IsNull("ProbabilityAverage") AndAlso Convert.ToDecimal(adaptiveItem("ProbabilityAverage")) > 0 Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "ProbabilityAverage", Convert.ToString(adaptiveItem("ProbabilityAverage")))
                End If
                If Not adaptiveItem.IsNull("ProbabilityAboveAverage") AndAlso Convert.ToDecimal(adaptiveItem("ProbabilityAboveAverage")) > 0 Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "ProbabilityAboveAverage", Convert.ToString(adaptiveItem("ProbabilityAboveAverage")))
                End If
                If Not adaptiveItem.IsNull("ProbabilityExcellent") AndAlso Convert.ToDecimal(adaptiveItem("ProbabilityExcellent")) > 0 Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "ProbabilityExcellent", Convert.ToString(adaptiveItem("ProbabilityExcellent")))
                End If
                ' A pretest group marks every item as Pretest 1, ignoring the row's own Pretest
                ' column.
                If isPretest Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "Pretest", "1")
                Else
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "Pretest", (Math.Abs(Convert.ToInt16(Convert.ToBoolean(adaptiveItem("Pretest"))))).ToString())
                End If
                ' Only set the to False here.  The default (if the property is missing) will be True.
                If Not allowBack Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "AllowPrevious", "0")
                End If
                ' Scored rows get ScorerProgID "1"; BuildAdaptiveItemXml excludes the item
                ' document's ScorerProgID attribute, so for rebuilt items this is where the
                ' property comes from.
                If Convert.ToBoolean(adaptiveItem("Scored")) Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "ScorerProgID", "1")
                End If
                ' SkillID is written only when present and positive.
                If Not adaptiveItem.IsNull("SkillID") AndAlso Convert.ToInt64(adaptiveItem("SkillID")) > 0 Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "SkillID", Convert.ToString(adaptiveItem("SkillID")))
                End If
                If Not adaptiveItem.IsNull("HeavyUsage") AndAlso Convert.ToBoolean(adaptiveItem("HeavyUsage")) Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "HeavyUsage", "1")
                End If
                ' InvalidSelectionOptions is written only when present and positive.
                If Not adaptiveItem.IsNull("InvalidSelectionOptions") AndAlso Convert.ToDecimal(adaptiveItem("InvalidSelectionOptions")) > 0 Then
                    VELTADORUtility.SetPropertyValue(xmlItemElem, "InvalidSelectionOptions", Convert.ToString(adaptiveItem("InvalidSelectionOptions")))
                End If
                ' Uses the same Tables(3) filter that BuildAdaptiveItemXml used to back-fill Key;
                ' here each matching row's Name becomes an RP element.
                Dim dv As New DataView(adaptiveData.Tables(3), "AdaptiveItemID=" & Convert.ToString(adaptiveItem("AdaptiveItemID")), _
                                          "", DataViewRowState.CurrentRows)
                If Not dv Is Nothing AndAlso dv.Count > 0 Then
                    ' The RP elements are appended inside the Item's Properties element.
                    Dim rpElem As XmlElement = DirectCast(xmlItemElem.SelectSingleNode("Properties"), XmlElement)
                    For Each row As DataRowView In dv
                        Dim name As String = Convert.ToString(row("Name"))
                        Dim xmlReference As XmlElement = testXml.CreateElement("RP")
                        xmlReference.InnerText = name
                        rpElem.AppendChild(xmlReference)
                    Next
                End If

                ' Appending the fragment moves its Item into xmlGroup and leaves the fragment
                ' empty.
                xmlGroup.AppendChild(xmlItemDocFrag)
            Catch ex As Exception
                ' Rethrowing keeps the original stack trace; a failure on any row ends the whole
                ' method, so the batched update is not sent.
                Throw
            End Try
        Next
        ' Storage is called only if at least one item was rebuilt; a group built entirely from
        ' stored XML makes no update call.
        If Not xmlItemUpdateDoc Is Nothing AndAlso Not xmlItemUpdateDoc.DocumentElement.SelectSingleNode("Item") Is Nothing Then
            storageObject.UpdateAdaptiveItems(xmlItemUpdateDoc.DocumentElement.OuterXml)
        End If
    End Sub

    ''' <summary>
    ''' Appends pre-built XML text to the Group named reportName under a Report element; it does
    ''' nothing for empty text or when no such group exists.
    ''' </summary>
    Private Sub AddReportingGroupItems(ByVal objTestXml As XmlDocument, ByVal reportName As String, ByVal reportXml As StringBuilder)
        If Not reportXml Is Nothing AndAlso reportXml.Length > 0 Then
            ' reportName is placed inside single quotes in the XPath, and "//" matches a Group at
            ' any depth below Report, taking the first match.
            Dim reportGroupElem As XmlElement = DirectCast(objTestXml.DocumentElement.SelectSingleNode("Report//Group[@Name='" & reportName & "']"), XmlElement)
            If Not reportGroupElem Is Nothing Then
                Dim xmlDocFrag As XmlDocumentFragment = objTestXml.CreateDocumentFragment()
                ' The text may hold several sibling elements; a fragment accepts them all and
                ' appends them together.
                xmlDocFrag.InnerXml = reportXml.ToString()
                reportGroupElem.AppendChild(xmlDocFrag)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs objTestXml through the storage's XSL transform and returns the parsed output as a new
    ''' document, leaving objTestXml as it was.
    ''' </summary>
    Friend Function CreateCachedTestXml(ByVal objTestXml As XmlDocument, ByVal objStorage As IStorage) As XmlDocument
        'Create the cached test xml
        Dim cachedTestXml As New XmlDocument
        'Generate Test XSL
        Dim xslTestTransform As System.Xml.Xsl.XslCompiledTransform = VELTADORUtility.GetTestTransformXsl(objStorage)
        Dim ms As MemoryStream = Nothing

        Try
            ms = New MemoryStream
            ' Writes the transform output as bytes into the memory stream, with no argument list.
            xslTestTransform.Transform(objTestXml.CreateNavigator(), Nothing, ms)

            cachedTestXml = New XmlDocument
            ' Rewinding is needed because Transform leaves the position at the end of the stream,
            ' where Load would find no content.
            ms.Position = 0
            cachedTestXml.Load(ms)

        Catch
            Throw
        Finally
            ' The Finally block releases the stream both on success and when the exception is
            ' rethrown.
            If Not ms Is Nothing Then
                ms.Close()
                ms.Dispose()
            End If
        End Try

        Return cachedTestXml
    End Function

    ''' <summary>
    ''' Percent-escapes commas and the CrChar and LfChar characters as %2C, %0D and %0A, so "a,b"
    ''' becomes "a%2Cb"; all other characters, including "%", are left unchanged.
    ''' </summary>
    Private Function ConvertScoreTableText(ByVal text As String) As String
        Return text.Replace(",", "%2C").Replace(CrChar, "%0D").Replace(LfChar, "%0A")
    End Function

End Module
