' Exposes the order-product record for one result as read-only properties, fetched from storage on
' first read. StorageObject and ResultID must be set before any property is read. Each getter
' calls FieldIsAvailable, which loads the DataSet once, rebuilds a view over its first table and
' checks the column in that view's first row. Missing data, no rows or a null column yields False
' or an empty string instead of an error.
Option Strict Off
Option Explicit On

Imports System.Web
Imports BRIDATOR.Utilities

<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class OrderProductObject

    Private mlngResultID As Long

    Private mobjStorage As VELTADOR.Storage.IStorage

    ''' <summary>
    ''' Kept after the first fetch that returns a DataSet, so setting ResultID afterwards does not
    ''' reload it. If the fetch returns Nothing, it is tried again on the next read.
    ''' </summary>
    Private mdsOrderProduct As DataSet
    Private mdvCurrent As DataView

    Private Sub GetOrderProductRecord()

        If mdsOrderProduct Is Nothing Then
            mdsOrderProduct = mobjStorage.GetOrderProductRecord(mlngResultID)
        End If


        If Not mdsOrderProduct Is Nothing Then
            If mdsOrderProduct.Tables.Count Then
                ' An empty filter and sort with CurrentRows keep every current row in table order,
                ' so index 0 is the table's first row.
                mdvCurrent = New DataView(mdsOrderProduct.Tables(0), "", "", DataViewRowState.CurrentRows)
            End If
        End If

    End Sub

    Public WriteOnly Property ResultID() As Long
        Set(ByVal Value As Long)
            mlngResultID = Value
        End Set
    End Property

    Public WriteOnly Property StorageObject() As VELTADOR.Storage.IStorage
        Set(ByVal Value As VELTADOR.Storage.IStorage)
            mobjStorage = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the record has at least one row and strField is not DBNull in its
    ''' first row. DataRow.IsNull throws if the table has no column by that name.
    ''' </summary>
    Private Function FieldIsAvailable(ByVal strField As String) As Boolean
        GetOrderProductRecord()
        If Not mdvCurrent Is Nothing Then
            If mdvCurrent.Count Then
                If Not mdvCurrent(0).Row.IsNull(strField) Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    Public ReadOnly Property Expired() As Boolean
        Get
            If FieldIsAvailable("Expired") Then
                ' Convert.ToBoolean accepts a Boolean, a numeric value (where non-zero is True) or
                ' the text True or False.
                Expired = Convert.ToBoolean(mdvCurrent(0).Row.Item("Expired"))
            Else
                Expired = False
            End If
        End Get
    End Property

    Public ReadOnly Property Code() As String
        Get
            If FieldIsAvailable("Code") Then
                Code = Convert.ToString(mdvCurrent(0).Row.Item("Code"))
            Else
                Code = String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            If FieldIsAvailable("Description") Then
                Description = Convert.ToString(mdvCurrent(0).Row.Item("Description"))
            Else
                Description = String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property ShortDescription() As String
        Get
            If FieldIsAvailable("ShortDescription") Then
                ShortDescription = Convert.ToString(mdvCurrent(0).Row.Item("ShortDescription"))
            Else
                ShortDescription = String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property PackageCode() As String
        Get
            If FieldIsAvailable("PackageCode") Then
                PackageCode = Convert.ToString(mdvCurrent(0).Row.Item("PackageCode"))
            Else
                PackageCode = String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property PackageDescription() As String
        Get
            ' This property reads the PackageFullDescription column, whose name differs from the
            ' property's.
            If FieldIsAvailable("PackageFullDescription") Then
                PackageDescription = Convert.ToString(mdvCurrent(0).Row.Item("PackageFullDescription"))
            Else
                PackageDescription = String.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property PackageShortDescription() As String
        Get
            If FieldIsAvailable("PackageShortDescription") Then
                PackageShortDescription = Convert.ToString(mdvCurrent(0).Row.Item("PackageShortDescription"))
            Else
                PackageShortDescription = String.Empty
            End If
        End Get
    End Property

End Class
