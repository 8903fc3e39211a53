Imports BRIDATOR.Data
Imports BRIDATOR.Data.TypeInfo
Imports BRIDATOR.Data.Encryption
Imports BRIDATOR.Data.Compression
Imports BRIDATOR.Data.BufferManagement
Imports System.Xml
Imports System.Text
Imports BRIDATOR.Data.CDSSpecialItems

Partial Public Class Storage

	''' <summary>
	''' Each property is a key variant followed by a value. Default values are skipped, and a
	''' repeated key overwrites the earlier attribute.
	''' </summary>
	Private Sub ReadProperties(ByVal typBuffer As ManagedBuffer, ByVal intNumProperties As Short, ByVal objProperties As XmlElement, Optional ByVal blnFixPrecisionAndRounding As Boolean = False)
		Try
			' For each property...
			For intIndex As Short = 1 To intNumProperties
				' Get the property key
				Dim strKey As String
				strKey = Convert.ToString(GetVariant(typBuffer, False))

				' Get the property value position, value length, and value
				Dim intPos As Integer
				' This position is saved so that an ordinary value can be reread from its start,
				' including the integer read next.
				intPos = SeekBufferPos(typBuffer)

				Dim varValue As Object
				' The marker 32766 means the next variant is a byte array of UTF-16 text. Any
				' other integer is the start of the value itself, hence the seek back. A null
				' array becomes "".
				If GetInteger(typBuffer) = 32766 Then
					' The value won't fit, it is stored as a string because of length
					varValue = GetVariant(typBuffer, False)
					If Not (varValue Is Nothing) Then
						varValue = Encoding.Unicode.GetString(CType(varValue, Byte()))
					Else
						varValue = ""
					End If
				Else
					' Normal, seek back and get the value
					SeekBuffer(typBuffer, intPos)
					varValue = GetVariant(typBuffer, False)
				End If

				If Not Me.IsPropertyDefault(strKey, varValue) Then
					Dim attribute As XmlAttribute
					' The key is used as the attribute name unchanged, so it must be a valid XML
					' name or CreateAttribute throws.
					attribute = objProperties.OwnerDocument.CreateAttribute(strKey)
					objProperties.SetAttributeNode(attribute)
					attribute.Value = Convert.ToString(varValue)
					attribute = Nothing
				End If
			Next
			' Precision default is two digits
			' If the value is two, remove the attribute
			' If the attribute does not exist, add it with the value zero
			If blnFixPrecisionAndRounding Then
				FixRoundingAndPrecisionDefaults(objProperties)
			End If
		Catch exp As Exception
			' Re-throw
			Throw
		End Try
	End Sub

	''' <summary>
	''' Update the result "Active" flag. The Test Deliver stores all results and 
	''' marks the failed result as Inactive and insert a new record with a passed status.
	''' </summary>
	''' <param name="resultId"></param>
	''' <param name="active"></param>
	''' <remarks></remarks>
	Public Overrides Sub UpdateActiveFlag(resultId As Long, active As Boolean)
		' Only database storage is updated; other result locations do nothing.
		Dim arrParams(2) As Data.SqlClient.SqlParameter

		Select Case Me.ResultsType
			Case IStorage.EnumStorageLocation.slDatabase
				arrParams(0) = SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)
				arrParams(1) = SqlHelper.MakeParam("@Active", SqlDbType.Bit, 1, active)
				arrParams(2) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)
				SqlHelper.ExecuteNonQuery(ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_UpdateActiveFlag", arrParams)
		End Select
	End Sub

	Private Sub WriteLog(strLog As String)
	End Sub

	Public Overrides Sub CachePage(resultId As Long, cachedItem As String)
		Dim arrParams(2) As Data.SqlClient.SqlParameter
		Dim abytCompressed() As Byte

		Select Case Me.ResultsType
			Case IStorage.EnumStorageLocation.slFiles
				Dim objDoc As XmlDocument
				Dim objElement As XmlElement

				' The path is plain concatenation, so ResultsLocation must end with a path
				' separator.
				objDoc = VELTADORUtility.GetSecureResultXmlFile(Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".result")
				objElement = CType(objDoc.DocumentElement.SelectSingleNode("Local"), XmlElement)

				' Not sure how this could happen, but we don't want to blow up in the user's face
				If objElement Is Nothing Then
					objElement = objDoc.CreateElement("Local")
					objDoc.DocumentElement.AppendChild(objElement)
				End If

				If Not String.IsNullOrEmpty(cachedItem) Then
					abytCompressed = VELTADORUtility.CompressString(cachedItem, Me.CompressionMethod)
					' The page is compressed and then Base64-encoded into IC. An empty or Nothing
					' page removes IC instead.
					VELTADORUtility.SetAttributeValue(objElement, "IC", Convert.ToBase64String(abytCompressed))
					abytCompressed = Nothing
				Else
					If objElement.HasAttribute("IC") Then
						objElement.RemoveAttribute("IC")
					End If
				End If

				' ICU is set to "0" whether the page was stored or cleared.
				VELTADORUtility.SetAttributeValue(objElement, "ICU", "0")
				VELTADORUtility.SaveSecureResultXmlFile(objDoc, Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".result")

			Case IStorage.EnumStorageLocation.slDatabase
				arrParams(0) = SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)
				If Not String.IsNullOrEmpty(cachedItem) Then
					abytCompressed = VELTADORUtility.CompressString(cachedItem, Me.CompressionMethod)
					arrParams(1) = SqlHelper.MakeParam("@ItemHTMLBin", SqlDbType.Image, abytCompressed.Length, abytCompressed)
					abytCompressed = Nothing
				Else
					' An empty page is stored in the database as NULL.
					arrParams(1) = SqlHelper.MakeParam("@ItemHTMLBin", SqlDbType.Image, 0, DBNull.Value)
				End If
				arrParams(2) = SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)
				SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR33_1_SaveCachedPage", arrParams)

		End Select
	End Sub

End Class
