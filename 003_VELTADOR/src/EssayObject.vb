Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions

''' <summary>
''' Exposes one stored essay response, chosen by ResultID and ItemID, to reporting and script
''' callers. No class interface is generated and none is implemented here, so COM clients reach it
''' late-bound. StorageObject and ResultID must be set before any property is read.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class EssayObject
	
	Private mlngResultID As Long
	Private mobjStorage As Storage.IStorage
	Private mstrItemID As String = ""
	''' <summary>
	''' Item ID the current view was built for. It starts equal to mstrItemID (both empty), so no
	''' view exists until a different ItemID is set, and every field returns its default.
	''' </summary>
	Private mstrCurrentID As String = ""
	''' <summary>
	''' Fetched from storage on first use and kept for the life of the object.
	''' </summary>
	Private mdsEssayResults As DataSet
	Private mdvCurrent As DataView
	

	Private Sub GetEssayResult()
        '------------------------------------------------------
        'PURPOSE: Retrieve the values for the student/test/item
        'combination for this object.
        '------------------------------------------------------

        If mdsEssayResults Is Nothing Then
            ' Only fetched when nothing is cached yet. A later change to ResultID does not
            ' refetch, so one object serves one result.
            mdsEssayResults = mobjStorage.GetEssayResults(mlngResultID)
        End If

        ' The view is rebuilt only when ItemID has changed. If storage returned no tables,
        ' mstrCurrentID is left as it was, so the check runs again on the next read.
        If Not mstrCurrentID.Equals(mstrItemID, StringComparison.Ordinal) _
         AndAlso Not mdsEssayResults Is Nothing _
         AndAlso mdsEssayResults.Tables.Count <> 0 Then

            ' Quotes are doubled so an item ID containing an apostrophe stays inside the RowFilter
            ' string literal.
            mdvCurrent = _
             New DataView(mdsEssayResults.Tables(0) _
             , "ItemID = '" & Replace(mstrItemID, "'", "''") & "'" _
             , "" _
             , DataViewRowState.CurrentRows)

            mstrCurrentID = mstrItemID

        End If

    End Sub
	
	Public WriteOnly Property ResultID() As Long
		Set(ByVal Value As Long)
			'--------------------------------------------------
			'PURPOSE: Sets the Result ID of the current record.
			'--------------------------------------------------
			
			mlngResultID = Value
			
		End Set
	End Property
	
	Public WriteOnly Property StorageObject() As Storage.IStorage
		Set(ByVal Value As Storage.IStorage)
			'------------------------------------------------------------------------
			'PURPOSE: Sets the storage object used to retrieve essay response data.
			'------------------------------------------------------------------------
			
			mobjStorage = Value
			
		End Set
	End Property
	
	Public Property ItemID() As String
		Get
			'-------------------------------------------------------------
			'PURPOSE: Returns the item ID of the current essay response.
			'-------------------------------------------------------------
			
			ItemID = mstrItemID
			
		End Get
		Set(ByVal Value As String)
			'--------------------------------------------------------
			'PURPOSE: Sets the item ID of the current essay response.
			'--------------------------------------------------------

			mstrItemID = Value

		End Set
	End Property

    ''' <summary>
    ''' False when no row matches the item or the column holds DBNull, and each getter then returns
    ''' False, 0 or an empty string. Only the first matching row is read, so extra rows for the same
    ''' item are ignored. A column name not in the table raises an exception instead of returning
    ''' False.
    ''' </summary>
    Private Function FieldIsAvailable(ByVal strField As String) As Boolean
        '---------------------------------------------------------------------
        'PURPOSE: Determines if a specified essay field is available for the
        'current student/test/item.
        '---------------------------------------------------------------------

        Call GetEssayResult()

        If Not mdvCurrent Is Nothing _
         AndAlso mdvCurrent.Count <> 0 _
         AndAlso Not mdvCurrent(0).Row.IsNull(strField) Then

            FieldIsAvailable = True

        Else

            FieldIsAvailable = False

        End If

    End Function

    Public ReadOnly Property Completed() As Boolean
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns a flag indicating if the student has
            'completed this item.
            '-------------------------------------------------------------

            If FieldIsAvailable("Completed") Then

                Completed = Convert.ToBoolean(mdvCurrent(0).Row.Item("Completed"))

            Else

                Completed = False

            End If

        End Get
    End Property

    Public ReadOnly Property AllowRetry() As Boolean
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns a flag indicating if the student may
            'retry this item.
            '-------------------------------------------------------------

            If FieldIsAvailable("AllowRetry") Then

                AllowRetry = Convert.ToBoolean(mdvCurrent(0).Row.Item("AllowRetry"))

            Else

                AllowRetry = False

            End If

        End Get
    End Property

    Public ReadOnly Property Submitted() As Boolean
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns a flag indicating if the student has
            'submitted this item.
            '-------------------------------------------------------------

            If FieldIsAvailable("DateSubmitted") Then

                ' Only the presence of a submission date is tested; its value is never read.
                Submitted = True

            Else

                Submitted = False

            End If

        End Get
    End Property

    Public ReadOnly Property NumAttempts() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of student attempts for this
            ' item.
            '-------------------------------------------------------------

            If FieldIsAvailable("NumAttempts") Then

                NumAttempts = Convert.ToInt32(mdvCurrent(0).Row.Item("NumAttempts"))

            Else

                NumAttempts = 0

            End If

        End Get
    End Property

    Public ReadOnly Property Scored() As Boolean
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns a flag indicating if the essay-item has
            'been scored.
            '-------------------------------------------------------------

            If FieldIsAvailable("Scored") Then

                Scored = Convert.ToBoolean(mdvCurrent(0).Row.Item("Scored"))

            Else

                Scored = False

            End If

        End Get
    End Property

    Public ReadOnly Property ScoringError() As Boolean
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns a flag indicating if the essay scored resulted
            'in some kind of error.
            '-------------------------------------------------------------

            If FieldIsAvailable("Error") Then

                ScoringError = Convert.ToBoolean(mdvCurrent(0).Row.Item("Error"))

            Else

                ScoringError = False

            End If

        End Get
    End Property

    Public ReadOnly Property Score() As Double
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the score for the current essay item.
            '-------------------------------------------------------------

            If FieldIsAvailable("Score") Then

                Score = Convert.ToDouble(mdvCurrent(0).Row.Item("Score"))

            Else

                Score = 0

            End If

        End Get
    End Property

    Public ReadOnly Property AdvisoryFlag() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the advisory flag for the current essay item.
            '-------------------------------------------------------------

            If FieldIsAvailable("AdvisoryFlag") Then

                AdvisoryFlag = Convert.ToInt32(mdvCurrent(0).Row.Item("AdvisoryFlag"))

            Else

                AdvisoryFlag = 0

            End If

        End Get
    End Property

    Public ReadOnly Property ItemEssayID() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the unique ID of the current essay response.
            '-------------------------------------------------------------

            If FieldIsAvailable("ItemEssayId") Then

                ItemEssayID = Convert.ToString(mdvCurrent(0).Row.Item("ItemEssayId"))

            Else

                ItemEssayID = ""

            End If

        End Get
    End Property

    Public ReadOnly Property EssayText() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the text as given by the student in the current
            'essay response.
            '-------------------------------------------------------------

            If FieldIsAvailable("Essay") Then

                EssayText = Convert.ToString(mdvCurrent(0).Row.Item("Essay"))

            Else

                EssayText = ""

            End If

        End Get
    End Property

    ''' <summary>
    ''' Tag-like markup such as &lt;p&gt; or &lt;/p&gt; is also replaced by a space, so it is never
    ''' counted and splits the words on either side. For example, "&lt;p&gt;Hello  world&lt;/p&gt;"
    ''' becomes " Hello world " and counts 2. Empty text counts 0.
    ''' </summary>
    Private Function GetWordCount(ByVal essayString As String) As Integer
        ' Get word count by first applying a regular expression and trimming excess whitespace,
        ' then splitting the text by whitespace and counting the pieces, excluding empty entries.
        GetWordCount = Regex.Replace(essayString, "<[/\]?[A-Z][A-Z0-9]*\b[^>]*>|\s+", " ", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant).Trim().Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Length
    End Function

    ''' <summary>
    ''' Recomputed from EssayText on every read; no count is stored.
    ''' </summary>
    Public ReadOnly Property WordCount() As Integer
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the number of words in the EssayText.
            '-------------------------------------------------------------

            WordCount = GetWordCount(EssayText)

        End Get
    End Property

    Public ReadOnly Property ResponseXml() As String
        Get
            '-------------------------------------------------------------
            'PURPOSE: Returns the text in the XML format as given by the
            'student in the current essay response.
            '-------------------------------------------------------------

            If FieldIsAvailable("ResponseXML") Then

                ResponseXml = Convert.ToString(mdvCurrent(0).Row.Item("ResponseXML"))

            Else

                ResponseXml = ""

            End If

        End Get
    End Property

End Class
