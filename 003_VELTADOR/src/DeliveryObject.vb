' Wraps one test node as a pair of XML elements: a definition element from the test document and a
' delivery element from the result document. Whichever element is missing is looked up from the
' other on first read and then cached. Attribute reads try the delivery element first and fall
' back to the definition, while scores come from scaled attributes for groups and raw attributes
' for items. addNext runs a result transform over a definition's document, writes back the
' sequence counters and appends the produced Props children into the result document. A group's
' children are split once, on first request, into delivered and available wrapper collections.
Imports Microsoft.VisualBasic
Imports System.Resources
Imports System
Imports System.Xml
Imports System.Xml.XPath
Imports VELTADOR.Storage
Imports System.Xml.Serialization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports BRIDATOR.Utilities


''' <summary>
''' Holds the element pair plus the documents and test settings that it copies into every child or
''' parent wrapper it builds, so all related objects share the same context.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.None)> Public Class DeliveryObject
	''' <summary>
	''' Set on the first CreateChildCollections call and never cleared, so both collections are
	''' built only once and do not reflect children added later.
	''' </summary>
	Private mblnCollectionInitialized As Boolean = False
	Private mblnSelectionInitialized As Boolean = False
	Private mcolAvailable As New Collection
	Private mcolDelivered As New Collection
	Private mobjSelectionXml As XmlDocument
	''' <summary>
	''' Test options, overrides, form id and event id are never read here except to pass them on to
	''' child wrappers and to the ResultTransformObject in addNext.
	''' </summary>
	Private mlngTestOptions As Long
	Private mlngTestOverrides As Long
	Private mobjStorage As IStorage
	Private mobjXmlResult As XmlDocument
	Private mobjXmlTest As XmlDocument
	Private mobjSelectXml As XmlDocument
	Private mobjDeliveryObject As XmlElement
	Private mobjDefinitionObject As XmlElement
	Private mstrKey As String 'unique key defined in test definition - used to designate object type
	Private mintIndex As Integer
	Private mblnSelected As Boolean
	Private mlngFormId As Long
	Private mlngEventId As Long

#Region "Constructor"
	''' <summary>
	''' Either element may be Nothing. The setters only store fields and do no lookup, so the
	''' missing partner is resolved later by the DeliveryElement or DefinitionElement getter.
	''' StorageObject is not set here.
	''' </summary>
	Public Sub New(ByVal definitionObject As XmlElement, ByVal deliveryObject As XmlElement, ByVal resultXmlDocument As XmlDocument, ByVal testXmlDocument As XmlDocument, ByVal testOptions As Long, ByVal testOverrides As Long, ByVal formId As Long, ByVal eventId As Long)
		Me.DefinitionElement = definitionObject
		Me.DeliveryElement = deliveryObject
		Me.ResultXml = resultXmlDocument
		Me.TestXml = testXmlDocument
		mlngTestOptions = testOptions
		mlngTestOverrides = testOverrides
		mlngFormId = formId
		mlngEventId = eventId

	End Sub
#End Region

