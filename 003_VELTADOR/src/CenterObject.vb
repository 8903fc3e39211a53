Option Strict Off
Option Explicit On 

Imports System.Xml
Imports VELTADOR.Storage
Imports VELTADOR.Storage.VELTADORUtility

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM and script callers reach
''' these members only through late binding.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True), _
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class CenterObject

#Region "ASP Object Properties"

    ''' <summary>
    ''' Center XML
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property CenterXML() As XmlElement
        Set(ByVal Value As XmlElement)
            ' Nothing in this class loads center data, so CenterXML must be set before any
            ' property is read.
            mobjCenter = Value
        End Set
    End Property

#End Region

    Private mobjCenter As XmlElement

    ''' <summary>
    ''' Center's address
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Address() As String
        Get
            ' Each property reads one named value from the center XML and returns an empty string
            ' when it is missing. The property name and the field name match for every member.
            Dim strAddress As String = GetPropertyValue(mobjCenter, "Address", "", False)
            Return strAddress
        End Get
    End Property

    ''' <summary>
    ''' Center's city
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property City() As String
        Get
            Dim strCity As String = GetPropertyValue(mobjCenter, "City", "", False)
            Return strCity
        End Get
    End Property

    ''' <summary>
    ''' Center's state
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property State() As String
        Get
            Dim strState As String = GetPropertyValue(mobjCenter, "State", "", False)
            Return strState
        End Get
    End Property

    ''' <summary>
    ''' Center's country
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Country() As String
        Get
            Dim strCountry As String = GetPropertyValue(mobjCenter, "Country", "", False)
            Return strCountry
        End Get
    End Property

    ''' <summary>
    ''' Center's phone country code
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PhoneCountryCode() As String
        Get
            Dim strAreaCode As String = GetPropertyValue(mobjCenter, "PhoneCountryCode", "", False)
            Return strAreaCode
        End Get
    End Property

    ''' <summary>
    ''' Testing center phone number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Phone() As String
        Get
            Dim strPhoneNumber As String = GetPropertyValue(mobjCenter, "Phone", "", False)
            Return strPhoneNumber
        End Get
    End Property

    ''' <summary>
    ''' Testing center station number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property StationNumber() As String
        Get
            Dim strStationNumber As String = GetPropertyValue(mobjCenter, "StationNumber", "", False)
            Return strStationNumber
        End Get
    End Property

    ''' <summary>
    ''' Test center PC processor type
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ProcessorType() As String
        Get
            Dim strProcessorType As String = GetPropertyValue(mobjCenter, "ProcessorType", "", False)
            Return strProcessorType
        End Get
    End Property

    ''' <summary>
    ''' Test center PC memory size
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MemorySize() As String
        Get
            Dim strMemorySize As String = GetPropertyValue(mobjCenter, "MemorySize", "", False)
            Return strMemorySize
        End Get
    End Property

    ''' <summary>
    ''' Testing Center PC type
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property PCType() As String
        Get
            Dim strPCType As String = GetPropertyValue(mobjCenter, "PCType", "", False)
            Return strPCType
        End Get
    End Property

End Class
