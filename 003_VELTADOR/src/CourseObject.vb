' Exposes read-only course and term attributes to COM callers by lazily fetching an XML document
' for one result ID from the IStorage object and reading attributes of its root element.
' StorageObject and ResultID must be set before any getter is read. The first getter triggers a
' single fetch, and every later getter reads the same cached element.
Imports System.Xml
Imports VELTADOR.Storage

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class CourseObject

	Private mobjCourse As XmlElement
	Private mlngResultID As Long

	Private mobjStorage As IStorage
	''' <summary>
	''' Set once a fetch has been attempted with a nonzero result ID, even when storage returned
	''' Nothing, so a fetch is not repeated on later getters.
	''' </summary>
	Private mblnCourseLoaded As Boolean = False

	Public ReadOnly Property Code() As String
		Get
			InitializeCourseObject()
			Return VELTADORUtility.GetAttributeValue(mobjCourse, "CourseCode", "")
		End Get
	End Property

	Public ReadOnly Property Description() As String
		Get
			InitializeCourseObject()
			Return VELTADORUtility.GetAttributeValue(mobjCourse, "CourseDescription", "")
		End Get
	End Property

	Public ReadOnly Property SectionCode() As String
		Get
			InitializeCourseObject()
			Return VELTADORUtility.GetAttributeValue(mobjCourse, "CourseSectionCode", "")
		End Get
	End Property

	Public ReadOnly Property SectionNumber() As String
		Get
			InitializeCourseObject()
			Return VELTADORUtility.GetAttributeValue(mobjCourse, "SectionNumber", "")
		End Get
	End Property

	Public ReadOnly Property TermCode() As String
		Get
			InitializeCourseObject()
			Return VELTADORUtility.GetAttributeValue(mobjCourse, "TermCode", "")
		End Get
	End Property

	Public ReadOnly Property TermDescription() As String
		Get
			InitializeCourseObject()
			Return VELTADORUtility.GetAttributeValue(mobjCourse, "TermDescription", "")
		End Get
	End Property

	Public WriteOnly Property StorageObject() As IStorage
		Set(ByVal Value As IStorage)
			mobjStorage = Value
		End Set
	End Property

	Public WriteOnly Property ResultID() As Long
		Set(ByVal Value As Long)
			mlngResultID = Value
		End Set
	End Property

	Private Sub InitializeCourseObject()

		' While ResultID is still 0 nothing is fetched and the flag stays false, so setting a
		' nonzero ID afterwards still loads the course on the next getter.
		If (Not mblnCourseLoaded) AndAlso (mlngResultID <> 0) Then
			mobjCourse = Nothing
			Dim xmdResult As XmlDocument = mobjStorage.GetCourseInfo(mlngResultID)
			If Not xmdResult Is Nothing Then
				mobjCourse = xmdResult.DocumentElement
			End If
			mblnCourseLoaded = True
		End If

	End Sub
End Class