#Region "Properties"

	Friend Property StorageObject() As IStorage
		Get
			Return mobjStorage
		End Get
		Set(ByVal Value As IStorage)
			mobjStorage = Value
		End Set
	End Property

	''' <summary>
	''' Default indexer: obj("Size") reads or writes the attribute "Pool-Size" through Properties,
	''' with the same delivery-then-definition fallback.
	''' </summary>
	Default Public Property PoolProperties(ByVal propertyName As String) As String
		'Sub to get Property from Pool
		Get
			PoolProperties = Properties("Pool-" + propertyName)
		End Get
		Set(ByVal Value As String)
			'Sub to set Property from Pool
			Properties("Pool-" + propertyName) = Value
		End Set
	End Property
       ''' <summary>
       ''' Returns Nothing when neither element has the attribute. A delivery attribute that exists
       ''' but is empty still wins over the definition's value, because only a missing node triggers
       ''' the fallback.
       ''' </summary>
       Public Property Properties(ByVal propertyName As String) As String
           Get
               'Get Question Stem property.
               '   1. Get from this test item
               '   2. if not in test item, get from Definition template

               Dim strProperty As String = Nothing
               If Not Me.DeliveryElement Is Nothing Then
                   Dim objAttribute As XmlAttribute = Me.DeliveryElement.GetAttributeNode(propertyName)
                   If Not objAttribute Is Nothing Then strProperty = objAttribute.Value
               End If

               If strProperty Is Nothing Then
                   If Not Me.DefinitionElement Is Nothing Then
                       Dim objAttribute As XmlAttribute = Me.DefinitionElement.GetAttributeNode(propertyName)
                       If Not objAttribute Is Nothing Then strProperty = objAttribute.Value
                   End If
               End If

               Return strProperty
           End Get
           Set(ByVal Value As String)

               ' Writes only onto the delivery element, so the definition is left unchanged and
               ' later reads return the new value first.
               VELTADORUtility.SetAttributeValue(Me.DeliveryElement, propertyName, Value)

           End Set
       End Property

       Friend Property ResultXml() As XmlDocument
		Get
			Return mobjXmlResult
		End Get
		Set(ByVal Value As XmlDocument)
			mobjXmlResult = Value
		End Set
	End Property

	Friend Property TestXml() As Xml.XmlDocument
		Get
			Return mobjXmlTest
		End Get
		Set(ByVal Value As Xml.XmlDocument)
			mobjXmlTest = Value
		End Set
	End Property

	Friend Property DeliveryElement() As XmlElement
		'return ResultElement
		Get
			' The lookup runs only when no delivery element is cached and a definition is known.
			' If it yields Nothing, it is tried again on the next read.
			If mobjDeliveryObject Is Nothing AndAlso Not mobjDefinitionObject Is Nothing Then
				mobjDeliveryObject = VELTADORUtility.GetResultElement(mobjDefinitionObject, ResultXml, True)
			End If
			Return mobjDeliveryObject
		End Get
		Set(ByVal Value As XmlElement)
			mobjDeliveryObject = Value
		End Set
	End Property


	Friend Property DefinitionElement() As XmlElement
		'return TestElement
		Get
			' Mirror of DeliveryElement: the definition is resolved from the delivery element
			' against TestXml and cached once found.
			If mobjDefinitionObject Is Nothing AndAlso Not mobjDeliveryObject Is Nothing Then
				mobjDefinitionObject = VELTADORUtility.GetTestElement(mobjDeliveryObject, TestXml, True)

			End If

			Return mobjDefinitionObject
		End Get
		Set(ByVal Value As XmlElement)
			mobjDefinitionObject = Value
		End Set
	End Property

	Public ReadOnly Property IsGroup() As Boolean
		Get
			' The ordinal comparison is case-sensitive, so an element named "group" is not a
			' group. A Nothing definition raises NullReferenceException here.
			Return DefinitionElement.Name.Equals("Group", StringComparison.Ordinal)
		End Get
	End Property

	Public ReadOnly Property IsItem() As Boolean
		Get
			Return DefinitionElement.Name.Equals("Item", StringComparison.Ordinal)
		End Get
	End Property
#End Region

#Region "Methods"
	''' <summary>
	''' Transforms the whole document that owns the given definition, since the navigator starts at
	''' its root. It then returns that object's DeliveryElement, which is resolved only now (unless
	''' already cached), so the lookup can see the nodes just appended.
	''' </summary>
	Friend Function addNext(ByVal objDefinitionObject As DeliveryObject, Optional ByVal mappingXml As XmlDocument = Nothing) As XmlElement

		Try

			' Phase 1: Run an XML transform on the new object
			'   NOTE: Will return ONE new item/group tag (with props from the Definition)

			Dim objTransformXsl As System.Xml.Xsl.XslCompiledTransform

			' addNext passes whatever StorageObject holds to this transform lookup and to the
			' ResultTransformObject.
			objTransformXsl = VELTADOR.Storage.VELTADORUtility.GetResultTransformXsl(StorageObject)

			Dim xpt As XPathNavigator
			Dim objArgs As System.Xml.Xsl.XsltArgumentList
			Dim objUser As ResultTransformObject

			xpt = objDefinitionObject.DefinitionElement.OwnerDocument.CreateNavigator()

			' Set up the transformation object

			Dim lngContentId As Long = Convert.ToInt64(VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "CID", "0"))
			' Picks the result element of the nearest definition carrying CountingGroup="1". If
			' there is none, it uses the top-level result group that has no Parent attribute. That
			' element owns the LastSeq counter.
			Dim objItemResultResultElement As XmlElement = VELTADORUtility.GetResultElement(VELTADORUtility.GetElementWithInheritedAttributeValue(objDefinitionObject.DefinitionElement, "CountingGroup", "1", True, False), ResultXml, True)
			If objItemResultResultElement Is Nothing Then objItemResultResultElement = ResultXml.DocumentElement.SelectSingleNode("Props/Group[not(@Parent)]")

			' Set the counter based on the object from which we add the item
			Dim intSeq As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(objItemResultResultElement, "LastSeq", "0"))
			Dim intOverallSeq As Integer = Convert.ToInt32(VELTADORUtility.GetAttributeValue(ResultXml.DocumentElement, "OverallLastSeq", "0"))
			objUser = New ResultTransformObject("", 0, VELTADORUtility.GetAttributeValue(objDefinitionObject.DefinitionElement, "Key", ""), "", mlngTestOptions, lngContentId, StorageObject, mlngTestOverrides, mlngFormId, mlngEventId, mappingXml, VELTADORUtility.GetAttributeValue(Me.ResultXml.DocumentElement, "TD", ""))

			objUser.setSequence(intSeq)
			objUser.setOverallSequence(intOverallSeq)
			objArgs = New System.Xml.Xsl.XsltArgumentList()
			objArgs.AddExtensionObject("urn:user-objects", objUser)


			' Perform transformation

			Dim txtWriter As StringWriter
			Dim docResultTransform As XmlDocument

			txtWriter = New StringWriter()
			objTransformXsl.Transform(xpt, objArgs, txtWriter)
			docResultTransform = New XmlDocument()
			Dim xmlText As String = txtWriter.ToString
			docResultTransform.LoadXml(xmlText)

			Dim tempSeq As Integer = Convert.ToInt32(objUser.getSequence())
			' Counters are only ever raised. An unchanged or lower value from the transform leaves
			' the stored attribute alone.
			If tempSeq > intSeq Then
				VELTADORUtility.SetAttributeValue(objItemResultResultElement, "LastSeq", tempSeq.ToString())
			End If

			Dim tempOverallSeq As Integer = Convert.ToInt32(objUser.getOverallSequence())
			If tempOverallSeq > intOverallSeq Then
				' OverallLastSeq lives on the result root and counts across all groups, unlike the
				' per-group LastSeq.
				VELTADORUtility.SetAttributeValue(ResultXml.DocumentElement, "OverallLastSeq", tempOverallSeq.ToString())
			End If

			' Only the children of Props in the transform output are copied. Anything else the
			' transform emits is discarded.
			Dim xpList As XmlNodeList = docResultTransform.DocumentElement.SelectNodes("Props/*")

			Dim existingPropsElement As XmlElement = CType(ResultXml.DocumentElement.SelectSingleNode("Props"), XmlElement)

			If xpList.Count <> 0 Then
				Dim xpCursor As IEnumerator = xpList.GetEnumerator
				Do While xpCursor.MoveNext
					' import the node into the result xml file
					Dim newNode As XmlElement = ResultXml.ImportNode(CType(xpCursor.Current, XmlNode), True)
					existingPropsElement.AppendChild(newNode)
				Loop
			End If

			addNext = objDefinitionObject.DeliveryElement

		Catch ex As Exception
			LogException("AddNext", ex, EventLogEntryType.Warning, 1001, ".")
			' The caller sees a generic exception whose message is the method name, with the real
			' failure kept as InnerException after it has been logged.
			Throw New Exception("AddNext", ex)
		End Try

	End Function


	''' <summary>
	''' Only groups get children. For an item, both collections stay empty but are still marked
	''' initialized.
	''' </summary>
	Private Sub CreateChildCollections()
		'This routine takes all definition record children 
		'that have delivery records and Adds the Linked Group/Items into the Delivery Collection
		'All other children are Added to the Available Collection
		Try
			Dim objDeliveryObject As DeliveryObject

			If Not mblnCollectionInitialized Then
				mcolAvailable = New Collection
				mcolDelivered = New Collection
				mblnCollectionInitialized = True
				If Me.IsGroup Then
					' Children are the test-document Props elements whose Parent attribute equals
					' this definition's Key. A missing Key is matched as "0".
					Dim objElements As XmlNodeList = TestXml.SelectNodes("Result/Props/*[@Parent='" + VELTADORUtility.GetAttributeValue(DefinitionElement, "Key", "0") + "']")
					If objElements.Count <> 0 Then
						Dim objXmlElement As XmlElement
						Dim objXmlCursor As IEnumerator = objElements.GetEnumerator
						Do While objXmlCursor.MoveNext
							objXmlElement = objXmlCursor.Current
							' The presence of a result element decides the bucket: with one, the
							' child counts as delivered, and without one, it counts as available.
							Dim delElement As XmlElement = VELTADORUtility.GetResultElement(objXmlElement, ResultXml, True)    'Get the delivery record (may be Nothing)
							If Not delElement Is Nothing Then
								objDeliveryObject = New DeliveryObject(objXmlElement, delElement, ResultXml, TestXml, mlngTestOptions, mlngTestOverrides, mlngFormId, mlngEventId)
								mcolDelivered.Add(objDeliveryObject)
							Else
								' The available wrapper starts with a Nothing delivery element, so
								' its DeliveryElement getter will retry the lookup later, for
								' example after addNext has imported it.
								objDeliveryObject = New DeliveryObject(objXmlElement, delElement, ResultXml, TestXml, mlngTestOptions, mlngTestOverrides, mlngFormId, mlngEventId)
								objDeliveryObject.DefinitionElement = objXmlElement
								mcolAvailable.Add(objDeliveryObject)
							End If
						Loop
					End If
				End If
			End If

		Catch ex As Exception
			LogException("CreateChildCollections", ex, EventLogEntryType.Warning, 1001, ".")
			Throw New Exception("CreateChildCollections", ex)
		End Try
	End Sub

