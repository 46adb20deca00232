' Finds the local network interface Windows would use to reach an address by calling the iphlpapi
' routing functions, then matches that index against the .NET NetworkInterface list. GetBestIndex
' feeds GetBestInterfaceToDestination. ConvertServerNameToIPAddress uses that to pick a routable
' address for a server name, and GetBestInterfaceSpeed uses it to report that interface's speed.
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Public Module NetworkInterface
    ''' <summary>
    ''' Return codes of the iphlpapi calls; only Success is tested, and any other value leads to -1.
    ''' </summary>
    Private Enum ResultEnum As UInteger
        Success = 0
        NoData = 232
        BufferOverflow = 111
        InvalidParameter = 87
    End Enum

    ''' <summary>
    ''' Takes an IPv4 address packed into a UInteger in network byte order.
    ''' </summary>
    <DllImport("iphlpapi.dll", CharSet:=CharSet.Ansi)>
    Private Function GetBestInterface(destinationAddress As UInteger, ByRef bestInterfaceIndex As IntPtr) As ResultEnum
    End Function

    ''' <summary>
    ''' Returns the index of the interface Windows would use to reach an address given as a sockaddr.
    ''' </summary>
    <DllImport("iphlpapi.dll")>
    Private Function GetBestInterfaceEx(destinationAddress As Byte(), ByRef bestInterfaceIndex As Integer) As ResultEnum
    End Function

    ''' <summary>
    ''' IPv6 addresses go through GetBestInterfaceEx, using a sockaddr built from an IPEndPoint with
    ''' port 0 and copied byte by byte out of SocketAddress; other families go through
    ''' GetBestInterface. A failing call or any exception gives -1, which matches no interface
    ''' index.
    ''' </summary>
    Public Function GetBestIndex(ByVal destinationAddress As IPAddress) As Integer
        Try
            If destinationAddress.AddressFamily = AddressFamily.InterNetworkV6 Then
                Dim sockAddr As SocketAddress = New IPEndPoint(destinationAddress, 0).Serialize
                Dim sockAddrBytes(sockAddr.Size - 1) As Byte
                For i As Integer = 0 To sockAddr.Size - 1
                    sockAddrBytes(i) = sockAddr(i)
                Next
                Dim indexEx As Integer = 0
                If NetworkInterface.GetBestInterfaceEx(sockAddrBytes, indexEx) = ResultEnum.Success Then
                    Return indexEx
                End If
                Return -1
            End If
            Dim uAddr As UInteger = BitConverter.ToUInt32(destinationAddress.GetAddressBytes, 0)

            Dim index As IntPtr = IntPtr.Zero
            Dim result As ResultEnum = NetworkInterface.GetBestInterface(uAddr, index)
            If result = ResultEnum.Success Then
                Return index.ToInt32
            End If
        Catch
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first interface in enumeration order whose IPv4 or IPv6 index equals the routing
    ''' index, or Nothing when none does, including when GetBestIndex gave -1.
    ''' </summary>
    Public Function GetBestInterfaceToDestination(destinationAddress As IPAddress) As System.Net.NetworkInformation.NetworkInterface
        Dim destinationInterfaceIndex As Integer = GetBestIndex(destinationAddress)
        For Each currentInterface As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
            Dim currentInterfaceProperities As IPInterfaceProperties = currentInterface.GetIPProperties
            If currentInterfaceProperities IsNot Nothing Then
                ' GetIPv4Properties and GetIPv6Properties throw for an interface lacking that
                ' protocol, so each is tried separately and a failure just moves on.
                Try
                    Dim IPv4InterfaceProperties As IPv4InterfaceProperties = currentInterfaceProperities.GetIPv4Properties
                    If IPv4InterfaceProperties IsNot Nothing Then
                        If IPv4InterfaceProperties.Index = destinationInterfaceIndex Then
                            Return currentInterface
                        End If
                    End If
                Catch
                End Try
                Try
                    Dim IPv6InterfaceProperties As IPv6InterfaceProperties = currentInterfaceProperities.GetIPv6Properties
                    If IPv6InterfaceProperties IsNot Nothing Then
                        If IPv6InterfaceProperties.Index = destinationInterfaceIndex Then
                            Return currentInterface
                        End If
                    End If
                Catch
                End Try
            End If
        Next
        Return Nothing
    End Function

    Public Function ConvertServerNameToIPAddress(serverName As String) As IPAddress
        ' Do nothing if the call was initiated with a null, empty, or undefined server name
        If String.IsNullOrEmpty(serverName) OrElse Regex.IsMatch(serverName, "^[A-Za-z]:") OrElse serverName = "." Then
            Return Nothing
        Else
            ' Make sure the connection server name has an underlying IP address
            Dim serverAddress As IPAddress = Nothing
            ' A literal IP address is returned as is, without checking for a route.
            If Not IPAddress.TryParse(serverName, serverAddress) Then
                ' Dns.GetHostEntry throws when the name cannot be resolved; that exception is not
                ' caught here and reaches the caller.
                Dim host As IPHostEntry = Dns.GetHostEntry(serverName)

                If (host Is Nothing) Then
                    Return Nothing
                End If

                If (host.AddressList.Any = False) Then
                    Return Nothing
                End If

                '' Test each address to find one that has a route from this system
                serverAddress = (From al As IPAddress In host.AddressList() Where GetBestInterfaceToDestination(al) IsNot Nothing).FirstOrDefault

                ' Addresses are tried in DNS order and the first with a matching local interface
                ' wins; Nothing means none of them matched.
                If serverAddress Is Nothing Then
                    Return Nothing ' Null serverAddress means give up on further server connection processing, probably because all addresses timed out
                End If
            End If

            ' If here, then serverAddress is alright
            Return serverAddress
        End If
    End Function

    ''' <summary>
    ''' Nothing when the address is Nothing or no local interface matches it.
    ''' </summary>
    Public Function GetBestInterfaceSpeed(ipAddress As System.Net.IPAddress) As Double?
        If ipAddress Is Nothing Then
            Return Nothing
        End If

        Dim bestInterface As System.Net.NetworkInformation.NetworkInterface

        bestInterface = GetBestInterfaceToDestination(ipAddress)

        If bestInterface Is Nothing Then
            Return Nothing
        Else
            ' NetworkInterface.Speed is in bits per second, so this gives megabits per second: an
            ' adapter reporting 1000000000 returns 1000.
            Return bestInterface.Speed / (1000 * 1000)
        End If
    End Function
End Module
