'Reads XML from file     
Imports BRIDATOR.Data
Imports BRIDATOR.Data.TypeInfo
Imports BRIDATOR.Data.Encryption
Imports BRIDATOR.Data.Compression
Imports BRIDATOR.Data.BufferManagement
Imports System.IO
Imports System.Xml
Imports System.Text


Partial Public Class Storage
	''' <summary>
	''' Bytes 97 to 122 are the ASCII lowercase letters. Masking with &amp;H5F clears bit &amp;H20,
	''' so 97 becomes 65 and 122 becomes 90. Every other byte is returned unchanged.
	''' </summary>
	Private Function GetLanguageByte(languageByte As Byte) As Byte
		Select Case languageByte
			Case 97 To 122
				Return CByte((languageByte And Convert.ToByte(&H5F)))
			Case Else
				Return languageByte
		End Select
	End Function
	''' <summary>
	''' Clearing the field makes a second call do nothing. Every read method calls this on failure,
	''' so the resource must be reopened before the next read.
	''' </summary>
	Public Overrides Sub CloseResource()
		If Not (mobjFile Is Nothing) Then
			mobjFile.Close()
			mobjFile = Nothing
		End If
	End Sub
	''' <summary>
	''' Builds an &lt;Item /&gt; document whose properties become attributes on the root. With
	''' generalPropertiesOnly, the custom, display and binary sections are skipped. Any failure
	''' closes the file and rethrows.
	''' </summary>
	Public Function ReadElement(Optional ByVal generalPropertiesOnly As Boolean = False) As XmlDocument
		Dim typBuffer As New ManagedBuffer
		Dim typElementHeader As TypeElementHeader
		Dim objBinary As XmlCDataSection
		Dim objBytes() As Byte
		Dim objItem As XmlDocument
		Dim objPropertiesGeneral As XmlElement
		Try
			'Authorize if necessary
			If RequiresAdminPassword AndAlso String.IsNullOrEmpty(Me.AdminPassword) Then
				Throw New System.Security.SecurityException("An admin password is required for this file and was not specified.")
			End If

			' Position the file pointer
			mobjFile.Seek(mlngOffset, SeekOrigin.Begin)

			' Read the item data
			ReDim objBytes(mlngLength - 1)
			If mobjFile.Read(objBytes, 0, mlngLength) = 0 Then Throw New Exception("Failure when attempting to read the element resource.")

			' Decrypt if necessary
			If Not String.IsNullOrEmpty(mstrEncryptionMethod) Then
				Dim keyEncrypt As String
				' The key includes the resource's file offset, so each resource decrypts only at
				' the position it was written to. Decryption must come before decompression.
				keyEncrypt = EncryptionHelper.GetMultiPartEncryptionKey(New String() {Convert.ToString(mlngOffset), mstrEncryptionKey, Me.AdminPassword, Me.ExternalKey})
				objBytes = Decrypt(objBytes, mstrEncryptionMethod, keyEncrypt)
			End If

			' Decompress if necessary
			If Not String.IsNullOrEmpty(mstrCompressionMethod) Then objBytes = Decompress(objBytes, mstrCompressionMethod)

			' Load the item bytes into memory
			typBuffer = OpenBuffer(objBytes)
			objBytes = Nothing

			' Load the item
			objItem = New XmlDocument
			' All property groups land on this one root. SetAttributeNode replaces an existing
			' attribute with the same name, so a later custom or display property overwrites an
			' earlier general one.
			objItem.LoadXml("<Item />")

			typElementHeader = Get_TypeElementHeader(typBuffer)

			' General properties
			objPropertiesGeneral = objItem.DocumentElement
			' The header offsets are positions inside the decrypted, decompressed buffer, not
			' inside the file.
			SeekBuffer(typBuffer, typElementHeader.OffsetGeneralProperties)
			ReadProperties(typBuffer, typElementHeader.NumGeneralProperties, objPropertiesGeneral)

			' Custom and display properties
			If generalPropertiesOnly = False Then
				' Custom properties
				SeekBuffer(typBuffer, typElementHeader.OffsetCustomProperties)
				ReadProperties(typBuffer, typElementHeader.NumCustomProperties, objPropertiesGeneral)

				' Display properties
				SeekBuffer(typBuffer, typElementHeader.OffsetDisplayProperties)
				ReadProperties(typBuffer, typElementHeader.NumDisplayProperties, objPropertiesGeneral)

				' Binary
				If typElementHeader.LengthData > 0 Then
					SeekBuffer(typBuffer, typElementHeader.OffsetData)
					ReDim objBytes(typElementHeader.LengthData - 1)
					Get_Buffer(typBuffer, typElementHeader.LengthData, objBytes)
					' The binary section is decoded as UTF-16, two bytes per character, so
					' LengthData 10 yields 5 characters.
					objBinary = objItem.CreateCDataSection(Encoding.Unicode.GetString(objBytes))
					objBytes = Nothing
					objItem.DocumentElement.AppendChild(objBinary)
				End If
			End If

			' The Finally block also closes the buffer, so on success CloseBuffer runs twice.
			CloseBuffer(typBuffer)

			Return objItem
		Catch exp As Exception
			CloseResource()
			Throw
		Finally
			CloseBuffer(typBuffer)
		End Try
	End Function

	''' <summary>
	''' The ByRef arguments receive the media header fields. The payload is returned only when the
	''' header length is positive; otherwise the result is Nothing.
	''' </summary>
	Public Function ReadMedia(Optional ByRef colors As Short = 0, Optional ByRef mediaType As Integer = 0, Optional ByRef height As Integer = 0, Optional ByRef width As Integer = 0, Optional ByRef cache As Boolean = False) As Byte()
		Dim typBuffer As New ManagedBuffer
		Dim typMediaHeader As TypeMediaHeader
		Dim objBytes() As Byte
		Dim objEncryptionKey As String
		Dim blnDecrypt As Boolean
		Dim blnDecompress As Boolean
		Dim lngLength As Integer

		Try
			'Are we encrypted?
			blnDecrypt = (Not ResourceType = EnumResourceTypes.srResumeMedia) AndAlso Not String.IsNullOrEmpty(mstrEncryptionMethod)

			'When stored in the database, compression is always GZIP
			blnDecompress = False
			' Only a non-empty method other than GZip (matched case-insensitively) is decompressed
			' here. GZip bytes go to OpenBuffer unchanged.
			If Not String.IsNullOrEmpty(mstrCompressionMethod) Then
				If String.Compare(mstrCompressionMethod, "GZip", StringComparison.OrdinalIgnoreCase) <> 0 Then
					blnDecompress = True
				End If
			End If

			lngLength = mlngLength

			'Authorize if necessary
			If ((Not ResourceType = EnumResourceTypes.srResumeMedia) AndAlso RequiresAdminPassword AndAlso String.IsNullOrEmpty(Me.AdminPassword)) Then
				Throw New System.Security.SecurityException("An admin password is required for this file and was not specified.")
			End If

			' Position the file pointer
			mobjFile.Seek(mlngOffset, SeekOrigin.Begin)

			' Read the item data
			ReDim objBytes(lngLength - 1)
			If mobjFile.Read(objBytes, 0, lngLength) = 0 Then Throw New Exception("Failure when attempting to read the media resource.")

			' Decrypt if necessary
			If blnDecrypt Then
				objEncryptionKey = EncryptionHelper.GetMultiPartEncryptionKey(New String() {Convert.ToString(mlngOffset), mstrEncryptionKey, Me.AdminPassword, Me.ExternalKey})
				objBytes = Decrypt(objBytes, mstrEncryptionMethod, objEncryptionKey)
			Else
				' After one unencrypted ResumeMedia read, the type becomes srMedia. A later read
				' on this instance then decrypts and enforces the password check.
				If ResourceType = EnumResourceTypes.srResumeMedia Then
					ResourceType = EnumResourceTypes.srMedia
				End If
			End If

			' Decompress if necessary
			If blnDecompress Then
				objBytes = Decompress(objBytes, mstrCompressionMethod)
			End If

			' Load the item bytes into memory
			typBuffer = OpenBuffer(objBytes)
			objBytes = Nothing

			typMediaHeader = Get_TypeMediaHeader(typBuffer)
			colors = typMediaHeader.Colors
			cache = typMediaHeader.Cache
			height = typMediaHeader.Height
			mediaType = typMediaHeader.MediaType
			width = typMediaHeader.Width

			If typMediaHeader.Length > 0 Then
				SeekBuffer(typBuffer, typMediaHeader.Offset)
				If typMediaHeader.Length > 0 Then
					ReDim objBytes(typMediaHeader.Length - 1)
					Get_Buffer(typBuffer, typMediaHeader.Length, objBytes)
					Return objBytes
				End If
			End If

			Return Nothing
		Catch exp As Exception
			CloseResource()
			Throw
		Finally
			CloseBuffer(typBuffer)
		End Try
	End Function


	' Reads a String resource to memory.
	Private Function ReadString(Optional ByRef cache As Boolean = False) As String
		Dim typBuffer As New ManagedBuffer
		Dim typStringHeader As TypeStringHeader
		Dim objBytes() As Byte
		Dim objEncryptionKey As String

		Try
			'Authorize if necessary
			If ((Not ResourceType = EnumResourceTypes.srString) AndAlso RequiresAdminPassword AndAlso String.IsNullOrEmpty(Me.AdminPassword)) Then
				Throw New System.Security.SecurityException("An admin password is required for this file and was not specified.")
			End If

			' If the length of the string is zero, return an empty string
			If mlngLength = 0 Then
				Return ""
			End If

			' Position the file pointer
			mobjFile.Seek(mlngOffset, SeekOrigin.Begin)

			' Read the item data
			ReDim objBytes(mlngLength - 1)
			If mobjFile.Read(objBytes, 0, mlngLength) = 0 Then Throw New Exception("Failure when attempting to read the string resource.")

			' Decrypt if necessary
			If ResourceType <> EnumResourceTypes.srString AndAlso Not String.IsNullOrEmpty(mstrEncryptionMethod) Then
				objEncryptionKey = EncryptionHelper.GetMultiPartEncryptionKey(New String() {Convert.ToString(mlngOffset), mstrEncryptionKey, Me.AdminPassword, Me.ExternalKey})
				objBytes = Decrypt(objBytes, mstrEncryptionMethod, objEncryptionKey)
			Else
				' After an unencrypted srString read, the type becomes srStringLong. The next read
				' on this instance decrypts when an encryption method is set.
				If ResourceType = EnumResourceTypes.srString Then
					ResourceType = EnumResourceTypes.srStringLong
				End If
			End If

			' Decompress if necessary
			If Not String.IsNullOrEmpty(mstrCompressionMethod) Then objBytes = Decompress(objBytes, mstrCompressionMethod)

			' Load the item bytes into memory
			typBuffer = OpenBuffer(objBytes)
			objBytes = Nothing

			typStringHeader = Get_TypeStringHeader(typBuffer)

			' See if this piece is cached
			If typStringHeader.Length <> -1 Then
				' The top bit of Length is the cache flag and the low 31 bits are the byte count.
				' For example, &H80000010 gives cache True and 16 bytes, which is 8 UTF-16
				' characters. A value of -1 means not cached and yields "".
				cache = CBool(typStringHeader.Length And System.Int32.MinValue)
				typStringHeader.Length = typStringHeader.Length And System.Int32.MaxValue
			Else
				cache = False
			End If

			' Read the string
			If typStringHeader.Length > 0 Then
				SeekBuffer(typBuffer, typStringHeader.Offset)
				ReDim objBytes(typStringHeader.Length - 1)
				Get_Buffer(typBuffer, typStringHeader.Length, objBytes)
				ReadString = Encoding.Unicode.GetString(objBytes)
				objBytes = Nothing
			Else
				ReadString = ""
			End If

			CloseBuffer(typBuffer)
		Catch exp As Exception
			CloseResource()
			Throw
		Finally
			CloseBuffer(typBuffer)
		End Try
	End Function

	''' <summary>
	''' Reads and unpacks the whole resource only to get the cache flag from the string header.
	''' </summary>
	Private Sub ReadStringAttribute(Optional ByRef cache As Boolean = False)
		Dim typBuffer As New ManagedBuffer
		Dim typStringHeader As TypeStringHeader
		Dim objBytes() As Byte
		Dim objEncryptionKey As String

		Try
			'Authorize if necessary
			If ((Not ResourceType = EnumResourceTypes.srString) AndAlso RequiresAdminPassword AndAlso String.IsNullOrEmpty(Me.AdminPassword)) Then
				Throw New System.Security.SecurityException("An admin password is required for this file and was not specified.")
			End If

			' If the length of the string is zero, there is no header and it is not cached
			If mlngLength = 0 Then
				cache = False
				Exit Sub
			End If

			' Position the file pointer
			mobjFile.Seek(mlngOffset, SeekOrigin.Begin)

			' Read the item data
			ReDim objBytes(mlngLength - 1)
			If mobjFile.Read(objBytes, 0, mlngLength) = 0 Then Throw New Exception("Failure when attempting to read the string resource.")

			' Decrypt if necessary
			If ResourceType <> EnumResourceTypes.srString AndAlso Not String.IsNullOrEmpty(mstrEncryptionMethod) Then
				objEncryptionKey = EncryptionHelper.GetMultiPartEncryptionKey(New String() {Convert.ToString(mlngOffset), mstrEncryptionKey, Me.AdminPassword, Me.ExternalKey})
				objBytes = Decrypt(objBytes, mstrEncryptionMethod, objEncryptionKey)
			End If

			' Decompress if necessary
			If Not String.IsNullOrEmpty(mstrCompressionMethod) Then objBytes = Decompress(objBytes, mstrCompressionMethod)

			' Load the item bytes into memory
			typBuffer = OpenBuffer(objBytes)
			objBytes = Nothing

			typStringHeader = Get_TypeStringHeader(typBuffer)

			' See if this piece is cached
			If typStringHeader.Length <> -1 Then
				' Only the top bit matters here; the length is never masked or used.
				cache = CBool(typStringHeader.Length And System.Int32.MinValue)
			Else
				cache = False
			End If

			CloseBuffer(typBuffer)
		Catch exp As Exception
			CloseResource()
			Throw
		Finally
			CloseBuffer(typBuffer)
		End Try
	End Sub

	''' <summary>
	''' Builds an &lt;AddIns /&gt; document with the add-in properties as root attributes.
	''' </summary>
	Public Function ReadAddIn() As XmlDocument
		Dim typBuffer As New ManagedBuffer
		Dim typAddInHeader As TypeAddInHeader
		Dim objBytes() As Byte
		Dim objEncryptionKey As String
		Dim objAddIn As XmlDocument
		Dim objPropertiesElement As XmlElement

		Try
			'Authorize if necessary
			If RequiresAdminPassword AndAlso String.IsNullOrEmpty(Me.AdminPassword) Then
				Throw New System.Security.SecurityException("An admin password is required for this file and was not specified.")
			End If

			' Position the file pointer
			mobjFile.Seek(mlngOffset, SeekOrigin.Begin)

			' Read the item data
			ReDim objBytes(mlngLength - 1)
			If mobjFile.Read(objBytes, 0, mlngLength) = 0 Then Throw New Exception("Failure when attempting to read the add-in resource.")

			' Decrypt if necessary
			If Not String.IsNullOrEmpty(mstrEncryptionMethod) Then
				objEncryptionKey = EncryptionHelper.GetMultiPartEncryptionKey(New String() {Convert.ToString(mlngOffset), mstrEncryptionKey, Me.AdminPassword, Me.ExternalKey})
				objBytes = Decrypt(objBytes, mstrEncryptionMethod, objEncryptionKey)
			End If

			' Decompress if necessary
			If Not String.IsNullOrEmpty(mstrCompressionMethod) Then objBytes = Decompress(objBytes, mstrCompressionMethod)

			' Load the item bytes into memory
			typBuffer = OpenBuffer(objBytes)
			objBytes = Nothing

			' Create storage variables
			objAddIn = New XmlDocument With {.PreserveWhitespace = False}

			' Load document and properties
			objAddIn.LoadXml("<AddIns />")

			objPropertiesElement = objAddIn.DocumentElement

			typAddInHeader = Get_TypeAddInHeader(typBuffer)
			' The properties are read from the position right after the header, with no seek.
			ReadProperties(typBuffer, typAddInHeader.NumberProperties, objPropertiesElement)

			CloseBuffer(typBuffer)

			Return objAddIn
		Catch exp As Exception
			CloseResource()
			Throw
		Finally
			CloseBuffer(typBuffer)

		End Try
	End Function

	''' <summary>
	''' Returns True when a property should be left out of the XML. Keys are matched
	''' case-insensitively, and unknown keys are always kept. The first five keys are dropped
	''' whatever their value. Convert.ToInt32 and Convert.ToBoolean treat Nothing as 0 and False, so
	''' a null value for the numeric or flag keys counts as default. A value that cannot be
	''' converted throws.
	''' </summary>
	Private Function IsPropertyDefault(ByVal strKey As String, ByVal varValue As Object) As Boolean

		Select Case strKey.ToLowerInvariant()
			Case "minscreenpixelwidth", "minscreenpixelheight", "minscreenbitsperpixel", "scorerprogid", "weight"
				Return True

			' These flags default to True, so they are omitted when True and written only when
			' False.
			Case "ap", "countme", "renavigate"
				Return Convert.ToBoolean(varValue)

			Case "groupedfor", "scoringtype", "scalingoption", "linearoption", "required", "showinreview", "printtype", "whencomment", "whenreview", "objecttype"
				Return (Convert.ToInt32(varValue) = 0)

			Case "countinggroup", "critical", "electivescoring", "excludefromparenttiming", "mastery", "nonavigation", "pretest", "practice"
				Return (Convert.ToBoolean(varValue) = False)

			Case "passfaildetermination", "keyweight1", "keyweight2", "keyweight3", "keyweight4"
				Return Convert.ToInt32(varValue) = 1

			Case "description"
				' If the value is null or empty...then return true.  
				' We dont want to set it into the XML
				If varValue Is Nothing OrElse Convert.ToString(varValue).Trim().Length = 0 Then Return True

		End Select

		Return False
	End Function

	''' <summary>
	''' Absence means different things on input and output. For Precision: absent becomes "0", "2"
	''' is removed, and "3" stays. For Rounding: absent becomes "2", "1" is removed, and other
	''' values stay. A non-numeric existing value throws FormatException.
	''' </summary>
	Private Sub FixRoundingAndPrecisionDefaults(objProperties As XmlElement)
		' Precision default is two digits
		' If the value is two, remove the attribute
		' If the attribute does not exist, add it with the value zero
		Dim objAttribute As XmlAttribute

		' Handle precision
		objAttribute = objProperties.GetAttributeNode("Precision")

		If objAttribute Is Nothing Then
			' Attrib does not exist, add it with the value zero
			objAttribute = objProperties.OwnerDocument.CreateAttribute("Precision")
			objAttribute.Value = "0"
			objProperties.SetAttributeNode(objAttribute)
		Else
			Dim intPrecisionValue As Integer
			intPrecisionValue = Convert.ToInt32(objAttribute.Value)
			If intPrecisionValue = 2 Then
				' Attribute is two, remove it
				objProperties.RemoveAttributeNode(objAttribute)
			End If
		End If

		' Now rounding...
		' Rounding default is one
		' If the value is one, remove the attribute
		' If the attribute does not exist, add it with the value two
		objAttribute = objProperties.GetAttributeNode("Rounding")
		If objAttribute Is Nothing Then
			' Attrib does not exist, add it with the value two
			objAttribute = objProperties.OwnerDocument.CreateAttribute("Rounding")
			objAttribute.Value = "2"
			objProperties.SetAttributeNode(objAttribute)
		Else
			Dim intRoundingValue As Integer
			intRoundingValue = Convert.ToInt32(objAttribute.Value)
			If intRoundingValue = 1 Then
				' Attribute is one, remove it
				objProperties.RemoveAttributeNode(objAttribute)
			End If
		End If

	End Sub

	''' <summary>
	''' Reads only the media header fields, never the payload.
	''' </summary>
	Private Sub ReadMediaAttribute(ByRef mediaType As System.Int32, ByRef height As System.Int32, ByRef width As System.Int32, ByRef colors As System.Int16, ByRef cache As System.Boolean)
		Dim typBuffer As New ManagedBuffer
		Dim typMediaHeader As New TypeMediaHeader
		Dim objBytes() As Byte
		Dim objEncryptionKey As String
		Dim blnDecrypt As Boolean
		Dim blnDecompress As Boolean
		Dim lngLength As Integer

		Try
			'Are we encrypted?
			blnDecrypt = (Not ResourceType = EnumResourceTypes.srResumeMedia) AndAlso Not String.IsNullOrEmpty(mstrEncryptionMethod)

			'When stored in the database, compression is always GZIP
			blnDecompress = False
			If Not String.IsNullOrEmpty(mstrCompressionMethod) Then
				If String.Compare(mstrCompressionMethod, "GZip", StringComparison.OrdinalIgnoreCase) <> 0 Then
					blnDecompress = True
				End If
			End If

			lngLength = mlngLength

			'Authorize if necessary
			If ((Not ResourceType = EnumResourceTypes.srResumeMedia) AndAlso RequiresAdminPassword AndAlso String.IsNullOrEmpty(Me.AdminPassword)) Then
				Throw New System.Security.SecurityException("An admin password is required for this file and was not specified.")
			End If

			' Position the file pointer
			mobjFile.Seek(mlngOffset, SeekOrigin.Begin)

			' With no decryption or decompression, only the first 22 bytes are read and the header
			' is parsed from them. Decrypting or decompressing needs the whole stored length.
			If Not blnDecrypt AndAlso Not blnDecompress Then
				lngLength = 22
			End If

			' Read the item data
			ReDim objBytes(lngLength - 1)
			If mobjFile.Read(objBytes, 0, lngLength) = 0 Then Throw New Exception("Failure when attempting to read the media resource to retrieve attribute.")

			' Decrypt if necessary
			If blnDecrypt Then
				objEncryptionKey = EncryptionHelper.GetMultiPartEncryptionKey(New String() {Convert.ToString(mlngOffset), mstrEncryptionKey, Me.AdminPassword, Me.ExternalKey})
				objBytes = Decrypt(objBytes, mstrEncryptionMethod, objEncryptionKey)
			End If

			' Decompress if necessary
			If blnDecompress Then
				objBytes = Decompress(objBytes, mstrCompressionMethod)
			End If

			' Load the item bytes into memory
			typBuffer = OpenBuffer(objBytes)
			objBytes = Nothing

			typMediaHeader = Get_TypeMediaHeader(typBuffer)
			colors = typMediaHeader.Colors
			cache = typMediaHeader.Cache
			height = typMediaHeader.Height
			width = typMediaHeader.Width
			mediaType = typMediaHeader.MediaType

			CloseBuffer(typBuffer)
		Catch exp As Exception
			CloseResource()
			Throw
		Finally
			CloseBuffer(typBuffer)
		End Try


	End Sub


End Class