#End Region

#Region "Read Only Properties"

	''' <summary>
	''' Builds a new wrapper on every read, so two reads return distinct objects. The parent's
	''' delivery element is left to be resolved lazily.
	''' </summary>
	Public ReadOnly Property Parent() As DeliveryObject
		Get
			Dim objDefinitionParent As Xml.XmlElement = VELTADORUtility.GetParentElement(DefinitionElement)
			If Not objDefinitionParent Is Nothing Then
				Parent = New DeliveryObject(objDefinitionParent, Nothing, ResultXml, TestXml, mlngTestOptions, mlngTestOverrides, mlngFormId, mlngEventId)
			Else
				Parent = Nothing
			End If
		End Get
	End Property

	'*******************************************
	'Routine to Get the Delivered Objects
	'*******************************************
	Public ReadOnly Property Delivered() As Collection
		Get
			' If the collection is NOT initialized, initialize it
			' DeliveryObject collections will be created only once - when requested
			' The routine CreateChildCollections figures out what goes in each one

			CreateChildCollections()
			' Delivered and Available both trigger the one-time build, whichever is read first.
			Return mcolDelivered
		End Get
	End Property

	'*******************************************
	'Routine to Get the Available Objects
	'*******************************************
	Public ReadOnly Property Available() As Collection
		Get
			' If the collection is NOT initialized, initialize it
			' DeliveryObject collections will be created only once - when requested
			' The routine CreateChildCollections figures out what goes in each one

			CreateChildCollections()
			Return mcolAvailable
		End Get
	End Property


	Public ReadOnly Property MaxTime() As String
		'Get MaxTime Attribute from Deliveryservice Result record
		Get
			If Not DeliveryElement Is Nothing Then
				' The round trip through Int32 normalizes the text, so "0042" comes back as "42".
				' Non-numeric text throws FormatException.
				MaxTime = Convert.ToString(Convert.ToInt32(VELTADORUtility.GetAttributeValue(DeliveryElement, "MaxTime", "0")))
			Else
				MaxTime = String.Empty
			End If

		End Get
	End Property

	''' <summary>
	''' "0" means inactive. Any other integer, for example "2", is active, and a missing attribute
	''' defaults to active.
	''' </summary>
	Public ReadOnly Property Active() As Boolean
		Get
			Return Convert.ToBoolean(Convert.ToInt16(VELTADORUtility.GetAttributeValue(DefinitionElement, "Active", "1")))
		End Get
	End Property


	Public ReadOnly Property MinTime() As String
		'Get MinTime
		Get
			'   Set MinTime to ItemMinTime value
			If Not Me.DefinitionElement Is Nothing Then
				' Unlike MaxTime, MinTime comes from the definition, so it is available before
				' anything is delivered.
				MinTime = Convert.ToString(Convert.ToInt32(VELTADORUtility.GetAttributeValue(DefinitionElement, "MinTime", "0")))
			Else
				MinTime = String.Empty
			End If
		End Get
	End Property

	Public ReadOnly Property TimeUsedHoursMinutes() As String
		Get

			If Not Me.DeliveryElement Is Nothing Then

				' Time used is MaxTime minus TimeRemaining in milliseconds. For example, 600000 −
				' 150000 = 450000 is what gets formatted.
				TimeUsedHoursMinutes = VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(DeliveryElement, "MaxTime", "0")) - Convert.ToInt32(VELTADORUtility.GetAttributeValue(DeliveryElement, "TimeRemaining", "0"))).ToString()

			Else
				TimeUsedHoursMinutes = String.Empty
			End If
		End Get
	End Property


	Public ReadOnly Property TimeRemaining() As String
		Get
			If Not Me.DeliveryElement Is Nothing Then
				' A missing TimeRemaining attribute reads as zero.
				TimeRemaining = VELTADORUtility.GetTimeFromMilliseconds(Convert.ToInt32(VELTADORUtility.GetAttributeValue(DeliveryElement, "TimeRemaining", "0"))).ToString()
			Else
				TimeRemaining = String.Empty
			End If

		End Get
	End Property

	'**************************************************************
	'DEFINITION ONLY PROPERTIES
	'**************************************************************
	Public ReadOnly Property Name() As String
		'Get ItemName
		Get
			' Returns an empty string, not Nothing, when the definition has no Name.
			Name = VELTADORUtility.GetAttributeValue(DefinitionElement, "Name", "")
		End Get
	End Property

	Public ReadOnly Property Description() As String
		'Get ItemDescription
		Get
			Description = VELTADORUtility.GetAttributeValue(DefinitionElement, "Description", "")
		End Get
	End Property

	'*******************************************
	'Routines to Get Item/Group Scores
	'*******************************************
	Public ReadOnly Property RawMinScore() As Double
		'Get ItemScoreMin
		Get
			RawMinScore = Convert.ToDouble(VELTADORUtility.GetAttributeValue(DefinitionElement, "RawMinScore", "0"))
		End Get
	End Property

	Public ReadOnly Property RawCutScore() As Double
		'Get ItemScoreCut
		Get
			' With no cut score, the cut equals the maximum. For example, RawMaxScore="10" gives
			' 10, and when both are missing the result is 0.
			RawCutScore = Convert.ToDouble(VELTADORUtility.GetAttributeValue(DefinitionElement, "RawCutScore", Convert.ToString(RawMaxScore)))
		End Get
	End Property

	Public ReadOnly Property RawMaxScore() As Double
		'Get ItemScoreMax
		Get
			RawMaxScore = Convert.ToDouble(VELTADORUtility.GetAttributeValue(DefinitionElement, "RawMaxScore", "0"))
		End Get
	End Property

	'**************************************************************
	'DELIVERY ONLY PROPERTY FOR ITEM
	'**************************************************************
	Public ReadOnly Property RawScore() As Double
		'Get ItemScore
		Get
			' Comes from the delivery element, so it reflects the candidate's result rather than
			' the test definition.
			RawScore = Convert.ToDouble(VELTADORUtility.GetAttributeValue(DeliveryElement, "RawScore", "0"))
		End Get
	End Property

	Public ReadOnly Property MinScore() As Double
		'Get ItemScoreMin
		Get
			' Groups read scaled bounds from the definition with a default of 0 and never fall
			' back to the raw values. Items use the raw ones.
			If IsGroup Then
				MinScore = Convert.ToDouble(VELTADORUtility.GetAttributeValue(DefinitionElement, "ScaledMinScore", "0"))
			Else
				MinScore = RawMinScore
			End If
		End Get
	End Property

	Public ReadOnly Property CutScore() As Double
		'Get ItemScoreCut
		Get
			If IsGroup Then
				CutScore = Convert.ToDouble(VELTADORUtility.GetAttributeValue(DefinitionElement, "ScaledCutScore", "0"))
			Else
				CutScore = RawCutScore
			End If
		End Get
	End Property

	Public ReadOnly Property MaxScore() As Double
		'Get ItemScoreMax
		Get
			If IsGroup Then
				MaxScore = Convert.ToDouble(VELTADORUtility.GetAttributeValue(DefinitionElement, "ScaledMaxScore", "0"))
			Else
				MaxScore = RawMaxScore
			End If
		End Get
	End Property

	'**************************************************************
	'RESULT ONLY PROPERTY FOR ITEM
	'**************************************************************
	Public ReadOnly Property Score() As Double
		'Get ItemScore
		Get
			' A group's score is ScaledScore on its delivery element. An item's score is its
			' RawScore.
			If IsGroup Then
				Score = Convert.ToDouble(VELTADORUtility.GetAttributeValue(DeliveryElement, "ScaledScore", "0"))
			Else
				Score = RawScore
			End If
		End Get
	End Property

#End Region

End Class
