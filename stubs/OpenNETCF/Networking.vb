' Stand-in for OpenNETCF.Net, the Compact Framework network library of the terminal: only the
' members the program calls, read from this machine's System.Net.NetworkInformation.
Imports System.Collections.Generic
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace OpenNETCF.Net

    Public Enum AdapterType
        Other
        Ethernet
    End Enum

    Public Class Adapter
        Private ReadOnly _Nic As NetworkInterface

        Friend Sub New(ByVal Nic As NetworkInterface)
            _Nic = Nic
        End Sub

        Public ReadOnly Property Type As AdapterType
            Get
                If _Nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet OrElse _Nic.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then Return AdapterType.Ethernet
                Return AdapterType.Other
            End Get
        End Property

        Public ReadOnly Property MacAddress As Byte()
            Get
                Return _Nic.GetPhysicalAddress.GetAddressBytes
            End Get
        End Property

        Public ReadOnly Property CurrentIpAddress As String
            Get
                For Each Address As UnicastIPAddressInformation In _Nic.GetIPProperties.UnicastAddresses
                    If Address.Address.AddressFamily = AddressFamily.InterNetwork Then Return Address.Address.ToString
                Next
                Return "0.0.0.0"
            End Get
        End Property

        Public ReadOnly Property DhcpEnabled As Boolean
            Get
                Try
                    Return _Nic.GetIPProperties.GetIPv4Properties.IsDhcpEnabled
                Catch ex As Exception
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>A wired adapter has no signal: 0, as on the terminal's cradle.</summary>
        Public ReadOnly Property SignalStrengthInDecibels As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    Public Class AdapterCollection
        Inherits List(Of Adapter)
    End Class

    Public Class Networking
        Public Shared Function GetAdapters() As AdapterCollection
            Dim Adapters As New AdapterCollection
            For Each Nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                ' The adapters that are up, as the terminal lists its working ones.
                If Nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback And Nic.OperationalStatus = OperationalStatus.Up Then Adapters.Add(New Adapter(Nic))
            Next
            Return Adapters
        End Function
    End Class

End Namespace
