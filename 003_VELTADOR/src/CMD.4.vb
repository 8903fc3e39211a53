' Decides, per command, whether a save runs in the background, and reports whether any examinee in
' a cohort still has work outstanding on the current item or on a named group.
' AreExamineesIncomplete reads the group's CGI value and its item sequence range from the test and
' result XML, using GetLowHighSequence for the range. It then walks the status rows returned by
' storage. For each row it first checks the answered flag, and in group mode it then looks for
' blank or dot placeholders in that examinee's slice of a shared pipe-separated answer string.
' CheckBackgroundSave stands apart as a fixed lookup from the uppercased command name to a flag.
Imports System.Web
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports System.Xml.Serialization

Imports VELTADOR.Storage
Imports VELTADOR.PCAIS.Common
Imports VELTADOR.PCAIS.Helpers

Imports BRIDATOR.Data.AccessLayer

Imports Newtonsoft.Json

Imports Microsoft.AspNet.SignalR.Client

Partial Public Class CMD


    ''' <summary>
    ''' Returns True whenever IsStart is set, whatever the command; otherwise it returns True only
    ''' for START, START_NOLAUNCH, MARKCOMPLETE, COMPLETESESSION, PAUSESESSION, SCOREREPORTRESTART,
    ''' BROWSERREFRESH, SCOREREPORT and PROCTORNAV, and False for every other listed command and for
    ''' any unrecognized one.
    ''' </summary>
    Private Function CheckBackgroundSave(ByVal strCommand As String) As Boolean

        Dim strCmdUpper As String
        ' The comparisons below are exact string equality, so uppercasing lets mixed-case input
        ' match only while each COMMAND_ constant is itself stored in upper case; the invariant
        ' culture keeps the result the same on every server locale.
        strCmdUpper = strCommand.ToUpperInvariant
        'if it is the start command, then we do not need to background save since it will be saved
        'when the command is processed
        If IsStart Then
            Return True
        End If

        If COMMAND_START = strCmdUpper Then
            Return True
        ElseIf COMMAND_STARTMEDIACACHE = strCmdUpper Then
            Return False
        ElseIf COMMAND_START_NOLAUNCH = strCmdUpper Then
            Return True
        ElseIf COMMAND_MARKCOMPLETE = strCmdUpper Then
            Return True
        ElseIf COMMAND_COMPLETESESSION = strCmdUpper Then
            Return True
        ElseIf COMMAND_PAUSESESSION = strCmdUpper Then
            Return True
        ElseIf COMMAND_SCOREREPORTRESTART = strCmdUpper Then
            Return True
        ElseIf COMMAND_BROWSERREFRESH = strCmdUpper Then
            Return True
        ElseIf COMMAND_CONTINUEURL = strCmdUpper Then
            Return False
        ElseIf COMMAND_EXTERNALURL = strCmdUpper Then
            Return False
        ElseIf COMMAND_RETURN = strCmdUpper Then
            Return False
        ElseIf COMMAND_NEXT = strCmdUpper Then
            Return False
        ElseIf COMMAND_NEXTMARKCORRECT = strCmdUpper Then
            Return False
        ElseIf COMMAND_PREVIOUS = strCmdUpper Then
            Return False
        ElseIf COMMAND_QUIT = strCmdUpper Then
            Return False
        ElseIf COMMAND_PAUSE = strCmdUpper Then
            Return False
        ElseIf COMMAND_NAVIGATEANDQUIT = strCmdUpper Then
            Return False
        ElseIf COMMAND_INACTIVITYTIMEOUT = strCmdUpper Then
            Return False
        ElseIf COMMAND_REVIEW = strCmdUpper Then
            Return False
        ElseIf COMMAND_ALLITEMS = strCmdUpper Then
            Return False
        ElseIf COMMAND_UNANSWERED = strCmdUpper Then
            Return False
        ElseIf COMMAND_INCORRECT = strCmdUpper Then
            Return False
        ElseIf COMMAND_MARKED = strCmdUpper Then
            Return False
        ElseIf COMMAND_MARKEDCOMMENT = strCmdUpper Then
            Return False
        ElseIf COMMAND_FORCOMMENT = strCmdUpper Then
            Return False
        ElseIf COMMAND_GOTO = strCmdUpper Then
            Return False
        ElseIf COMMAND_NAVTO = strCmdUpper Then
            Return False
        ElseIf COMMAND_GOTOKEY = strCmdUpper Then
            Return False
        ElseIf COMMAND_NAVTOKEY = strCmdUpper Then
            Return False
        ElseIf COMMAND_REVIEWITEM = strCmdUpper Then
            Return False
        ElseIf COMMAND_ITEMREVIEW = strCmdUpper Then
            Return False
        ElseIf COMMAND_ITEMREVIEWUPDATE = strCmdUpper Then
            Return False
        ElseIf COMMAND_VIEWITEM = strCmdUpper Then
            Return False
        ElseIf COMMAND_TIMEOUT = strCmdUpper Then
            Return False
        ElseIf COMMAND_VIEWSCOREREPORT = strCmdUpper Then
            Return False
        ElseIf COMMAND_SCOREREPORT = strCmdUpper Then
            Return True
        ElseIf COMMAND_RESTARTSURVEY = strCmdUpper Then
            Return False
        ElseIf COMMAND_EXITSECTION = strCmdUpper Then
            Return False
        ElseIf COMMAND_BEGINNINGOFSECTION = strCmdUpper Then
            Return False
        ElseIf COMMAND_RESTARTSECTION = strCmdUpper Then
            Return False
        ElseIf COMMAND_ITEM = strCmdUpper Then
            Return False
        ElseIf COMMAND_STANDALONEITEM = strCmdUpper Then
            Return False
        ElseIf COMMAND_DISPLAY = strCmdUpper Then
            Return False
        ElseIf COMMAND_INSTRUCTION = strCmdUpper Then
            Return False
        ElseIf COMMAND_SIMULATION = strCmdUpper Then
            Return False
        ElseIf COMMAND_FRAME = strCmdUpper Then
            Return False
        ElseIf COMMAND_SKIN = strCmdUpper Then
            Return False
        ElseIf COMMAND_HIDDEN = strCmdUpper Then
            Return False
        ElseIf COMMAND_SCOREDIALOG = strCmdUpper Then
            Return False
        ElseIf COMMAND_SCOREDIALOGPARTIAL = strCmdUpper Then
            Return False
        ElseIf COMMAND_PROCTORNAV = strCmdUpper Then
            Return True
        ElseIf COMMAND_REFRESH = strCmdUpper Then
            Return False
        ElseIf COMMAND_CHECKCOMPLETE = strCmdUpper Then
            Return False
        ElseIf COMMAND_AUTOREFRESH = strCmdUpper Then
            Return False
        ElseIf COMMAND_RELOAD = strCmdUpper Then
            Return False
        ElseIf COMMAND_RETRY = strCmdUpper Then
            Return False
        ElseIf COMMAND_TESTOPTIONS = strCmdUpper Then
            Return False
        ElseIf COMMAND_ADJUSTTIME = strCmdUpper Then
            Return False
        ElseIf COMMAND_SWAPCONTENTLANGUAGE = strCmdUpper Then
            Return False
        ElseIf COMMAND_SWAPLANGUAGE = strCmdUpper Then
            Return False
        ElseIf COMMAND_DOMC = strCmdUpper Then
            Return False
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Recursively finds the smallest and largest numeric Seq attribute among Item children,
    ''' descending into nested Group elements; other child names and non-numeric Seq values are
    ''' ignored. The ByRef bounds are only ever narrowed, so callers seed them with Integer.MaxValue
    ''' and Integer.MinValue and treat unchanged seeds as meaning no item was found.
    ''' </summary>
    Private Sub GetLowHighSequence(ByVal section As XmlElement, ByRef lowSequence As Integer, ByRef highSequence As Integer)

        Dim sectionChildren As XmlNodeList = VELTADOR.Storage.VELTADORUtility.GetChildren(section)
        For Each objNode As XmlElement In sectionChildren
            Select Case objNode.Name
                Case "Item"
                    Dim sequence As String = objNode.GetAttribute("Seq")
                    If Utility.IsStringNumeric(sequence, Nothing) Then
                        Dim seq As Integer = Convert.ToInt32(sequence)
                        If seq < lowSequence Then
                            lowSequence = seq
                        End If
                        If seq > highSequence Then
                            highSequence = seq
                        End If
                    End If
                Case "Group"
                    ' The recursion shares the same ByRef bounds, so nested items widen one range;
                    ' for example, top-level items with Seq 5 and 7 and a Group holding Seq 3 give
                    ' low 3 and high 7.
                    GetLowHighSequence(objNode, lowSequence, highSequence)
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Returns True as soon as one examinee row counts as not finished. With an empty CheckComplete
    ''' or a ResultID of 0 it returns False without calling storage.
    ''' </summary>
    Private Function AreExamineesIncomplete() As Boolean

        Dim blnReturn As Boolean = False
        If (Not String.IsNullOrEmpty(CheckComplete)) AndAlso ResultID <> 0 Then
            Dim dt As DataTable = mobjStorage.GetCohortExamineesStatus(ResultID).Tables(0)

            'get the cgi
            Dim cgi As Integer = 0
            Dim cgiError As Boolean = False
            Dim currentLowestSequence As Integer = Integer.MaxValue
            Dim currentHighestSequence As Integer = Integer.MinValue
            ' CheckComplete is either the literal "item", compared ignoring case, or the Name of a
            ' Props/Group element in the test XML.
            If Not CheckComplete.Equals("item", StringComparison.OrdinalIgnoreCase) Then
                Dim group = CType(mobjNavigator.TestXml.DocumentElement.SelectSingleNode("Props/Group[@Name='" + CheckComplete + "']"), XmlElement)
                ' CGI is read from the group's result element, with inheritance from ancestors. An
                ' empty value leaves cgi at 0, which later turns off the answer-string check, so
                ' only CurrentAnswered is tested.
                Dim cgiString As String = VELTADOR.Storage.VELTADORUtility.GetInheritedAttribute(VELTADOR.Storage.VELTADORUtility.GetResultElement(group, mobjNavigator.ResultXml, True), "CGI")
                If Not String.IsNullOrEmpty(cgiString) Then
                    cgi = Convert.ToInt32(cgiString)
                    If cgi >= 0 Then
                        GetLowHighSequence(VELTADOR.Storage.VELTADORUtility.GetResultElement(group, mobjNavigator.ResultXml, True), currentLowestSequence, currentHighestSequence)
                        ' Unchanged sentinels mean the group has no item with a numeric Seq;
                        ' cgiError then skips the whole row loop, and the method returns False.
                        If (currentLowestSequence = Integer.MaxValue) OrElse (currentHighestSequence = Integer.MinValue) Then
                            cgiError = True
                        Else
                            ' Seq numbers are 1-based while answer strings are indexed from 0; for
                            ' example, Seq 3 to 6 becomes positions 2 to 5.
                            currentLowestSequence -= 1
                            currentHighestSequence -= 1
                        End If
                    End If
                End If
            Else
                If mobjNavigator.CurrentPage.Items.Count > 0 Then
                    'initialize the current item to the first item in the page
                    'if there are more than one item, this first item is expected to be the header
                    'so just assign the second item if there are more than one
                    Dim currentItemOnPage As Item = Nothing

                    If mobjNavigator.CurrentPage.Items.Count > 1 Then
                        currentItemOnPage = CType(mobjNavigator.CurrentPage.Items.Item(2), Item)
                    Else
                        currentItemOnPage = CType(mobjNavigator.CurrentPage.Items.Item(1), Item)
                    End If

                    ' The chosen entry must be a real item; a page whose chosen entry is some
                    ' other object type abandons the check, and False is returned.
                    If currentItemOnPage.ObjectType <> Build.ObjectType.otItem Then
                        cgiError = True
                    End If
                Else
                    cgiError = True
                End If
            End If

            'skip the check if there was any error in determining the highest and lowest sequence number for the complete section
            If Not cgiError Then
                For Each row As DataRow In dt.Rows
                    ' Any row whose CurrentAnswered flag is false makes the result True at once,
                    ' in both item and group mode.
                    Dim examineeIsCompleted As Boolean = Convert.ToBoolean(row("CurrentAnswered"))
                    If Not examineeIsCompleted Then
                        blnReturn = True
                        Exit For
                    End If

                    Dim checkCompleteLower As String = CheckComplete.ToLowerInvariant
                    ' The answer-string check runs only in group mode with a positive CGI;
                    ' lowering here mirrors the case-insensitive test made earlier.
                    If checkCompleteLower <> "item" AndAlso cgi > 0 Then
                        'does this examinee answer this item
                        Dim answers As String = Convert.ToString(row("Answers"))
                        Dim currentNumber As String = Convert.ToString(row("CurrentNumber"))
                        'answers is shared by everyone in the group - index get shifted back by 1 for representation
                        Dim index As Integer = cgi - 1
                        ' Answers holds one segment per CGI, separated by "|"; a missing segment
                        ' is replaced by a single space, so it is later treated as outstanding.
                        Dim answerArray() As String = answers.Split("|".ToCharArray)
                        Dim currentNumberArray() As String = currentNumber.Split("-".ToCharArray)
                        Dim begin As Integer = -1
                        Dim [end] As Integer = -1
                        Dim answer As String = String.Empty
                        If index < answerArray.Length Then
                            answer = answerArray(index)
                        Else
                            answer = " "
                        End If
                        ' Keeps only the group's positions; for example, the segment "ABCD EFG"
                        ' with range 2 to 5 gives "CD E". If the range does not fit inside the
                        ' segment, the whole segment is kept.
                        If (currentLowestSequence >= 0) AndAlso (currentHighestSequence >= currentLowestSequence) AndAlso (currentHighestSequence < answer.Length) Then
                            answer = answer.Substring(currentLowestSequence, (currentHighestSequence - currentLowestSequence) + 1)
                        End If
                        ' CurrentNumber is "first-last" or a single number in 1-based Seq terms.
                        ' begin and end are rebased onto the trimmed slice, and end is clamped to
                        ' the slice's last character.
                        If (currentNumberArray.Length > 0) AndAlso (Utility.IsStringNumeric(currentNumberArray(0), Nothing)) Then
                            begin = Convert.ToInt32(currentNumberArray(0)) - 1 - currentLowestSequence
                        End If
                        If (currentNumberArray.Length > 1) AndAlso (Utility.IsStringNumeric(currentNumberArray(1), Nothing)) Then
                            [end] = Math.Min(Convert.ToInt32(currentNumberArray(1)) - 1 - currentLowestSequence, answer.Length - 1)
                        Else
                            [end] = begin
                        End If
                        ' Removes the positions named by CurrentNumber, so only the remaining
                        ' positions decide the row. Continuing the example, CurrentNumber "4-5"
                        ' gives begin 1 and end 2, and "CD E" becomes "CE".
                        If (begin >= 0) AndAlso ([end] >= begin) AndAlso (([end]) < answer.Length) Then
                            answer = answer.Remove(begin, ([end] - begin) + 1)
                        End If
                        ' A space or "." left in the slice is treated as outstanding and ends the
                        ' loop with True; "CE" contains neither, so the loop moves on to the next
                        ' row.
                        If (answer.IndexOf(" ", StringComparison.Ordinal) >= 0) OrElse (answer.IndexOf(".", StringComparison.Ordinal) >= 0) Then
                            blnReturn = True
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        ' False means either every row passed or the check could not be set up.
        Return blnReturn

    End Function

End Class
