Imports System.IO
Imports System.Text
Imports System.Xml
Imports BRIDATOR.Data
Imports VELTADOR.Storage
Imports Xunit

''' <summary>
''' Storage in files mode: resources from a .res container, result files, comments and the
''' result transform. Each test works in its own folder, which the storage reaches through
''' the backslash paths it builds (MONO_IOMAP=all).
''' </summary>
Public Class StorageTests
    Implements IDisposable

    ''' <summary>
    ''' This key is written into the container header under "ek". WriteContainer also derives each
    ''' block's Blowfish key from it, so both have to match for the storage to read anything.
    ''' </summary>
    Private Const EncryptionKey As String = "CONTAINERKEY"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh folder. The random
    ''' suffix keeps parallel runs apart.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "storage-tests-" & Guid.NewGuid().ToString("N"))

    Private Const TestXml As String =
        "<Result Name=""FORM1"" LanguagesSupported=""ENU"">" &
        "<Test LanguagesSupported=""ENU"" />" &
        "<Props>" &
        "<Group Key=""1"" Name=""FORM1"" />" &
        "<Group Key=""10"" Parent=""1"" OT=""2"" Name=""S1"" MaxTime=""600"" TimeRemaining=""600"" />" &
        "<Item Key=""101"" Parent=""10"" OT=""4"" Name=""Q1"" URID=""CONT/Q1"" />" &
        "<Item Key=""102"" Parent=""10"" OT=""4"" Name=""Q2"" URID=""CONT/Q2"" />" &
        "<Item Key=""103"" Parent=""10"" OT=""4"" Name=""Q3"" URID=""CONT/Q3"" />" &
        "<Item Key=""900"" Parent=""1"" OT=""8"" Name=""SCORE"" URID=""CONT/SCORE"" />" &
        "</Props><Report /></Result>"

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the .res, .result, .starts and .comments files the
        ' tests leave behind.
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Resources and results both point at the test folder in files mode, so the containers written
    ''' here and the result files a test saves sit side by side.
    ''' </summary>
    Private Function NewStorage() As Storage
        Dim store As New Storage()
        store.IgnoreCache = True
        store.ProgramID = 7
        store.ResourcesType = IStorage.EnumStorageLocation.slFiles
        store.ResourcesLocation = folder
        store.ResultsType = IStorage.EnumStorageLocation.slFiles
        store.ResultsLocation = folder
        Return store
    End Function

