' Stores and reads back the per-result state of a running test or survey in one of two back ends,
' chosen by ResultsType: secure XML files, whose names join ResultsLocation, ResultsPrefix, the
' result id and an extension, or SQL Server stored procedures, with ResultsLocation as the
' connection string. SaveResultXml writes session state into the "Local" element of the result
' document. In file mode it keeps the compressed item HTML as Base64 in attribute IC and resets
' ICU to "0". GetCachedPage later decompresses IC, reports the stored ICU flag and then sets it to
' "1", so each save allows one unused read. The short GetAddinProperty and GetMediaAttribute
' overloads fill in defaults and forward to their fuller overloads.
Imports System.Xml

Partial Public Class Storage
    Inherits IStorage

    ''' <summary>
    ''' Returns the decompressed cached item HTML for a result. Through itemHtmlUsed it reports
    ''' whether that HTML had already been read. In file mode, reading marks the cache as used, so
    ''' the first call after a save reports False and later calls report True. itemHtmlUsed is left
    ''' untouched when no flag is found. For result types other than files and database, the result
    ''' is Nothing.
    ''' </summary>
    Public Overrides Function GetCachedPage( resultId As Long,
                                             ByRef itemHtmlUsed As Boolean) As String

        ' Starts as Nothing, so "nothing cached" returns Nothing, while a database failure returns
        ' String.Empty instead.
        Dim retStr As String = Nothing

        Select Case Me.ResultsType

            Case IStorage.EnumStorageLocation.slFiles

                ' The path is built by plain concatenation, with no separator added. For example,
                ' location "C:\R\", prefix "T" and id 42 give "C:\R\T42.result". This branch has
                ' no Try, so a failed read propagates to the caller.
                Dim resultXml As System.Xml.XmlDocument = VELTADORUtility.GetSecureResultXmlFile(Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".result")
                ' Only a direct child named Local of the root is used. The XmlNode result is
                ' converted implicitly to XmlElement.
                Dim localElement As System.Xml.XmlElement = resultXml.DocumentElement.SelectSingleNode("Local")

                ' Both the presence check and the non-empty check are needed, because
                ' FromBase64String on a missing value would not yield usable bytes.
                If localElement IsNot Nothing AndAlso localElement.HasAttribute("IC") _
                    AndAlso Not String.IsNullOrEmpty(localElement.GetAttribute("IC")) Then
                    Dim buffer() As Byte = System.Convert.FromBase64String(VELTADORUtility.GetAttributeValue(localElement, "IC", ""))
                    ' Reverses the CompressString call that SaveResultXml used to produce the IC
                    ' bytes.
                    retStr = VELTADORUtility.UncompressString(buffer, False, "")
                End If

                If localElement IsNot Nothing AndAlso localElement.HasAttribute("ICU") _
                    AndAlso Not String.IsNullOrEmpty(localElement.GetAttribute("ICU")) Then
                    ' ICU holds "0" or "1". The text is converted to an Int32 and then to Boolean,
                    ' so any nonzero number reads as True. Non-numeric text throws.
                    itemHtmlUsed = Convert.ToBoolean(Convert.ToInt32(VELTADORUtility.GetAttributeValue(localElement, "ICU", "0")))
                End If

                ' Marks the cache as consumed and writes the whole document back under the same
                ' name. This happens even when no IC attribute was present.
                VELTADORUtility.SetAttributeValue(localElement, "ICU", "1")
                VELTADORUtility.SaveSecureResultXmlFile(resultXml, Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".result")

            ' Database mode reads the cache through a stored procedure. Any failure in it is
            ' caught below rather than thrown.
            Case IStorage.EnumStorageLocation.slDatabase

                Try

                    Using cn As New System.Data.SqlClient.SqlConnection(Me.ResultsLocation)
                        Using cmd As New System.Data.SqlClient.SqlCommand
                            BRIDATOR.Data.SqlHelper.PrepareCommand(cmd, _
                                      cn, _
                                      Nothing, _
                                      CommandType.StoredProcedure, _
                                      "dbo.VELTADOR_Page_GetFromCache", _
                                      New System.Data.SqlClient.SqlParameter() {BRIDATOR.Data.SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)})

                            ' Only the first row is read. Column 0 is the compressed HTML and
                            ' column 1 is the used flag. When column 0 is DBNull, both outputs
                            ' keep their earlier values.
                            Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                                ' Check the reader object has rows, if it does then get the row(s) values.

                                If reader.HasRows Then
                                    ' Get the next row
                                    If reader.Read Then
                                        ' Check if the column is dbnull or not
                                        If Not reader.IsDBNull(0) Then
                                            ' Get the value of html item
                                            Dim compressItemHtml = CType(reader.GetValue(0), Byte())
                                            retStr = VELTADORUtility.UncompressString(compressItemHtml, False, "")
                                            ' The flag is read only when HTML exists, and
                                            ' GetBoolean requires column 1 to be a non-null bit.
                                            itemHtmlUsed = reader.GetBoolean(1)
                                        End If

                                    End If
                                End If
                            End Using

                        End Using
                    End Using


                Catch ex As Exception
                    ' On any exception the page is reported as already used and empty, so a caller
                    ' checking the flag will not treat it as a fresh cached page.
                    itemHtmlUsed = True
                    retStr = String.Empty
                End Try

        End Select

        Return retStr

    End Function

    ''' <summary>
    ''' Loads survey items for a form and survey name through a stored procedure, in database mode
    ''' only. In file mode retDS is never assigned, so the result is Nothing.
    ''' </summary>
    Public Overrides Function GetSurveyItems(formId As Long,
                                             surveyName As String) As DataSet

        Dim retDS As Data.DataSet

        ' VB arrays are declared by upper bound, so (2) gives three slots, indexed 0 to 2.
        Dim sqlParams(2) As SqlClient.SqlParameter

        Select Case Me.ResultsType

            Case IStorage.EnumStorageLocation.slFiles
                'Place holder for now
            Case IStorage.EnumStorageLocation.slDatabase

                sqlParams(0) = BRIDATOR.Data.SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
                sqlParams(1) = BRIDATOR.Data.SqlHelper.MakeParam("@SurveyName", SqlDbType.VarChar, 50, surveyName)
                ' @errCode is built with the three-argument MakeParam overload and given no value.
                sqlParams(2) = BRIDATOR.Data.SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)

                retDS = BRIDATOR.Data.SqlHelper.ExecuteDataset(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR32_GetSurveyItems", sqlParams)

            Case Else
                retDS = Nothing
        End Select

        Return retDS

    End Function

    ''' <summary>
    ''' Loads survey items by survey id through a stored procedure. In file mode, or for any other
    ''' result type, retDs is never assigned and Nothing is returned.
    ''' </summary>
    Public Overrides Function GetSurveyItemsBySurveyID(surveyId As Long) As DataSet
        ' Two slots, indexed 0 and 1.
        Dim URADRETParams(1) As System.Data.SqlClient.SqlParameter
        Dim retDs As Data.DataSet

        Select Case Me.ResultsType

            Case IStorage.EnumStorageLocation.slFiles

            Case IStorage.EnumStorageLocation.slDatabase
                URADRETParams(0) = BRIDATOR.Data.SqlHelper.MakeParam("@SurveyID", SqlDbType.BigInt, 8, surveyId)
                URADRETParams(1) = BRIDATOR.Data.SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)
                retDs = BRIDATOR.Data.SqlHelper.ExecuteDataset(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR33_1_GetSurveyItemsBySurveyID", URADRETParams)

        End Select

        Return retDs
    End Function
    ''' <summary>
    ''' Reads one survey result as a DataSet in database mode. File mode and any other result type
    ''' return Nothing.
    ''' </summary>
    Public Overrides Function GetSurveyResult(surveyId As Long,
                                              resultId As Long) As DataSet

        Dim retDS As Data.DataSet

        Dim sqlParams(2) As SqlClient.SqlParameter

        Select Case Me.ResultsType

            Case IStorage.EnumStorageLocation.slFiles
                retDS = Nothing
            Case IStorage.EnumStorageLocation.slDatabase

                sqlParams(0) = BRIDATOR.Data.SqlHelper.MakeParam("@SurveyID", SqlDbType.BigInt, 8, surveyId)
                sqlParams(1) = BRIDATOR.Data.SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)
                sqlParams(2) = BRIDATOR.Data.SqlHelper.MakeParam("@errCode", SqlDbType.Int, 4)

                retDS = BRIDATOR.Data.SqlHelper.ExecuteDataset(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.GetSurveyResult", sqlParams)

            Case Else
                retDS = Nothing
        End Select

        Return retDS

    End Function


    ''' <summary>
    ''' Uses language "ENU" and True for the third argument of the full overload.
    ''' </summary>
    Public Overrides Function GetAddinProperty(key As String) As String
        Return Me.GetAddinProperty(key, "ENU", True)
    End Function


    ''' <summary>
    ''' Keeps the caller's language and passes True for the third argument.
    ''' </summary>
    Public Overrides Function GetAddinProperty(key As String,
                                               language As String) As String
        Return GetAddinProperty(key, language, True)
    End Function

    Public Overrides Sub GetMediaAttribute(urid As String,
                                           language As String,
                                           ByRef unsecuredCache As Boolean)
        Dim width As Integer = 0
        Dim height As Integer = 0
        Dim shortType As Short = 0
        Dim copyright As Integer = 0
        Me.GetMediaAttribute(urid, language, height, width, shortType, copyright, unsecuredCache)
    End Sub


    Public Overrides Sub GetMediaAttribute(urid As String,
                                           language As String,
                                           ByRef height As Integer,
                                           ByRef width As Integer)

        Dim unsecuredCache As Boolean = False
        Dim shortType As Short = 0
        Dim copyright As Integer = 0
        Me.GetMediaAttribute(urid, language, height, width, shortType, copyright, unsecuredCache)

    End Sub

    Public Overrides Sub SaveViewedQuestion(resultId As Long,
                                            userId As Long,
                                            itemName As String,
                                            timeSpent As Long)
        Select Case Me.ResultsType

            Case IStorage.EnumStorageLocation.slFiles
                'do nothing


            Case IStorage.EnumStorageLocation.slDatabase
                Dim sqlParams(3) As SqlClient.SqlParameter
                sqlParams(0) = BRIDATOR.Data.SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                sqlParams(1) = BRIDATOR.Data.SqlHelper.MakeParam("@UserID", SqlDbType.BigInt, 8, userId)
                sqlParams(2) = BRIDATOR.Data.SqlHelper.MakeParam("@ItemName", SqlDbType.VarChar, itemName.Length, itemName)
                sqlParams(3) = BRIDATOR.Data.SqlHelper.MakeParam("@TimeSpentMS", SqlDbType.BigInt, 8, timeSpent)
                BRIDATOR.Data.SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Question_SaveViews_01", sqlParams)

        End Select
    End Sub

    ''' <summary>
    ''' Persists the current state of a result and returns True for the file and database types. Any
    ''' other type falls through, and the function returns Boolean's default, False. Both branches
    ''' first make sure a Local element exists and rotate the validation GUID. The file branch then
    ''' writes attributes and saves up to four files. The database branch builds 41 parameters, or
    ''' 42 when rescoring, for a single stored-procedure call.
    ''' </summary>
    Public Overrides Function SaveResultXml(resultId As Long,
                                            resultXml As System.Xml.XmlDocument,
                                            itemHtml As String,
                                            minutesRemaining As Integer,
                                            currentLocation As String,
                                            active As Boolean,
                                            startNumber As Short,
                                            cbtStartNumber As Short,
                                            ppStartNumber As Short,
                                            saveAnnotations As Boolean,
                                            annotations As String,
                                            saveCompletedStatus As Boolean,
                                            completed As Boolean,
                                            updateDateModified As Boolean,
                                            validationGuid As String,
                                            saveCounter As Integer,
                                            numQuestions As Integer,
                                            numComplete As Integer,
                                            numQuestionsVisited As Integer,
                                            numSecondsQuestion As Long,
                                            questionDate As Date,
                                            resetResult As Boolean,
                                            timeFactor As Double,
                                            answers As String,
                                            currentNumber As String,
                                            navigateTo As String,
                                            currentNavigate As String,
                                            currentAnswered As Boolean,
                                            dynamicTestXml As XmlDocument,
                                            dynamicReportData As Byte(),
                                            lastModificationApplied As Long,
                                            navigationTime As Long,
                                            numSecondsTest As Long,
                                            setTrueEndOfTest As Boolean,
                                            SaveRawAndPercent As Boolean,
                                            rawScore As Decimal,
                                            percentScore As Decimal,
                                            externalScoring As Boolean,
                                            irregularityId As Short) As Boolean

        ' Local is created when missing so both branches can write to it. In database mode the
        ' whole document, including Local, is later sent as @ResultXML.
        Dim localElement As System.Xml.XmlElement = resultXml.DocumentElement.SelectSingleNode("Local")
        Dim buffer() As Byte

        If localElement Is Nothing Then
            localElement = resultXml.CreateElement("Local")
            resultXml.DocumentElement.AppendChild(localElement)
        End If

        ' The previous ValidationGuid moves to LastValidationGuid before the new one is written.
        ' For example, stored "A" and new "B" leave LastValidationGuid "A" and ValidationGuid "B".
        ' An empty new value clears ValidationGuid but still keeps "A" as the last one.
        VELTADORUtility.SetAttributeValue(localElement, "LastValidationGuid", VELTADORUtility.GetAttributeValue(localElement, "ValidationGuid", ""))

        If Not String.IsNullOrEmpty(validationGuid) Then
            VELTADORUtility.SetAttributeValue(localElement, "ValidationGuid", validationGuid)
        Else
            VELTADORUtility.SetAttributeValue(localElement, "ValidationGuid", "")
        End If

        Select Case Me.ResultsType

            ' File mode keeps all session state as attributes of Local in the .result file.
            Case IStorage.EnumStorageLocation.slFiles

                VELTADORUtility.SetAttributeValue(localElement, "MinutesRemaining", System.Convert.ToString(minutesRemaining))
                VELTADORUtility.SetAttributeValue(localElement, "CurrentLocation", currentLocation)
                ' Booleans are stored as "1" or "0" through Convert.ToInt32. GetCachedPage and
                ' similar readers parse this numeric form.
                VELTADORUtility.SetAttributeValue(localElement, "Active", System.Convert.ToString(Convert.ToInt32(active)))
                ' Convert.ToString on a Double formats with the current culture.
                VELTADORUtility.SetAttributeValue(localElement, "TimeFactor", System.Convert.ToString(timeFactor))
                VELTADORUtility.SetAttributeValue(localElement, "NumQuestions", System.Convert.ToString(numQuestions))
                VELTADORUtility.SetAttributeValue(localElement, "NumCompleted", System.Convert.ToString(numComplete))
                VELTADORUtility.SetAttributeValue(localElement, "NumVisited", System.Convert.ToString(numQuestionsVisited))
                ' Seconds accumulate across saves. A stored "120" plus numSecondsQuestion 30
                ' becomes "150", and missing attributes count as "0". The database branch passes
                ' the per-call values instead.
                VELTADORUtility.SetAttributeValue(localElement, "NumSeconds", System.Convert.ToString(Convert.ToInt64(VELTADORUtility.GetAttributeValue(localElement, "NumSeconds", "0")) + numSecondsQuestion))
                VELTADORUtility.SetAttributeValue(localElement, "NumSecondsTest", System.Convert.ToString(Convert.ToInt64(VELTADORUtility.GetAttributeValue(localElement, "NumSecondsTest", "0")) + numSecondsTest))
                ' Serialized in UTC mode, so a local-kind date is converted to UTC text.
                VELTADORUtility.SetAttributeValue(localElement, "QuestionDate", XmlConvert.ToString(questionDate, Xml.XmlDateTimeSerializationMode.Utc))
                VELTADORUtility.SetAttributeValue(localElement, "UpdateDateModified", System.Convert.ToString(Convert.ToInt32(updateDateModified)))
                ' The UpdateDateModified flag is always written, but TestModify is refreshed only
                ' when that flag is set. Otherwise the earlier TestModify stays.
                If updateDateModified Then
                    VELTADORUtility.SetAttributeValue(localElement, "TestModify", XmlConvert.ToString(Date.UtcNow, Xml.XmlDateTimeSerializationMode.Utc))
                End If

                VELTADORUtility.SetAttributeValue(localElement, "NavigationTime", System.Convert.ToString(Convert.ToInt64(navigationTime)))

                VELTADORUtility.SetAttributeValue(localElement, "SCS", System.Convert.ToString(Convert.ToInt32(saveCompletedStatus)))
                VELTADORUtility.SetAttributeValue(localElement, "IrregularityID", System.Convert.ToString(irregularityId))

                ' Empty or missing HTML removes IC rather than storing an empty value.
                ' GetCachedPage then returns Nothing instead of trying to decode it.
                If Not String.IsNullOrEmpty(itemHtml) Then
                    buffer = VELTADORUtility.CompressString(itemHtml, Me.CompressionMethod)
                    VELTADORUtility.SetAttributeValue(localElement, "IC", System.Convert.ToBase64String(buffer))
                    buffer = Nothing
                Else
                    If localElement.HasAttribute("IC") Then
                        localElement.RemoveAttribute("IC")
                    End If
                End If

                ' Every save resets the used flag, so the next GetCachedPage call reports the new
                ' HTML as unused.
                VELTADORUtility.SetAttributeValue(localElement, "ICU", "0")

                'to be extra careful this happens, the saveCounter determines DB record management and can never be less than 1
                If saveCounter < 1 Then
                    ' Clamps the counter. For example, 0 or -3 is stored as 1.
                    saveCounter = 1
                End If
                VELTADORUtility.SetAttributeValue(localElement, "SaveCounter", System.Convert.ToString(saveCounter))

                'only set completed/modify date if we were told to
                If saveCompletedStatus Then
                    ' When saveCompletedStatus is False, any Completed value already in the file
                    ' is kept.
                    VELTADORUtility.SetAttributeValue(localElement, "Completed", System.Convert.ToString(Convert.ToInt32(completed)))
                End If

                ' With the flag off only SaveRawPercent becomes "0". Earlier RawScore and
                ' PercentScore attributes remain in the document.
                If SaveRawAndPercent Then
                    VELTADORUtility.SetAttributeValue(localElement, "SaveRawPercent", "1")
                    VELTADORUtility.SetAttributeValue(localElement, "RawScore", System.Convert.ToString(rawScore))
                    VELTADORUtility.SetAttributeValue(localElement, "PercentScore", System.Convert.ToString(percentScore))
                Else
                    VELTADORUtility.SetAttributeValue(localElement, "SaveRawPercent", "0")
                End If


                'only save annotations if we're supposed to, and only merge them with existing annotations if there are new annotations to add
                If saveAnnotations AndAlso Not String.IsNullOrEmpty(annotations) Then
                    ' Annotations live in a separate .annotations file beside the .result file.
                    Dim annotationsName As String = Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".annotations"
                    Dim existingAnnotations As System.Xml.XmlDocument = VELTADORUtility.GetSecureResultXmlFile(annotationsName)
                    Dim newAnnotations = New System.Xml.XmlDocument
                    ' LoadXml throws on malformed text. Because annotations are handled before the
                    ' result file is saved, such a failure leaves the .result file unwritten.
                    newAnnotations.LoadXml(annotations)
                    ' A missing annotations file starts as an empty ANS root, so the merge below
                    ' always has a document to add to.
                    If existingAnnotations Is Nothing Then
                        existingAnnotations = New System.Xml.XmlDocument
                        existingAnnotations.LoadXml("<ANS />")
                    End If
                    ' Every child element of the new root is merged, whatever its name.
                    Dim annotationNodes As XmlNodeList = newAnnotations.DocumentElement.SelectNodes("*")
                    For Each annotationElement As XmlElement In annotationNodes
                        Dim urid As String = VELTADORUtility.GetAttributeValue(annotationElement, "urid", "")
                        Dim existingAnnElem As XmlElement = Nothing
                        ' Only AN children are searched, with an ordinal, case-sensitive match on
                        ' urid. A new element without urid gets "", which matches an existing AN
                        ' whose urid attribute is present but empty.
                        For Each candidateNode As XmlNode In existingAnnotations.DocumentElement.SelectNodes("AN")
                            Dim candidateElement As XmlElement = TryCast(candidateNode, XmlElement)
                            If candidateElement IsNot Nothing AndAlso candidateElement.HasAttribute("urid") _
                                AndAlso String.Equals(candidateElement.GetAttribute("urid"), urid, StringComparison.Ordinal) Then
                                existingAnnElem = candidateElement
                                Exit For
                            End If
                        Next
                        ' A deep copy is imported into the target document, because a node owned
                        ' by newAnnotations cannot be appended to or replace nodes in
                        ' existingAnnotations.
                        Dim newAnnElem As XmlElement = existingAnnotations.ImportNode(annotationElement, True)

                        ' Each merged annotation is stamped with the current UTC time, whether it
                        ' is added or replaces one.
                        VELTADORUtility.SetAttributeValue(newAnnElem, "modified", XmlConvert.ToString(Date.UtcNow, Xml.XmlDateTimeSerializationMode.Utc))

                        If existingAnnElem Is Nothing Then
                            existingAnnotations.DocumentElement.AppendChild(newAnnElem)
                        Else
                            ' Replacing keeps the old annotation's position. Unmatched annotations
                            ' go to the end.
                            existingAnnotations.DocumentElement.ReplaceChild(newAnnElem, existingAnnElem)
                        End If
                    Next
                    VELTADORUtility.SaveSecureResultXmlFile(existingAnnotations, annotationsName)
                End If

                'save the result file
                VELTADORUtility.SaveSecureResultXmlFile(resultXml, Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".result")

                ' The dynamic test and report files are written only when supplied. Otherwise any
                ' earlier .dyntest or .dynreport file stays as it was.
                If dynamicTestXml IsNot Nothing Then
                    VELTADORUtility.SaveSecureResultXmlFile(dynamicTestXml, Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".dyntest")
                End If

                If dynamicReportData IsNot Nothing Then
                    VELTADORUtility.SaveSecureBinaryFile(dynamicReportData, Me.ResultsLocation & Me.ResultsPrefix & resultId.ToString & ".dynreport")
                End If


                Return True

            ' Database mode builds a fixed parameter array for one stored-procedure call. Several
            ' inputs map to NULL through sentinel values, as noted at each one.
            Case IStorage.EnumStorageLocation.slDatabase
                ' Holds the root's UTCO attribute as a number when it parses, and stays Nothing
                ' otherwise.
                Dim localCompleteOffset As Integer?
                localCompleteOffset = Nothing
                Dim completeOffsetString As String = String.Empty

                ' (40) gives 41 slots, indexed 0 to 40.
                Dim sqlParams(40) As SqlClient.SqlParameter

                ' The extra slot 41 is for @RescoreResultID. ReDim without Preserve clears the
                ' array, so it must run before any slot is filled.
                If Me.RescoreResultID > 0 Then
                    ReDim sqlParams(41)
                End If

                completeOffsetString = VELTADORUtility.GetAttributeValue(resultXml.DocumentElement, "UTCO", "")
                If Not String.IsNullOrEmpty(completeOffsetString) AndAlso VELTADORUtility.IsStringNumeric(completeOffsetString) Then
                    localCompleteOffset = System.Convert.ToInt32(completeOffsetString)
                End If

                sqlParams(0) = BRIDATOR.Data.SqlHelper.MakeParam("@resultId", SqlDbType.BigInt, 8, resultId)
                ' A negative value, such as -1, sends NULL for @MinutesRemaining.
                If minutesRemaining >= 0 Then
                    sqlParams(1) = BRIDATOR.Data.SqlHelper.MakeParam("@MinutesRemaining", SqlDbType.Int, 4, minutesRemaining)
                Else
                    sqlParams(1) = BRIDATOR.Data.SqlHelper.MakeParam("@MinutesRemaining", SqlDbType.Int, 0, DBNull.Value)
                End If
                sqlParams(2) = BRIDATOR.Data.SqlHelper.MakeParam("@Active", SqlDbType.Bit, 1, active)

                sqlParams(3) = BRIDATOR.Data.SqlHelper.MakeParam("@SaveAnnotations", SqlDbType.Bit, 1, saveAnnotations)
                ' @Annotations is non-null only when saveAnnotations is set and text is supplied.
                ' The flag itself is always sent as @SaveAnnotations.
                If saveAnnotations Then
                    If Not String.IsNullOrEmpty(annotations) Then
                        sqlParams(4) = BRIDATOR.Data.SqlHelper.MakeParam("@Annotations", SqlDbType.NVarChar, annotations.Length, annotations)
                    Else
                        sqlParams(4) = BRIDATOR.Data.SqlHelper.MakeParam("@Annotations", SqlDbType.NVarChar, 0, DBNull.Value)
                    End If
                Else
                    sqlParams(4) = BRIDATOR.Data.SqlHelper.MakeParam("@Annotations", SqlDbType.NVarChar, 0, DBNull.Value)
                End If

                If updateDateModified Then
                    ' Uses local Date.Now, whereas the file branch stamps TestModify with
                    ' Date.UtcNow.
                    sqlParams(5) = BRIDATOR.Data.SqlHelper.MakeParam("@TestModify", SqlDbType.DateTime, 8, Date.Now)
                Else
                    sqlParams(5) = BRIDATOR.Data.SqlHelper.MakeParam("@TestModify", SqlDbType.DateTime, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(currentLocation) Then
                    ' The size is one more than the text length.
                    sqlParams(6) = BRIDATOR.Data.SqlHelper.MakeParam("@CurrentLocation", SqlDbType.VarChar, currentLocation.Length + 1, currentLocation)
                Else
                    sqlParams(6) = BRIDATOR.Data.SqlHelper.MakeParam("@CurrentLocation", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If saveCompletedStatus Then
                    ' When the status is not being saved, @Completed is NULL.
                    sqlParams(7) = BRIDATOR.Data.SqlHelper.MakeParam("@Completed", SqlDbType.Bit, 8, completed)
                Else
                    sqlParams(7) = BRIDATOR.Data.SqlHelper.MakeParam("@Completed", SqlDbType.Bit, 0, DBNull.Value)
                End If

                ' Start counts of zero or less send NULL. The same rule applies to the CBT and PP
                ' counts below.
                If startNumber > 0 Then
                    sqlParams(8) = BRIDATOR.Data.SqlHelper.MakeParam("@NumStarts", SqlDbType.SmallInt, 2, startNumber)
                Else
                    sqlParams(8) = BRIDATOR.Data.SqlHelper.MakeParam("@NumStarts", SqlDbType.SmallInt, 0, DBNull.Value)
                End If

                If cbtStartNumber > 0 Then
                    sqlParams(9) = BRIDATOR.Data.SqlHelper.MakeParam("@NumCBTStarts", SqlDbType.SmallInt, 2, cbtStartNumber)
                Else
                    sqlParams(9) = BRIDATOR.Data.SqlHelper.MakeParam("@NumCBTStarts", SqlDbType.SmallInt, 0, DBNull.Value)
                End If

                If ppStartNumber > 0 Then
                    sqlParams(10) = BRIDATOR.Data.SqlHelper.MakeParam("@NumPPStarts", SqlDbType.SmallInt, 2, ppStartNumber)
                Else
                    sqlParams(10) = BRIDATOR.Data.SqlHelper.MakeParam("@NumPPStarts", SqlDbType.SmallInt, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(validationGuid) Then
                    ' New Guid(String) throws a FormatException for text that is not a GUID. This
                    ' branch therefore needs a parseable value, while the file branch stores any
                    ' text.
                    sqlParams(11) = BRIDATOR.Data.SqlHelper.MakeParam("@ValidationGuid", SqlDbType.UniqueIdentifier, 16, New System.Guid(validationGuid))
                Else
                    sqlParams(11) = BRIDATOR.Data.SqlHelper.MakeParam("@ValidationGuid", SqlDbType.UniqueIdentifier, 0, DBNull.Value)
                End If

                Dim versionValue As String
                ' Version is read from the root element, not from Local.
                If resultXml IsNot Nothing AndAlso resultXml.DocumentElement.GetAttributeNode("Version") IsNot Nothing Then
                    versionValue = resultXml.DocumentElement.GetAttribute("Version")
                    sqlParams(12) = BRIDATOR.Data.SqlHelper.MakeParam("@Version", SqlDbType.VarChar, versionValue.Length + 1, versionValue)
                Else
                    sqlParams(12) = BRIDATOR.Data.SqlHelper.MakeParam("@Version", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                Dim uirf As String
                ' @UseInReportsFlag defaults to 1 when UIRF is absent or not numeric. A numeric
                ' value such as "0" goes through ToInt16 and is passed as 0.
                If resultXml IsNot Nothing AndAlso resultXml.DocumentElement.GetAttributeNode("UIRF") IsNot Nothing Then
                    uirf = resultXml.DocumentElement.GetAttribute("UIRF")
                    If VELTADORUtility.IsStringNumeric(uirf) Then
                        sqlParams(13) = BRIDATOR.Data.SqlHelper.MakeParam("@UseInReportsFlag", SqlDbType.Bit, 1, System.Convert.ToInt16(uirf))
                    Else
                        sqlParams(13) = BRIDATOR.Data.SqlHelper.MakeParam("@UseInReportsFlag", SqlDbType.Bit, 1, 1)
                    End If
                Else
                    sqlParams(13) = BRIDATOR.Data.SqlHelper.MakeParam("@UseInReportsFlag", SqlDbType.Bit, 1, 1)
                End If

                ' Serializes and compresses the whole result document, including the GUID rotation
                ' done above.
                buffer = VELTADORUtility.GetResultXMLByteArray(resultXml, Me.CompressionMethod)
                sqlParams(14) = BRIDATOR.Data.SqlHelper.MakeParam("@ResultXML", SqlDbType.Image, buffer.Length, buffer)
                buffer = Nothing

                ' Item HTML is sent compressed, or as NULL when empty. The database side then owns
                ' the cache read back by GetCachedPage.
                If Not String.IsNullOrEmpty(itemHtml) Then
                    buffer = VELTADORUtility.CompressString(itemHtml, Me.CompressionMethod)
                    sqlParams(15) = BRIDATOR.Data.SqlHelper.MakeParam("@ItemHTMLBin", SqlDbType.Image, buffer.Length, buffer)
                    buffer = Nothing
                Else
                    sqlParams(15) = BRIDATOR.Data.SqlHelper.MakeParam("@ItemHTMLBin", SqlDbType.Image, 0, DBNull.Value)
                End If

                'to be extra careful this happens, the saveCounter determines DB record management and can never be less than 1
                If saveCounter < 1 Then
                    ' Same clamp as the file branch: values below 1 become 1.
                    saveCounter = 1
                End If
                sqlParams(16) = BRIDATOR.Data.SqlHelper.MakeParam("@SaveCounter", SqlDbType.Int, 4, saveCounter)

                sqlParams(17) = BRIDATOR.Data.SqlHelper.MakeParam("@NumQuestions", SqlDbType.Int, 4, numQuestions)
                sqlParams(18) = BRIDATOR.Data.SqlHelper.MakeParam("@NumComplete", SqlDbType.Int, 4, numComplete)
                sqlParams(19) = BRIDATOR.Data.SqlHelper.MakeParam("@NumQuestionsVisited", SqlDbType.Int, 4, numQuestionsVisited)
                ' Sent as the per-call value. Any accumulation is left to the stored procedure,
                ' unlike the file branch, which adds to the stored total.
                sqlParams(20) = BRIDATOR.Data.SqlHelper.MakeParam("@NumSecondsQuestion", SqlDbType.BigInt, 8, numSecondsQuestion)

                ' Date.MinValue means "no question date" and is sent as NULL.
                If questionDate = Date.MinValue Then
                    sqlParams(21) = BRIDATOR.Data.SqlHelper.MakeParam("@QuestionDate", SqlDbType.DateTime, 0, DBNull.Value)
                Else
                    sqlParams(21) = BRIDATOR.Data.SqlHelper.MakeParam("@QuestionDate", SqlDbType.DateTime, 8, questionDate)
                End If

                sqlParams(22) = BRIDATOR.Data.SqlHelper.MakeParam("@ResetResult", SqlDbType.Bit, 1, resetResult)

                ' @TimeFactor is Decimal(18,2), so the value keeps two decimal places. A negative
                ' timeFactor sends NULL.
                sqlParams(23) = New SqlClient.SqlParameter With {
                .ParameterName = "@TimeFactor",
                .SqlDbType = SqlDbType.Decimal,
                .Precision = 18,
                .Scale = 2,
                .Direction = ParameterDirection.Input
            }
                If timeFactor >= 0 Then
                    sqlParams(23).Value = timeFactor
                Else
                    sqlParams(23).Value = DBNull.Value
                End If

                ' NULL when UTCO was missing or not numeric.
                If Not localCompleteOffset.HasValue Then
                    sqlParams(24) = BRIDATOR.Data.SqlHelper.MakeParam("@CompleteDateOffset", SqlDbType.Int, 0, DBNull.Value)
                Else
                    sqlParams(24) = BRIDATOR.Data.SqlHelper.MakeParam("@CompleteDateOffset", SqlDbType.Int, 4, localCompleteOffset)
                End If

                If Not String.IsNullOrEmpty(answers) Then
                    sqlParams(25) = BRIDATOR.Data.SqlHelper.MakeParam("@Answers", SqlDbType.VarChar, answers.Length, answers)
                Else
                    sqlParams(25) = BRIDATOR.Data.SqlHelper.MakeParam("@Answers", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(currentNumber) Then
                    sqlParams(26) = BRIDATOR.Data.SqlHelper.MakeParam("@CurrentNumber", SqlDbType.VarChar, currentNumber.Length, currentNumber)
                Else
                    ' @CurrentNumber gets an empty string rather than NULL, unlike the
                    ' neighbouring optional strings.
                    sqlParams(26) = BRIDATOR.Data.SqlHelper.MakeParam("@CurrentNumber", SqlDbType.VarChar, 0, "")
                End If
                If Not String.IsNullOrEmpty(navigateTo) Then
                    sqlParams(27) = BRIDATOR.Data.SqlHelper.MakeParam("@NavigateTo", SqlDbType.VarChar, navigateTo.Length, navigateTo)
                Else
                    sqlParams(27) = BRIDATOR.Data.SqlHelper.MakeParam("@NavigateTo", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                If Not String.IsNullOrEmpty(currentNavigate) Then
                    sqlParams(28) = BRIDATOR.Data.SqlHelper.MakeParam("@CurrentNav", SqlDbType.VarChar, currentNavigate.Length, currentNavigate)
                Else
                    sqlParams(28) = BRIDATOR.Data.SqlHelper.MakeParam("@CurrentNav", SqlDbType.VarChar, 0, DBNull.Value)
                End If

                sqlParams(29) = BRIDATOR.Data.SqlHelper.MakeParam("@CurrentAnswered", SqlDbType.Bit, 1, currentAnswered)

                ' The dynamic test XML is serialized and compressed the same way as the result
                ' XML, or sent as NULL.
                If dynamicTestXml Is Nothing Then
                    sqlParams(30) = BRIDATOR.Data.SqlHelper.MakeParam("@DynamicTestXML", SqlDbType.VarBinary, 0, DBNull.Value)
                Else
                    buffer = VELTADORUtility.GetResultXMLByteArray(dynamicTestXml, Me.CompressionMethod)
                    sqlParams(30) = BRIDATOR.Data.SqlHelper.MakeParam("@DynamicTestXML", SqlDbType.VarBinary, buffer.Length, buffer)
                    buffer = Nothing
                End If

                If dynamicReportData Is Nothing Then
                    sqlParams(31) = BRIDATOR.Data.SqlHelper.MakeParam("@DynamicReportData", SqlDbType.VarBinary, 0, DBNull.Value)
                Else
                    sqlParams(31) = BRIDATOR.Data.SqlHelper.MakeParam("@DynamicReportData", SqlDbType.VarBinary, dynamicReportData.Length, dynamicReportData)
                End If

                ' Zero means "not set" for both @LastModification and @NavigationTime, and sends
                ' NULL.
                If lastModificationApplied = 0 Then
                    sqlParams(32) = BRIDATOR.Data.SqlHelper.MakeParam("@LastModification", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    sqlParams(32) = BRIDATOR.Data.SqlHelper.MakeParam("@LastModification", SqlDbType.BigInt, 8, lastModificationApplied)
                End If

                If navigationTime = 0 Then
                    sqlParams(33) = BRIDATOR.Data.SqlHelper.MakeParam("@NavigationTime", SqlDbType.BigInt, 0, DBNull.Value)
                Else
                    sqlParams(33) = BRIDATOR.Data.SqlHelper.MakeParam("@NavigationTime", SqlDbType.BigInt, 8, navigationTime)
                End If

                sqlParams(34) = BRIDATOR.Data.SqlHelper.MakeParam("@NumSecondsTest", SqlDbType.BigInt, 8, numSecondsTest)

                Dim uiri As String
                If resultXml IsNot Nothing AndAlso resultXml.DocumentElement.GetAttributeNode("UIRI") IsNot Nothing Then
                    uiri = resultXml.DocumentElement.GetAttribute("UIRI")
                    If VELTADORUtility.IsStringNumeric(uiri) Then
                        ' UIRI goes through ToInt16 even though the parameter is BigInt. A value
                        ' outside the Int16 range, such as "40000", throws an OverflowException.
                        ' Absent or non-numeric UIRI sends 0.
                        sqlParams(35) = BRIDATOR.Data.SqlHelper.MakeParam("@UseInReportIssues", SqlDbType.BigInt, 8, System.Convert.ToInt16(uiri))
                    Else
                        sqlParams(35) = BRIDATOR.Data.SqlHelper.MakeParam("@UseInReportIssues", SqlDbType.BigInt, 8, 0)
                    End If
                Else
                    sqlParams(35) = BRIDATOR.Data.SqlHelper.MakeParam("@UseInReportIssues", SqlDbType.BigInt, 8, 0)
                End If
                sqlParams(36) = BRIDATOR.Data.SqlHelper.MakeParam("@SaveEndOfTestUTC", SqlDbType.Bit, 8, setTrueEndOfTest)

                ' Decimal(18,10) leaves 8 digits before the point. The scores are NULL unless
                ' SaveRawAndPercent is set.
                sqlParams(37) = New SqlClient.SqlParameter With {
                    .ParameterName = "@RawScore",
                    .SqlDbType = SqlDbType.Decimal,
                    .Precision = 18,
                    .Scale = 10,
                    .Direction = ParameterDirection.Input
                }
                If SaveRawAndPercent Then
                    sqlParams(37).Value = rawScore
                Else
                    sqlParams(37).Value = DBNull.Value
                End If

                sqlParams(38) = New SqlClient.SqlParameter With {
                    .ParameterName = "@PercentScore",
                    .SqlDbType = SqlDbType.Decimal,
                    .Precision = 18,
                    .Scale = 10,
                    .Direction = ParameterDirection.Input
                }
                If SaveRawAndPercent Then
                    sqlParams(38).Value = percentScore
                Else
                    sqlParams(38).Value = DBNull.Value
                End If

                sqlParams(39) = BRIDATOR.Data.SqlHelper.MakeParam("@ExternalScoring", SqlDbType.Bit, 1, externalScoring)

                ' A Short used as a condition is True when nonzero. So 0 sends NULL, and any other
                ' value, including a negative one, is passed through.
                If irregularityId Then
                    sqlParams(40) = BRIDATOR.Data.SqlHelper.MakeParam("@VELTADORIrregularityID", SqlDbType.SmallInt, 2, irregularityId)
                Else
                    sqlParams(40) = BRIDATOR.Data.SqlHelper.MakeParam("@VELTADORIrregularityID", SqlDbType.SmallInt, 0, DBNull.Value)
                End If

                ' The rescore id picks the procedure. At zero or below, the 41-element array goes
                ' to the result save. Above zero, slot 41, allocated by the ReDim earlier, is
                ' filled and the rescore procedure runs instead.
                If Me.RescoreResultID <= 0 Then
                    BRIDATOR.Data.SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Result_Save_09", sqlParams)
                Else
                    sqlParams(41) = BRIDATOR.Data.SqlHelper.MakeParam("@RescoreResultID", SqlDbType.BigInt, 8, Me.RescoreResultID)
                    BRIDATOR.Data.SqlHelper.ExecuteNonQuery(Me.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Rescore_Save_05", sqlParams)
                End If

                ' Returns True once ExecuteNonQuery completes. Exceptions from it are not caught
                ' here.
                Return True

        End Select

    End Function

End Class
