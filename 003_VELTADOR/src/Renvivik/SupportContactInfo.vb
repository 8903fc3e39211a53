' Carries one support contact's hierarchy level, organization type, names, email and phone. The
' constructor copies each argument as given, without checks.
Namespace Renvivik
''' <summary>
''' Runtime serialization also needs every field to be serializable, which holds here because all of
''' them are strings or integers.
''' </summary>
<Serializable()>
Public Class SupportContactInfo

    Public Sub New(HierarchyLevel As Integer, OrgType As String, FirstName As String, MiddleName As String, LastName As String, Email As String, Phone As String)
        Me.HierarchyLevel = HierarchyLevel
        Me.OrgType = OrgType
        Me.FirstName = FirstName
        Me.MiddleName = MiddleName
        Me.LastName = LastName
        Me.Email = Email
        Me.Phone = Phone
    End Sub

    Public Property HierarchyLevel As Integer
    Public Property OrgType As String
    Public Property FirstName As String
    Public Property MiddleName As String
    Public Property LastName As String
    Public Property Email As String
    Public Property Phone As String
End Class
End Namespace
