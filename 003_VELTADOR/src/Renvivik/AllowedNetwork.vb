' Represents a network range, given as a network address plus subnet mask, with the access type
' that applies to addresses inside it. IsAccessAllowed tests an address by masking it byte by
' byte. Equality, including the operators, compares address, mask and access type.
Imports System.Net
Imports BRIDATOR.Utilities
Imports System.Runtime.CompilerServices

Namespace Renvivik
    Public Class AllowedNetwork
        Implements IEquatable(Of AllowedNetwork)

#Region "New Methods"

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="networkId">Network ID</param>
        ''' <param name="subnetMask">Subnet Mask</param>
        ''' <param name="accessType">Access Type</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal networkId As String, ByVal subnetMask As String, ByVal accessType As EAccessType)
            ' IPAddress.Parse throws FormatException for text that is not an address and
            ' ArgumentNullException for Nothing, so a bad network id or mask fails construction;
            ' either string may be IPv4 or IPv6.
            Me.NetworkId = IPAddress.Parse(networkId)
            Me.SubnetMask = IPAddress.Parse(subnetMask)
            Me.AccessType = accessType
        End Sub

#End Region

#Region "Properties"

        Public Property [NetworkId]() As IPAddress


        Public Property [SubnetMask]() As IPAddress


        Public Property [AccessType]() As EAccessType

        Public Property [NetworkValue]() As Long

        Public Property [SubnetMaskAsLong]() As Long

#End Region

#Region "New Methods"

        ''' <summary>
        ''' Equates to another network
        ''' </summary>
        ''' <param name="other">Another network</param>
        ''' <returns>True if the networks are equal, false otherwise</returns>
        Public Overloads Function Equals(ByVal other As AllowedNetwork) As Boolean Implements IEquatable(Of AllowedNetwork).Equals
            Return (Me.NetworkId.Equals(other.NetworkId) AndAlso _
             Me.SubnetMask.Equals(other.SubnetMask) AndAlso _
             Me.AccessType.Equals(other.AccessType))
        End Function

        ''' <summary>
        ''' Any argument that is not an AllowedNetwork, including Nothing, compares unequal;
        ''' otherwise the typed overload decides.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As AllowedNetwork = TryCast(obj, AllowedNetwork)
            If other Is Nothing Then Return False
            Return Me.Equals(other)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim hashCode As Integer = 0


            Return hashCode
        End Function


        Public Function IsAccessAllowed(ByVal ipAddress As IPAddress) As Boolean
            ' The address is allowed when it lies in the network: its bits under the mask match the
            ' network's. An address of the other family (IPv4 against IPv6) is not allowed.
            Dim address As Byte() = ipAddress.GetAddressBytes(), network As Byte() = Me.NetworkId.GetAddressBytes(), mask As Byte() = Me.SubnetMask.GetAddressBytes()
            If address.Length <> network.Length OrElse mask.Length <> network.Length Then Return False
            For i As Integer = 0 To address.Length - 1
                If (address(i) And mask(i)) <> (network(i) And mask(i)) Then Return False
            Next
            Return True
        End Function


        Public Overrides Function ToString() As String
            Return Me.NetworkId.ToString()
        End Function

#End Region


#Region "Operators"

        ''' <summary>
        ''' The operators bind to the typed Equals. IPAddress.Equals compares the parsed addresses,
        ''' so two networks parsed from text that yields the same address and mask, with the same
        ''' access type, are equal.
        ''' </summary>
        Public Shared Operator =(ByVal left As AllowedNetwork, ByVal right As AllowedNetwork) As Boolean
            Return left.Equals(right)
        End Operator

        Public Shared Operator <>(ByVal left As AllowedNetwork, ByVal right As AllowedNetwork) As Boolean
            Return Not left.Equals(right)
        End Operator

#End Region

    End Class
End Namespace
