''' <summary>
''' Carries one exam document's name, file path, timestamp, template flag and a FileSystemWatcher
''' reference as plain read/write properties, with no validation or change notification.
''' </summary>
Public Class ExamDoc
    Private _Name As String
    Private _FileName As String
    Private _DateTimeStamp As Date
    Private _IsTemplate As Boolean
    ''' <summary>
    ''' Only stored: nothing here creates, starts or disposes the watcher, so the code that assigns
    ''' it manages its lifetime.
    ''' </summary>
    Private _FileMonitor As IO.FileSystemWatcher

    Public Sub New()
        ' Set through the property, so a new document starts as a non-template.
        IsTemplate = False
    End Sub

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal Value As String)
            _FileName = Value
        End Set
    End Property

    Public Property DateTimeStamp() As Date
        Get
            Return _DateTimeStamp
        End Get
        Set(ByVal Value As Date)
            _DateTimeStamp = Value
        End Set
    End Property

    Public Property IsTemplate() As Boolean
        Get
            Return _IsTemplate
        End Get
        Set(ByVal Value As Boolean)
            _IsTemplate = Value
        End Set
    End Property

    Public Property FileMonitor() As IO.FileSystemWatcher
        Get
            Return _FileMonitor
        End Get
        Set(ByVal Value As IO.FileSystemWatcher)
            _FileMonitor = Value
        End Set
    End Property
End Class
