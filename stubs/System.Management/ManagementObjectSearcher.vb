' Stand-in for the framework's System.Management (WMI), whose ManagementObjectSearcher.Get Mono
' does not implement. It holds only what rentanor.License calls, and answers its query for the
' network adapters' MAC addresses from this machine's own adapters.
Imports System.Net.NetworkInformation

Namespace System.Management
    Public Class ManagementObjectSearcher
        Public Sub New(ByVal queryString As String)
        End Sub

        ''' <summary>
        ''' One object for each adapter that has a MAC address, written as WMI writes it
        ''' ("02:FC:00:00:00:01").
        ''' </summary>
        Public Function [Get]() As ManagementObjectCollection
            Dim found As New ManagementObjectCollection
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                Dim mac As Byte() = nic.GetPhysicalAddress().GetAddressBytes()
                If Array.Exists(mac, Function(b) b <> 0) Then
                    Dim obj As New ManagementObject
                    obj.Properties("MACAddress") = BitConverter.ToString(mac).Replace("-", ":")
                    found.Add(obj)
                End If
            Next
            Return found
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Friend Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return Properties(propertyName)
            End Get
        End Property
    End Class
End Namespace
