Imports VELTADOR.Process.Steps

Imports BRIDATOR.BrowserInformation
Imports BRIDATOR.Data.DataClasses
Imports BRIDATOR.Utilities
Imports System.Text
Imports VELTADOR.AccReq
Imports BRIDATOR.Data.ConnectionClasses

Imports ITS.Logging
Imports System.Web
Imports ITS.Scripting
Imports System.IO
Imports Newtonsoft.Json

''' <content>
''' Contains private <see cref="Generate"/> class members.
''' </content>
Partial Public Class Generate

#Region "Events"


#End Region

    ''' <summary>
    ''' Adds a region to the list, placed before the first region with a higher 
    ''' priority value.
    ''' </summary>
    ''' <param name="colRegions">The arraylist holding the set of regions of a given type</param>
    ''' <param name="strRegionDefinition">The definition of the region to add</param>
    ''' <remarks>
    ''' Regions with the same priority keep the order in which they were added.
    ''' </remarks>
    Private Sub AddHotspotRegion(ByVal colRegions As ArrayList, ByVal strRegionDefinition As String)

        ' The region is parsed from its definition string before insertion, and its priority
        ' decides the position.
        Dim objRegion As New HotSpotRegion(strRegionDefinition)
        Dim blnInserted As Boolean = False

        'Check for empty region list
        If colRegions.Count > 0 Then
            'Non-empty - scan the list of defined regions
            For I As Integer = 0 To colRegions.Count - 1
                Dim objDefinedRegion As HotSpotRegion = CType(colRegions(I), HotSpotRegion)
                'Check priorities
                If objRegion.Priority < objDefinedRegion.Priority Then
                    colRegions.Insert(I, objRegion)
                    blnInserted = True
                    Exit For
                End If
            Next

            ' No region has a higher priority value, so the new region goes last.
            If Not blnInserted Then
                colRegions.Add(objRegion)
            End If
        Else
            colRegions.Add(objRegion)
        End If
    End Sub

    ''' <summary>
    ''' A routine used to parse the list of previously selected correct points into 
    ''' properly formatted x,y coordinate pairs for use within the line/point webcontrols.
    ''' It is assumed that the list will contain values.  Verification of the string must
    ''' occur within the calling routine.
    ''' </summary>
    ''' <param name="strItemData">The string containing the X,Y data from the database.</param>
    ''' <param name="intSequence">The hotspot region sequence to which to add the selected points.</param>
    ''' <remarks></remarks>
    Private Sub AddPreviouslyClickedPoints(ByVal strItemData As String, ByVal intSequence As Integer)

        'Step 1. Split the string on the semicolon delimiter to get the X,Y pairs
        If Not String.IsNullOrEmpty(strItemData) Then
            ' For example, "10,20;30,40" gives two points, written to slots 0 and 1 under
            ' intSequence.
            Dim arrStrPoints() As String = strItemData.Split(CType(";", Char))
            Dim strPoint() As String

            'Step2. Split each X,Y pair on the comma delimiter.
            If arrStrPoints.Length > 0 Then
                With mstrPageLoadScript
                    For i As Integer = 0 To arrStrPoints.Length - 1
                        ' Each entry must hold an "x,y" pair with a comma. An entry without
                        ' one, such as the empty entry left by a trailing semicolon, has no
                        ' second element.
                        strPoint = arrStrPoints(i).Split(CType(",", Char))
                        .Append("vCurrentPoints[")
                        .Append(intSequence)
                        .Append("][")
                        .Append(i)
                        .Append("] = { x:")
                        .Append(strPoint(0))
                        .Append(", y:")
                        .Append(strPoint(1))
                        .Append(" };")
                        .Append(Utility.NewLine)
                    Next
                End With
            End If
        End If

    End Sub


    ''' <summary>
    ''' Adds the passed list of 'Region' objects to the list of hotspot regions.
    ''' </summary>
    ''' <param name="colRegions">The list of regions to add</param>
    ''' <param name="strArrayVariable">The javascript variable of the proper type</param>
    ''' <param name="intSequence">The sequence number of the instruction defining the hotspot region.</param>
    ''' <remarks></remarks>
    Private Sub AddHotspotRegionScript(
      ByVal colRegions As ArrayList,
      ByVal strArrayVariable As String,
      ByVal intSequence As Integer)

        ' This prefix names the per-instruction slot. For example, strArrayVariable "arr" with
        ' intSequence 2 gives "arr[2]", and each region is written to "arr[2][n]".
        Dim strLookupPrefix As String = strArrayVariable & "[" & intSequence & "]"

        With mstrPageLoadScript

            'For the region types other than polygon, there will be multiple arrays
            'created, so we need to keep the index to that array.  For polygons, there
            'will only be one array, so we keep the index to the point in the polygon.
            Dim intIndex As Integer = 0
            ' Regions are written in list order, so the script sees them in the same order as
            ' colRegions.
            For Each objRegion As HotSpotRegion In colRegions
                .Append(strLookupPrefix)
                .Append("[")
                .Append(intIndex)
                .Append("] = { seq:")
                .Append(objRegion.Sequence)
                .Append(", type:")

                Select Case objRegion.RegionType
                    Case HotSpotRegion.HSRType.Circle
                        .Append("'C', x:")
                        .Append(objRegion.Center.X)
                        .Append(", y:")
                        .Append(objRegion.Center.Y)
                        .Append(", rad:")
                        .Append(objRegion.Radius)
                        .Append(" };")
                        .Append(Utility.NewLine)
                    Case HotSpotRegion.HSRType.Ellipse
                        .Append("'E', x:")
                        .Append(objRegion.Center.X)
                        .Append(", y:")
                        .Append(objRegion.Center.Y)
                        .Append(", hRad:")
                        .Append(objRegion.HorizontalRadius)
                        .Append(", vRad:")
                        .Append(objRegion.VerticalRadius)
                        .Append(" };")
                        .Append(Utility.NewLine)
                    Case HotSpotRegion.HSRType.Rectangle
                        .Append("'R', upperLeft: {x:")
                        .Append(objRegion.UpperLeft.X)
                        .Append(", y:")
                        .Append(objRegion.UpperLeft.Y)
                        .Append("}, lowerRight: {x:")
                        .Append(objRegion.LowerRight.X)
                        .Append(", y:")
                        .Append(objRegion.LowerRight.Y)
                        .Append("} };")
                        .Append(Utility.NewLine)
                    Case HotSpotRegion.HSRType.Polygon
                        ' The polygon entry and its empty points array must be emitted before
                        ' the point assignments below, which index into that array.
                        .Append("'P', points:new Array() };")
                        .Append(Utility.NewLine)
                        For i As Integer = 0 To objRegion.TotalPoints - 1
                            .Append(strLookupPrefix)
                            .Append("[")
                            .Append(intIndex)
                            .Append("].points[")
                            .Append(i)
                            .Append("] = { x:")
                            .Append(objRegion(i).X)
                            .Append(", y:")
                            .Append(objRegion(i).Y)
                            .Append(" };")
                            .Append(Utility.NewLine)
                        Next
                End Select

                ' The index advances once per region, whatever its type, so the script slots
                ' match the list positions.
                intIndex += 1
            Next
        End With


    End Sub

    '   Splitter support

