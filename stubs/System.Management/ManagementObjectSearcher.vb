' Stand-in for WMI (System.Management) on machines without it. It answers the Win32_PnPEntity
' query for the Ports class as Windows does: one entry a serial port that the OS lists now, its
' friendly name ending in "(<port>)". Any other query finds nothing.
Imports System.Collections.ObjectModel
Imports System.IO.Ports

Public Class ManagementObjectSearcher
    Implements IDisposable

    Private Const PortsClassGuid As String = "{4D36E978-E325-11CE-BFC1-08002BE10318}"
    Private ReadOnly Query As String

    Public Sub New(ByVal queryString As String)
        Query = queryString
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim Result As New ManagementObjectCollection
        If Query.IndexOf("Win32_PnPEntity", StringComparison.OrdinalIgnoreCase) > -1 AndAlso
           Query.IndexOf(PortsClassGuid, StringComparison.OrdinalIgnoreCase) > -1 Then
            For Each PortName As String In SerialPort.GetPortNames
                Dim Kind As String = If(PortName.Contains("ttyS"), "Communications Port", "USB Serial Device")
                Result.Add(New ManagementObject(Kind & " (" & PortName & ")"))
            Next
        End If
        Return Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

Public Class ManagementObjectCollection
    Inherits Collection(Of ManagementObject)
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class ManagementObject
    Private ReadOnly FriendlyName As String

    Friend Sub New(ByVal Name As String)
        FriendlyName = Name
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            If propertyName = "Name" Then Return FriendlyName
            Return Nothing
        End Get
    End Property
End Class
