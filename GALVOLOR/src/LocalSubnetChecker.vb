Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation

''' <summary> 
''' Utility functions that deal with IPv4 subnets. 
''' </summary> 
Public Class LocalSubnetChecker

    Private Sub New()
        ' This class is designed as a container for utility functions, so its instances should not be created. 
    End Sub

    ''' <summary>
    ''' Returns True only when localIPAddress is a unicast address of an adapter that is Up and
    ''' remoteIPAddress lies in that address's IPv4 subnet, or when both addresses are IPv6
    ''' link-local. A local address not found on any running adapter gives False. Exceptions, such
    ''' as from a Nothing remote address, are logged and give False.
    ''' </summary>
    Public Shared Function CheckIsLocalSubnet(ByVal localIPAddress As IPAddress, ByVal remoteIPAddress As IPAddress) As Boolean
        Dim Stage As Integer
        Try
            Stage = 10
            If (remoteIPAddress.AddressFamily = AddressFamily.InterNetwork) Then

                Stage = 20
                Dim adapters() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces
                Dim adapter As NetworkInterface
                For Each adapter In adapters
                    Stage = 30
                    If (adapter.OperationalStatus = OperationalStatus.Up) Then
                        Stage = 40
                        Dim coll As UnicastIPAddressInformationCollection = adapter.GetIPProperties().UnicastAddresses
                        Stage = 50
                        If (Not coll Is Nothing) Then
                            Stage = 60
                            For Each info As UnicastIPAddressInformation In coll
                                Stage = 70
                                If (localIPAddress.Equals(info.Address)) Then
                                    Stage = 80
                                    ' Entries without a usable IPv4 mask are skipped, so no subnet
                                    ' test is made for them.
                                    If (Not info.IPv4Mask Is Nothing) Then
                                        If (Not info.IPv4Mask.Equals(IPAddress.None)) Then
                                            Stage = 90
                                            If (IsInSameSubnet(localIPAddress, remoteIPAddress, info.IPv4Mask)) Then
                                                Stage = 100
                                                CheckIsLocalSubnet = True
                                                Exit Function
                                            End If
                                        End If
                                    End If
                                End If
                                Stage = 110
                            Next
                        End If
                    End If
                    Stage = 120
                Next
                Stage = 130

            ElseIf (remoteIPAddress.AddressFamily = AddressFamily.InterNetworkV6) Then
                Stage = 140
                ' No IPv6 prefix is compared; both sides being link-local counts as local. Any
                ' other IPv6 pair, and any other address family, ends in False.
                If (localIPAddress.IsIPv6LinkLocal And remoteIPAddress.IsIPv6LinkLocal) Then
                    CheckIsLocalSubnet = True
                    Exit Function
                End If

            End If
            Stage = 150
            CheckIsLocalSubnet = False
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "CheckIsLocalSubnet ", ex.Message)
            CheckIsLocalSubnet = False
        End Try
    End Function

    ''' <summary> 
    ''' Converts IPv6 prefix length to address mask. 
    ''' The code is based on an example at http://msdn.microsoft.com/en-us/library/system.net.ipaddress.ipv6mappedtoipv4(v=vs.71).aspx. 
    ''' Reference: http://tools.ietf.org/html/rfc4291 (Appendix B). 
    ''' Reference: http://technet.microsoft.com/en-us/library/cc754802.aspx (calculator to change between prefix lengths and netmasks). 
    ''' </summary> 
    ''' <param name="PrefixLength">The prefix length as defined in this subnet.</param> 
    ''' <returns>IPAddress.</returns> 
    Private Shared Function GetIPv6SubnetMaskFromPrefixLength(ByVal PrefixLength As Integer) As IPAddress

        ' Valid range is 0 to 128 inclusive. 0 gives an all-zero mask and 128 gives sixteen FF
        ' bytes.
        If PrefixLength > 128 Or PrefixLength < 0 Then Throw New ArgumentOutOfRangeException("PrefixLength")

        ' Address family of the returned address is InterNetworkV6 (the length of its address bytes is 16). 
        Dim mask As Byte() = New Byte(0 To 15) {}
        Dim b As Integer = 0
        Dim bextra As Byte

        ' Each pass fills one byte: a full FF while more than 8 bits remain, then one partial
        ' byte. For example, prefix 20 gives FF FF F0 then zeros, because FF shifted left by 4 in
        ' a Byte keeps F0.
        Do While PrefixLength <> 0
            If PrefixLength <= 8 Then
                bextra = &HFF
                bextra <<= 8 - PrefixLength
                mask(b) = bextra
                PrefixLength = 0
            Else
                mask(b) = &HFF
                PrefixLength -= 8
            End If
            b += 1

        Loop

        Return New IPAddress(mask)

    End Function
    ''' <summary> 
    ''' Calculates the network portion of the address, while also validating the parameters. 
    ''' </summary> 
    ''' <param name="address">Address.</param> 
    ''' <param name="subnetMask">Subnet mask.</param> 
    ''' <returns>IPAddress.</returns> 
    '''<remarks>The lengths of IP address and subnet mask must match, because IPv4-masks cannot be applied to IPv6-addresses and vice versa. 
    ''' Also, IPAddress objects represent only IP address without any additional information such as subnet identifier, so the network cannot be extracted from IP address, except manually.</remarks> 
    Private Shared Function GetNetworkAddress(ByVal address As IPAddress, ByVal subnetMask As IPAddress) As IPAddress

        Try
            Dim network() As Byte = address.GetAddressBytes
            Dim mask() As Byte = subnetMask.GetAddressBytes

            ' A 4-byte IPv4 mask cannot apply to a 16-byte IPv6 address; the mismatch is logged
            ' and Nothing is returned.
            If (network.Length <> mask.Length) Then
                Throw New ArgumentException("Lengths of IP address and subnet mask do not match.")
            End If

            Dim broadcast() As Byte = New Byte(network.Length - 1) {}

            For i As Integer = 0 To broadcast.Length - 1
                ' This does not validate subnet mask (such as 255.0.255.0) 
                broadcast(i) = network(i) And mask(i)
            Next

            ' release memory 
            network = Nothing
            mask = Nothing
            Return New IPAddress(broadcast)
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "GetNetworkAddress", ex.Message)
            Return Nothing
        End Try
    End Function

    Private Shared Function IsInSameSubnet(ByVal address As IPAddress, ByVal address2 As IPAddress, ByVal subnetMask As IPAddress) As Boolean
        Try
            If (address Is Nothing) Then
                Throw New ArgumentNullException("address")
            End If
            If (address2 Is Nothing) Then
                Throw New ArgumentNullException("address2")
            End If
            If (subnetMask Is Nothing) Then
                Throw New ArgumentNullException("subnetMask")
            End If
            ' If the first call returns Nothing, Equals on it throws and the Catch returns False.
            ' A Nothing second result never equals a real address.
            Dim network1 As IPAddress = LocalSubnetChecker.GetNetworkAddress(address, subnetMask)
            Dim network2 As IPAddress = LocalSubnetChecker.GetNetworkAddress(address2, subnetMask)
            IsInSameSubnet = network1.Equals(network2)
        Catch ex As Exception
            Common.hsWritelogEx("dalraTo", "IsInSameSubnet", ex.Message)
            IsInSameSubnet = False
        End Try

    End Function
End Class