#Region "Properties"

    Public ReadOnly Property SplitterLocation() As Integer
        Get
            Return mintSplitterLocation
        End Get
    End Property

    Public ReadOnly Property InstructionCount As Integer
        Get
            Return mintInstructionCount
        End Get
    End Property

#End Region

    Private Sub ApplySplitter(ByVal location As Integer, ByVal html As System.Text.StringBuilder)
        Dim sb As New System.Text.StringBuilder    ' storage space for javascript generated for this data item

        ' Zero or a negative location adds no markup and no script. Positive values other than
        ' 1 to 4 still add the pane markup and the scrolling script, but no splitter.
        If (location > 0) Then
            ' This closes a div that must already be open in html before the new splitter pane
            ' starts.
            html.Append(Utility.NewLine)
            html.Append("</div>")
            html.Append(Utility.NewLine)
            html.Append("<div id=""veltadorWorkSourceSplitterPane1"" class=""ITSWorkSourceSplitterPane""")
            ' The application role is added only when bit 56 (value 2^56) of TestOptions is
            ' clear.
            If ((Me.TestOptions And 72057594037927936L) = 0) Then
                html.Append(" role=""application""")
            End If
            html.Append(">")
            html.Append(Utility.NewLine)

            ' The frame's scrolling value is saved only when nothing was saved yet
            ' ("undefined" or "notset"). Repeated runs therefore keep the original value
            ' instead of the "no" set below. An empty value is saved as "auto".
            Me.mstrOnJQueryReadyScript.Append("if(typeof(veltador.previousFrameScrolling) == ""undefined"" || veltador.previousFrameScrolling == ""notset"") {")
            Me.mstrOnJQueryReadyScript.Append(Utility.NewLine)
            Me.mstrOnJQueryReadyScript.Append("if(window.frameElement.scrolling != """")")
            Me.mstrOnJQueryReadyScript.Append(Utility.NewLine)
            Me.mstrOnJQueryReadyScript.Append("    veltador.previousFrameScrolling = window.frameElement.scrolling;")
            Me.mstrOnJQueryReadyScript.Append(Utility.NewLine)
            Me.mstrOnJQueryReadyScript.Append("else")
            Me.mstrOnJQueryReadyScript.Append(Utility.NewLine)
            Me.mstrOnJQueryReadyScript.Append("    veltador.previousFrameScrolling = ""auto"";")
            Me.mstrOnJQueryReadyScript.Append(Utility.NewLine)
            Me.mstrOnJQueryReadyScript.Append("window.frameElement.scrolling = ""no"";")
            Me.mstrOnJQueryReadyScript.Append(Utility.NewLine)
            Me.mstrOnJQueryReadyScript.Append("}")
            Me.mstrOnJQueryReadyScript.Append(Utility.NewLine)

            Select Case location
                Case 1, 2
                    ' The clear of max-height on the main pane is appended right after the
                    ' splitter call, so the pane is no longer capped in the direction the
                    ' splitter resizes.
                    Me.mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane1"").splitter({splitHorizontal: true, sizeTop: true, resizeTo: window, maxTop: 9999, maxBottom:9999 });$(""#veltadorMainPane1"").css(""max-height"", """");")
                    Me.mstrOnJQueryReadyScript.Append(Utility.NewLine)
                Case 3, 4
                    ' Same as the horizontal case, but the split is side by side and max-width
                    ' is cleared.
                    Me.mstrOnJQueryReadyScript.Append("$(""#veltadorSplitterPane1"").splitter({splitVertical: true, sizeLeft: true, resizeTo: window, maxLeft: 9999, maxRight:9999 });$(""#veltadorMainPane1"").css(""max-width"", """");")
                    Me.mstrOnJQueryReadyScript.Append(Utility.NewLine)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Returns the script required to get the audio file button
    ''' </summary>
    ''' <param name="audioFile"></param>
    ''' <returns></returns>
    Private Function GetAudioFileButton(ByVal audioFile As String) As String

        Dim html As New StringBuilder(), src As String

        ' If no GetImageUrl handler assigns src, the audio element is emitted with an empty
        ' src.
        src = String.Empty

        ' The flag is set whether or not a URL is resolved for the file.
        Me.HasAudioFile = True

        RaiseEvent GetImageUrl(audioFile, src)

        html.Append("<div class=""ITSIWIcons ITSAudioFileButton"" tabindex=""0""><div style=""display:none;""><audio src=""")
        html.Append(src)
        html.Append("""></audio></div></div>")

        Return html.ToString

    End Function

    ''' <summary>
    ''' Return the actual URL for the image to be used by the UI
    ''' </summary>
    ''' <param name="imageSourceUrl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TranslateImageUrl(ByVal imageSourceUrl As String) As String

        Dim effSourceUrl As String

        effSourceUrl = imageSourceUrl
        ' Only text starting with "url" (any case) is unwrapped. Anything else is returned
        ' unchanged. For example, url("img/a.png") becomes img/a.png.
        If (effSourceUrl.StartsWith("url", System.StringComparison.OrdinalIgnoreCase) = True) Then
            ' strip off leading "url(" and trailing ")"
            Dim start As Integer = effSourceUrl.IndexOf("(", System.StringComparison.Ordinal)
            Dim [end] As Integer = effSourceUrl.LastIndexOf(")", System.StringComparison.Ordinal)
            ' If the parentheses are missing or out of order, the text is left as is, but the
            ' quote stripping below still runs.
            If ((start >= 0) AndAlso ([end] > start)) Then
                effSourceUrl = effSourceUrl.Substring(start + 1, ([end]) - start - 1).Trim
            End If
            ' Quotes are removed only when the same quote character is at both ends.
            ' Mismatched quotes are kept.
            If ((effSourceUrl.StartsWith("""", System.StringComparison.Ordinal) = True) AndAlso (effSourceUrl.EndsWith("""", System.StringComparison.Ordinal) = True)) OrElse ((effSourceUrl.StartsWith("'", System.StringComparison.Ordinal) = True) AndAlso (effSourceUrl.EndsWith("'", System.StringComparison.Ordinal) = True)) Then
                ' strip off leading and trailing quotes
                effSourceUrl = effSourceUrl.Substring(1, effSourceUrl.Length - 2)
            End If
        End If
        Return effSourceUrl

    End Function

    ''' <summary>
    ''' Return the actual string from a url path
    ''' </summary>
    ''' <param name="stringSourceUrl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TranslateStringUrl(ByVal stringSourceUrl As String) As String

        Dim effSourceUrl As String = stringSourceUrl
        Dim resourceString As String

        ' The result defaults to the full original text, including any url(...) wrapper. It
        ' stays that way when no handler assigns it.
        resourceString = effSourceUrl

        ' Only url(...) text is looked up. Plain text is returned as given and raises no
        ' event.
        If (stringSourceUrl.StartsWith("url", System.StringComparison.OrdinalIgnoreCase) = True) Then
            ' strip off leading "url(" and trailing ")"
            Dim start As Integer = stringSourceUrl.IndexOf("(", System.StringComparison.Ordinal)
            Dim [end] As Integer = stringSourceUrl.LastIndexOf(")", System.StringComparison.Ordinal)
            If ((start >= 0) AndAlso ([end] > start)) Then
                stringSourceUrl = stringSourceUrl.Substring(start + 1, ([end]) - start - 1).Trim
            End If
            If ((stringSourceUrl.StartsWith("""", System.StringComparison.Ordinal) = True) AndAlso (stringSourceUrl.EndsWith("""", System.StringComparison.Ordinal) = True)) OrElse ((stringSourceUrl.StartsWith("'", System.StringComparison.Ordinal) = True) AndAlso (stringSourceUrl.EndsWith("'", System.StringComparison.Ordinal) = True)) Then
                ' strip off leading and trailing quotes
                stringSourceUrl = stringSourceUrl.Substring(1, stringSourceUrl.Length - 2)
            End If

            ' The handler receives the unwrapped path, not the original url(...) text.
            RaiseEvent GetStringResource(stringSourceUrl, resourceString)
        End If
        Return resourceString

    End Function

    ' ================================================================================
    ' scripting support


End Class
