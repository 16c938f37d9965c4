Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Diagnostics

Public Class NicUtil
    ''' <summary>
    ''' A NicName containing "ip:mask" selects interfaces by exact address and mask. The pattern is
    ''' not anchored, so any text containing that form takes this path. Any other NicName is matched
    ''' against interface names.
    ''' </summary>
    Public Shared Function FindNICs(NicName As String) As Dictionary(Of String, NetworkInterface)
        Dim m As Match
        Dim regex As New Regex("(?<IP>\d+\.\d+\.\d+\.\d+):(?<MASK>\d+\.\d+\.\d+\.\d+)")
        m = regex.Match(NicName)

        If m.Success Then
            Return NicUtil.FindNICs(m.Groups("IP").ToString, m.Groups("MASK").ToString)
        End If

        Dim NICS As New Dictionary(Of String, NetworkInterface)
        ' Get a list of all network interfaces (usually one per network card, dialup, and VPN connection)
        Dim networkInterfaces() As NetworkInterface
        networkInterfaces = NetworkInterface.GetAllNetworkInterfaces

        For Each network As NetworkInterface In networkInterfaces      ' Read the IP configuration for each network 
            If network.OperationalStatus = OperationalStatus.Up Then
                ' NicName goes into the pattern unescaped, so regex metacharacters in it take
                ' effect and an invalid pattern throws ArgumentException. A non-empty name must
                ' match the whole interface name; an empty name gives an empty pattern that
                ' matches every interface that is up.
                regex = New Regex(String.Format(IIf(NicName = "", "{0}", "^{0}$"), NicName))
                If regex.Match(network.Name).Success Then
                    Dim properties As IPInterfaceProperties = network.GetIPProperties()      ' UnicastIPAddressInformationCollection Class : Provides the collection used to store multiple UnicastIPAddressInformation instances.
                    For Each uniCast As UnicastIPAddressInformation In properties.UnicastAddresses
                        If uniCast.Address.AddressFamily = AddressFamily.InterNetwork Then
                            Debug.Print("IP address: {0}", uniCast.Address)
                            ' The IPv4 form of a subnet mask can be displayed as dotted quad form (a 32-bit notation like "255.255.0.0"). 
                            Debug.Print("Subnet mask: {0}", uniCast.IPv4Mask)
                            ' An interface with two IPv4 addresses comes here twice under the
                            ' same name and is kept once.
                            NICS(network.Name) = network
                        End If
                    Next
                End If
            End If
        Next
        Return NICS
    End Function

    Public Shared Function FindNICs(Ip As String, Mask As String) As Dictionary(Of String, NetworkInterface)
        Dim NICS As New Dictionary(Of String, NetworkInterface)
        ' Get a list of all network interfaces (usually one per network card, dialup, and VPN connection)
        Dim networkInterfaces() As NetworkInterface
        networkInterfaces = NetworkInterface.GetAllNetworkInterfaces

        For Each network As NetworkInterface In networkInterfaces      ' Read the IP configuration for each network 
            If network.OperationalStatus = OperationalStatus.Up Then
                Dim properties As IPInterfaceProperties = network.GetIPProperties()      ' UnicastIPAddressInformationCollection Class : Provides the collection used to store multiple UnicastIPAddressInformation instances.
                For Each uniCast As UnicastIPAddressInformation In properties.UnicastAddresses
                    If uniCast.Address.AddressFamily = AddressFamily.InterNetwork Then
                        ' The IPv4 form of a subnet mask can be displayed as dotted quad form (a 32-bit notation like "255.255.0.0"). 
                        If uniCast.Address.ToString = Ip AndAlso uniCast.IPv4Mask.ToString = Mask Then
                            NICS.Add(network.Name, network)
                        End If
                    End If
                Next
            End If
        Next
        Return NICS
    End Function

    Public Shared Function FindBoardcastIP(ni As NetworkInterface) As IPAddress
        Dim ip As IPAddress = Nothing
        If ni IsNot Nothing Then
            Dim properties As IPInterfaceProperties = ni.GetIPProperties()      ' UnicastIPAddressInformationCollection Class : Provides the collection used to store multiple UnicastIPAddressInformation instances.
            For Each uniCast As UnicastIPAddressInformation In properties.UnicastAddresses
                If uniCast.Address.AddressFamily <> AddressFamily.InterNetwork Then
                    Continue For
                End If
                Debug.Print("IP address: {0}", uniCast.Address)
                ' The IPv4 form of a subnet mask can be displayed as dotted quad form (a 32-bit notation like "255.255.0.0"). 
                Debug.Print("Subnet mask: {0}", uniCast.IPv4Mask)

                Dim regex As Regex = New Regex("(?<V1>\d+)\.(?<V2>\d+)\.(?<V3>\d+)\.(?<V4>\d+)")
                Dim m1 As Match = regex.Match(uniCast.Address.ToString)
                Dim m2 As Match = regex.Match(uniCast.IPv4Mask.ToString())

                ' The captured digits become Integers through implicit string conversion.
                Dim n1 As Integer = m1.Groups("V1").ToString
                Dim n2 As Integer = m1.Groups("V2").ToString
                Dim n3 As Integer = m1.Groups("V3").ToString
                Dim n4 As Integer = m1.Groups("V4").ToString

                Dim y1 As Integer = m2.Groups("V1").ToString
                Dim y2 As Integer = m2.Groups("V2").ToString
                Dim y3 As Integer = m2.Groups("V3").ToString
                Dim y4 As Integer = m2.Groups("V4").ToString

                ip = IPAddress.Parse(String.Format("{0}.{1}.{2}.{3}", n1 Or (y1 Xor 255), n2 Or (y2 Xor 255), n3 Or (y3 Xor 255), n4 Or (y4 Xor 255)))
                ' Only the first IPv4 address is used. An interface with no IPv4 address returns
                ' Nothing.
                Exit For
            Next
        Else
            ' With no interface given, the limited broadcast address is returned.
            ip = IPAddress.Parse("255.255.255.255")
        End If

        Return ip
    End Function

    ''' <summary>
    ''' Returns the first IPv4 address as text, or "" when there is none. NIC must not be Nothing.
    ''' </summary>
    Public Shared Function GetIP4(NIC As NetworkInterface) As String
        Dim properties As IPInterfaceProperties = NIC.GetIPProperties()      ' UnicastIPAddressInformationCollection Class : Provides the collection used to store multiple UnicastIPAddressInformation instances.
        For Each uniCast As UnicastIPAddressInformation In properties.UnicastAddresses
            If uniCast.Address.AddressFamily <> AddressFamily.InterNetwork Then
                Continue For
            End If
            Return uniCast.Address.ToString()
        Next
        Return ""
    End Function
End Class
