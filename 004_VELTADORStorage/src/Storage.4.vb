' Writes test-result data to storage through stored procedures on the results database.
' UpdateRescoreContainerXml sends a rescore container document along with result, form and version
' details. The short SaveStartRecord overload fills in fixed values and hands off to a fuller
' overload.
Imports BRIDATOR.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports VELTADOR.Storage.StorageService
Imports System.Web.HttpContext
Imports Newtonsoft.Json
Imports ITS.Enterprise

Partial Public Class Storage

    Inherits IStorage

    ''' <summary>
    ''' Update Rescore Container XmL
    ''' </summary>
    ''' <param name="resultId"></param>
    ''' <param name="resultXml"></param>
    ''' <param name="formId"></param>
    ''' <param name="containerXml"></param>
    Public Overrides Sub UpdateRescoreContainerXml(ByVal resultId As Long, ByVal resultXml As XmlDocument, ByVal formId As Long, ByVal containerXml As XmlDocument)

        ' Five slots, indices 0 to 4, are all filled below before the call, and the stored
        ' procedure gets them in this order.
        Dim parameters(4) As SqlParameter

        ' Only database storage is handled, so any other ResultsType makes this method return
        ' without writing or raising an error.
        Select Case MyBase.ResultsType

            Case EnumStorageLocation.slDatabase

                ' When no container document is passed, nothing is sent, so callers can pass
                ' Nothing to skip the update.
                If containerXml IsNot Nothing Then
                    parameters(0) = SqlHelper.MakeParam("@ResultID", SqlDbType.BigInt, 8, resultId)
                    parameters(1) = SqlHelper.MakeParam("@RescoreResultID", SqlDbType.BigInt, 8, RescoreResultID)
                    ' The version comes from the root element of the result document, not from the
                    ' container document.
                    Dim strVersion As String = resultXml.DocumentElement.GetAttribute("Version")
                    parameters(2) = SqlHelper.MakeParam("@Version", SqlDbType.VarChar, strVersion.Length + 1, strVersion)
                    parameters(3) = SqlHelper.MakeParam("@FormID", SqlDbType.BigInt, 8, formId)
                    Dim strContainer As String = containerXml.OuterXml
                    ' The parameter size is set to the string length so the whole serialized
                    ' container fits in the VarChar value.
                    parameters(4) = SqlHelper.MakeParam("@ContainerXML", SqlDbType.VarChar, strContainer.Length, strContainer)
                    ' The returned dataset is not kept, because the call is made only for its
                    ' effect on the database.
                    SqlHelper.ExecuteDataset(MyBase.ResultsLocation, CommandType.StoredProcedure, "dbo.VELTADOR_Rescore_UpdateContainer_01", parameters)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Save Start Record
    ''' </summary>
    ''' <param name="resultId"></param>
    ''' <param name="startNumber"></param>
    ''' <param name="browser"></param>
    ''' <param name="browserVersion"></param>
    ''' <param name="operatingSystem"></param>
    ''' <param name="videoResolution"></param>
    ''' <param name="numberColors"></param>
    ''' <param name="language"></param>
    ''' <param name="memory"></param>
    ''' <param name="ipAddress"></param>
    ''' <param name="stationNumber"></param>
    ''' <param name="centerUserId"></param>
    ''' <param name="resultXml"></param>
    ''' <param name="itemHtml"></param>
    ''' <param name="startType"></param>
    ''' <param name="validationGuid"></param>
    ''' <param name="containerDateTime"></param>
    ''' <param name="veltadorVersion"></param>
    ''' <param name="agentString"></param>
    ''' <param name="startErrorCode"></param>
    ''' <param name="resultMethodId"></param>
    Public Overrides Sub SaveStartRecord(ByVal resultId As Long, ByVal startNumber As Short, ByVal browser As String, ByVal browserVersion As String, ByVal operatingSystem As String, ByVal videoResolution As String, ByVal numberColors As Short, ByVal language As String, ByVal memory As String, ByVal ipAddress As String, ByVal stationNumber As String, ByVal centerUserId As Long, ByVal resultXml As System.Xml.XmlDocument, ByVal itemHtml As String, ByVal startType As Integer, ByVal validationGuid As String, ByVal containerDateTime As Date, ByVal veltadorVersion As String, ByVal agentString As String, ByVal startErrorCode As Integer, ByVal resultMethodId As Long)

        ' Forwards to the fuller overload with fixed values for every extra argument: the status
        ' text "Starting", False flags, empty strings, zeros and Nothing. Every start saved
        ' through this overload therefore differs only in the values passed in.
        SaveStartRecord(resultId, startNumber, browser, browserVersion, operatingSystem, videoResolution, numberColors, language, memory, ipAddress, stationNumber, centerUserId, resultXml, itemHtml, startType, validationGuid, False, False, containerDateTime, veltadorVersion, agentString, startErrorCode, "Starting", "", "", 0, "", "", New Guid().ToString.ToUpperInvariant(), resultMethodId, Nothing, Nothing, Nothing, Nothing, 0L, -1, 0L, 0L, 0L, False, False, "", "", "", "", "", "", "", 0L, Nothing, False, False, 0L)

    End Sub

End Class