#Region "Container"

    ''' <summary>One index entry: name, type and the block as it is before compression and encryption.</summary>
    Private Class Entry
        Public Name As String
        Public Type As TypeInfo.EnumResourceTypes
        Public Block As Byte()
    End Class

    ''' <summary>
    ''' The first long, 8, points past the two leading longs to where the text is put. The second
    ''' long is the text's length in bytes.
    ''' </summary>
    Private Shared Function StringBlock(text As String) As Byte()
        Dim buffer As ManagedBuffer = BufferManagement.OpenBuffer(Nothing)
        ' UTF-16 doubles the count, so "Q1" gives a length of 4, not 2.
        Dim data As Byte() = Encoding.Unicode.GetBytes(text)
        BufferManagement.PutLong(buffer, 8)
        BufferManagement.PutLong(buffer, data.Length)
        BufferManagement.Put_Buffer(buffer, data.Length, data)
        Return Used(buffer)
    End Function

    ''' <summary>
    ''' The properties arrive as a flat name, value, name, value list, so the count written is half
    ''' its length: {"ItemType", "MultipleChoice", "Name", "Q1"} gives 2. The property bytes follow
    ''' the fixed header at offset 38, so 38 has to equal that header's length.
    ''' </summary>
    Private Shared Function ElementBlock(properties As String(), data As String) As Byte()
        Dim props As ManagedBuffer = BufferManagement.OpenBuffer(Nothing)
        For Each value As String In properties
            BufferManagement.PutVariant(props, value)
        Next
        Dim propBytes As Byte() = Used(props)
        Dim dataBytes As Byte() = Encoding.Unicode.GetBytes(data)
        Dim buffer As ManagedBuffer = BufferManagement.OpenBuffer(Nothing)
        ' General properties, then empty custom and display properties, then the data block.
        BufferManagement.PutInteger(buffer, CShort(properties.Length \ 2))
        BufferManagement.PutLong(buffer, 38)
        BufferManagement.PutLong(buffer, propBytes.Length)
        ' The custom and display sections are empty. Each points at where the data starts, with
        ' length 0, so a reader finds nothing there.
        For i As Integer = 1 To 2
            BufferManagement.PutInteger(buffer, 0S)
            BufferManagement.PutLong(buffer, 38 + propBytes.Length)
            BufferManagement.PutLong(buffer, 0)
        Next
        ' With nothing in the two empty sections, the data sits straight after the general
        ' properties, at 38 plus their length.
        BufferManagement.PutLong(buffer, 38 + propBytes.Length)
        BufferManagement.PutLong(buffer, dataBytes.Length)
        BufferManagement.Put_Buffer(buffer, propBytes.Length, propBytes)
        BufferManagement.Put_Buffer(buffer, dataBytes.Length, dataBytes)
        Return Used(buffer)
    End Function

    Private Shared Function MediaBlock(data As Byte()) As Byte()
        Dim buffer As ManagedBuffer = BufferManagement.OpenBuffer(Nothing)
        ' The media is typed as emtOther. The raw bytes follow last, preceded by their length.
        BufferManagement.PutInteger(buffer, CShort(TypeInfo.EnumMediaTypes.emtOther))
        BufferManagement.PutLong(buffer, 2)
        BufferManagement.PutLong(buffer, 2)
        BufferManagement.PutInteger(buffer, 0S)
        BufferManagement.PutBoolean(buffer, False)
        BufferManagement.PutLong(buffer, 22)
        BufferManagement.PutLong(buffer, data.Length)
        BufferManagement.Put_Buffer(buffer, data.Length, data)
        Return Used(buffer)
    End Function

    ''' <summary>
    ''' SeekBufferPos is the write position, so only the bytes actually written are copied and any
    ''' spare capacity in the buffer is dropped. An unwritten buffer gives an empty array.
    ''' </summary>
    Private Shared Function Used(buffer As ManagedBuffer) As Byte()
        Dim bytes(BufferManagement.SeekBufferPos(buffer) - 1) As Byte
        Array.Copy(BufferManagement.GetBuffer(buffer), bytes, bytes.Length)
        Return bytes
    End Function

    ''' <summary>
    ''' Writes a version 1.2 container: scrambled header naming GZip and Blowfish, resource
    ''' header, index, then each block (media is encrypted only, the rest compressed first),
    ''' encrypted with the key the storage derives from the block's file offset.
    ''' </summary>
    Private Sub WriteContainer(name As String, entries As Entry())
        Dim header As ManagedBuffer = BufferManagement.OpenBuffer(Nothing)
        BufferManagement.PutFixedLengthString(header, "ITSFFRES")
        BufferManagement.PutInteger(header, 1S)
        BufferManagement.PutInteger(header, 2S)
        BufferManagement.PutLong(header, 0)
        ' Three name/value pairs follow: compression, encryption method and key. That makes six
        ' variants.
        BufferManagement.PutLong(header, 3)
        For Each value As String In New String() {"cm", "GZip", "em", "Blowfish", "ek", EncryptionKey}
            BufferManagement.PutVariant(header, value)
        Next
        ' The header is padded to 512 bytes before being read as a standard header. It is then
        ' scrambled by EncryptITSHeader and written out again in its new form.
        Dim headerBytes(511) As Byte
        Array.Copy(Used(header), headerBytes, BufferManagement.SeekBufferPos(header))
        Dim standard As TypeInfo.TypeBRIDATORStandardHeader = TypeInfo.Get_ITStandardHeader(BufferManagement.OpenBuffer(headerBytes))
        EncryptionHelper.EncryptITSHeader(standard)
        header = BufferManagement.OpenBuffer(Nothing)
        TypeInfo.Put_ITStandardHeader(header, standard)

        Dim index As ManagedBuffer = BufferManagement.OpenBuffer(Nothing)
        BufferManagement.PutLong(index, entries.Length)
        BufferManagement.PutFixedLengthString(index, name.PadRight(128))
        ' The test later expects store.Version to be 3, the value written here.
        BufferManagement.PutInteger(index, 3S)
        Dim blocks As New MemoryStream()
        ' Offsets count from the start of the index. The index takes 134 bytes plus 141 per entry,
        ' so with three entries the first block sits at 557.
        Dim offset As Integer = 134 + 141 * entries.Length
        For Each e As Entry In entries
            Dim block As Byte() = e.Block
            ' Media goes in uncompressed; every other type is compressed with GZip before
            ' encryption.
            If e.Type <> TypeInfo.EnumResourceTypes.rtMedia Then block = Compression.Compress(block, "GZip")
            ' The key string is the block's offset plus the 512-byte header. For the first of
            ' three entries that is "1069", so a block moved elsewhere would not decrypt.
            block = Encryption.Encrypt(block, "Blowfish", EncryptionHelper.GetMultiPartEncryptionKey(CStr(offset + 512), EncryptionKey))
            ' Names are stored upper-case and padded to 120 characters, followed by the
            ' 11-character version and language field. That field plus the type, offset and length
            ' make up the 141 bytes per entry.
            BufferManagement.PutFixedLengthString(index, e.Name.ToUpperInvariant().PadRight(120) & "1.000   ENU")
            BufferManagement.PutInteger(index, CShort(e.Type))
            BufferManagement.PutLong(index, offset)
            BufferManagement.PutLong(index, block.Length)
            blocks.Write(block, 0, block.Length)
            ' The offset advances by the encrypted length, so the next entry's offset and key
            ' match where its block really lands.
            offset += block.Length
        Next

        Using file As New FileStream(Path.Combine(folder, name & ".res"), FileMode.Create)
            ' The parts are written in order: header, index, then blocks. The index offsets assume
            ' exactly this layout.
            For Each part As Byte() In New Byte()() {Used(header), Used(index), blocks.ToArray()}
                file.Write(part, 0, part.Length)
            Next
        End Using
    End Sub

#End Region

    <Fact>
    Public Sub ResourcesAreReadFromTheContainer()
        Dim picture As Byte() = {137, 80, 78, 71, 1, 2, 3, 4}
        WriteContainer("CONT", {
            New Entry With {.Name = "_PublishTestXML_FORM1", .Type = TypeInfo.EnumResourceTypes.rtStringResource, .Block = StringBlock(TestXml)},
            New Entry With {.Name = "Q1", .Type = TypeInfo.EnumResourceTypes.rtElement, .Block = ElementBlock({"ItemType", "MultipleChoice", "Name", "Q1"}, "<STEM>Which?</STEM>")},
            New Entry With {.Name = "logo.png", .Type = TypeInfo.EnumResourceTypes.rtMedia, .Block = MediaBlock(picture)}})
        Dim store As Storage = NewStorage()

        Dim test As New XmlDocument()
        ' GetTest finds the string resource named "_PublishTestXML_FORM1" in CONT.res. The item
        ' count of 4 includes the OT 8 score item as well as Q1 to Q3.
        test.LoadXml(store.GetTest("CONT", "FORM1"))
        Assert.Equal(4, test.SelectNodes("Result/Props/Item").Count)
        Assert.Equal(3S, store.Version)

        ' The URID "CONT/Q1" names the container and then the entry. The element's general
        ' properties become attributes, and its data block becomes the text.
        Dim item As XmlDocument = store.GetItem("CONT/Q1", "ENU")
        Assert.Equal("MultipleChoice", item.DocumentElement.GetAttribute("ItemType"))
        Assert.Equal("<STEM>Which?</STEM>", item.DocumentElement.InnerText)

        ' The media entry is only encrypted, so GetMedia must hand back exactly the bytes that
        ' were stored.
        Assert.Equal(picture, store.GetMedia("CONT/logo.png", "ENU", False))
        ' A name missing from the index surfaces as FileNotFoundException.
        Assert.Throws(Of FileNotFoundException)(Sub() store.GetItem("CONT/Q9", "ENU"))
    End Sub

    <Fact>
    Public Sub ResultIsWrittenEncryptedAndReadBack()
        Dim store As Storage = NewStorage()
        Dim result As New XmlDocument()
        result.LoadXml("<Result><Props><Item Key=""101"" Name=""Q1"" ans=""2"" /></Props></Result>")

        ' Among the values saved are the validation guid "GUID-1" and a save counter of 3. Both
        ' are checked after reading back.
        Assert.True(store.SaveResultXml(42, result, "", 50, "Q1", True, 1S, 0S, 0S, False, "", False, False, True, "GUID-1", 3, 4, 1, 1, 30L,
                                        Date.UtcNow, False, 1.0, "", "1", "", "", True, Nothing, Nothing, 0L, 0L, 30L, False, False, 0D, 0D, False, 0S))
        Dim file As String = Path.Combine(folder, "42.result")
        Assert.True(IO.File.Exists(file))
        ' This only shows that the text "ValidationGuid" does not appear as UTF-8 in the file.
        Assert.DoesNotContain("ValidationGuid", Encoding.UTF8.GetString(IO.File.ReadAllBytes(file)))

        ' These locals receive GetResult's ByRef outputs. Only the answer, the validation guid and
        ' the save counter are asserted.
        Dim active As Boolean, startNumber, cbtStartNumber, ppStartNumber As Short, retrieveAnnotations, sessionComplete, sessionPaused, expire, scoringComplete As Boolean
        Dim annotations, validationGuid, backgroundSaveXml, startGuid, lastValidationGuid, answers, navigateTo As String
        Dim saveCounter As Integer, configurableTools, enabledTools As Long, testModify As Date, dynamicTestXml, modificationsXml As XmlDocument
        Dim dynamicReportData As Byte(), timeFactor As Double
        Dim readBack As XmlDocument = store.GetResult(42, active, startNumber, cbtStartNumber, ppStartNumber, retrieveAnnotations, annotations, sessionComplete,
                                                      validationGuid, False, saveCounter, backgroundSaveXml, configurableTools, enabledTools, testModify, startGuid,
                                                      lastValidationGuid, sessionPaused, answers, navigateTo, dynamicTestXml, dynamicReportData, timeFactor,
                                                      modificationsXml, expire, scoringComplete)

        Assert.Equal("2", readBack.SelectSingleNode("Result/Props/Item[@Name='Q1']/@ans").Value)
        Assert.Equal("GUID-1", validationGuid)
        Assert.Equal(3, saveCounter)
    End Sub

    ''' <summary>
    ''' The two forms name the server and database with different keywords. The property must return
    ''' either one unchanged.
    ''' </summary>
    <Theory>
    <InlineData("Data Source=db;Initial Catalog=Content")>
    <InlineData("Server=db;Database=Content")>
    Public Sub ResourcesConnectionStringIsKeptAsGiven(connectionString As String)
        Dim store As Storage = NewStorage()
        store.ResourcesLocation = connectionString

        Assert.Equal(connectionString, store.ResourcesLocation)
    End Sub

    ''' <summary>A background save completes with a blank document and leaves the stored result to SaveBackgroundData.</summary>
    <Fact>
    Public Sub BlankResultCompletesWithoutWritingTheResult()
        ' Files mode: CompleteResult returns True for an empty document without creating
        ' 42.result.
        Assert.True(NewStorage().CompleteResult(42, New XmlDocument(), False, "GUID-1", False, "", "Q1", True, Nothing, Nothing, "", 0L, 5L, 5L, False, False, 0D, 0D, False, 0S, 3, 1, 1))
        Assert.False(IO.File.Exists(Path.Combine(folder, "42.result")))

        ' Database mode: the procedure is registered with no result tables. The call must still
        ' succeed, and pass DBNull as ResultXML rather than an empty document.
        Using database As New SqlServer.StandIn.SqlServer()
            database.AddProcedure("dbo.VELTADOR_Result_Complete_10")
            Dim store As Storage = NewStorage()
            store.ResultsType = IStorage.EnumStorageLocation.slDatabase
            store.ResultsLocation = database.ConnectionString

            Assert.True(store.CompleteResult(42, New XmlDocument(), False, "", False, "", "Q1", True, Nothing, Nothing, "", 0L, 5L, 5L, False, False, 0D, 0D, False, 0S, 3, 1, 1))
            Assert.Equal(DBNull.Value, database.LastCall("VELTADOR_Result_Complete_10")("ResultXML"))
        End Using
    End Sub

    Private Shared Sub SaveStart(store As Storage, agentString As String)
        Dim result As New XmlDocument()
        result.LoadXml("<Result />")
        ' Only the agent string varies between callers. The result id is always 42, so each call
        ' targets the same result files.
        store.SaveStartRecord(42, 1S, "IE", "11", "Windows", "1024x768", 32S, "ENU", "", "", "", 0L, result, "", 1, "GUID-1", Date.MinValue, "1", agentString, 0, 0L)
    End Sub

    <Fact>
    Public Sub StartIsRecordedWithoutAnAgentString()
        ' A Nothing agent string must not stop the start record from being written to 42.starts.
        SaveStart(NewStorage(), Nothing)

        Assert.True(IO.File.Exists(Path.Combine(folder, "42.starts")))
    End Sub

    <Fact>
    Public Sub ResultFileIsFreeAfterAFailedWrite()
        Dim store As Storage = NewStorage()
        ' The "later" folder does not exist yet, so the first write fails with an IOException.
        store.ResultsLocation = Path.Combine(folder, "later")
        Dim failed As New Threading.ManualResetEvent(False), done As New Threading.ManualResetEvent(False)
        ' The failing writer's thread lives on, as a pooled thread would, while a second start writes.
        Dim writer As New Threading.Thread(Sub()
                                               Try
                                                   SaveStart(store, "Mozilla")
                                               Catch ex As IOException
                                               End Try
                                               ' The thread signals the failure, then stays alive
                                               ' on done, so anything it still holds is not
                                               ' released by the thread ending.
                                               failed.Set()
                                               done.WaitOne()
                                           End Sub) With {.IsBackground = True}
        writer.Start()
        failed.WaitOne()
        ' Creating the folder only after the failure lets the second write succeed, provided the
        ' failed one left the file free.
        Directory.CreateDirectory(Path.Combine(folder, "later"))
        Dim second As New Threading.Thread(Sub()
                                               Try
                                                   SaveStart(store, "Mozilla")
                                               Catch ex As Exception
                                               End Try
                                           End Sub) With {.IsBackground = True}
        second.Start()
        Try
            ' If the failed write still held the file, the second start would not finish within 5
            ' seconds and the join would fail.
            Assert.True(second.Join(5000))
        Finally
            ' The Finally releases the first thread even when the join assertion fails.
            done.Set()
        End Try
        Assert.True(IO.File.Exists(Path.Combine(folder, "later", "42.result")))
    End Sub

    <Fact>
    Public Sub CommentsAreSavedAndReadBackPerItem()
        Dim store As Storage = NewStorage()
        store.SaveComment(42, "Q1", "1001", "Option B is ambiguous", "GUID-1")
        ' The Q2 comment is saved with "0", which reads back as DBNull in PublishingKey.
        store.SaveComment(42, "Q2", "0", "Typo in the stem", "GUID-1")

        Dim rows As DataRowCollection = store.GetItemComments(42, "Q2").Tables(0).Rows
        Assert.Equal(1, rows.Count)
        Assert.Equal("Typo in the stem", rows(0)("Comment"))
        Assert.Equal(DBNull.Value, rows(0)("PublishingKey"))
        ' Nothing as the item name returns every comment for the result, both Q1 and Q2.
        Assert.Equal(2, store.GetItemComments(42, Nothing).Tables(0).Rows.Count)
        Assert.True(IO.File.Exists(Path.Combine(folder, "42.comments")))
    End Sub

    <Fact>
    Public Sub TestIsTransformedIntoAResult()
        Dim test As New XmlDocument()
        test.LoadXml(TestXml)
        Dim result As XmlDocument = Nothing

        ' "Q2" is the item left out and 1.5 is the time factor. So Q1 and Q3 remain, numbered 1
        ' and 2, and the root group's LastSeq is 2.
        VELTADORUtility.CreateResultXml(test.CreateNavigator(), result, NewStorage(), "CONT/FORM1", "ENU", "Q2", 1.5, 1, False, Nothing, 0, 0, 0, 1, 0, Nothing, 0, 0, "")

        Dim items As XmlNodeList = result.SelectNodes("Result/Props/Item[@OT='4']")
        Assert.Equal({"Q1", "Q3"}, items.Cast(Of XmlElement)().Select(Function(e) e.GetAttribute("Name")).ToArray())
        Assert.Equal({"1", "2"}, items.Cast(Of XmlElement)().Select(Function(e) e.GetAttribute("Seq")).ToArray())
        Assert.Equal("2", result.SelectSingleNode("Result/Props/Group[not(@Parent)]/@LastSeq").Value)
        ' The section's MaxTime of 600 is scaled by 1.5 to 900.
        Assert.Equal("900", result.SelectSingleNode("Result/Props/Group[@Name='S1']/@MaxTime").Value)
        ' The Test element of the form does not carry over into the result.
        Assert.Null(result.SelectSingleNode("Result/Test"))
    End Sub

End Class
