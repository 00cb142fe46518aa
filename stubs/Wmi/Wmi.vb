' Stand-in for WMI (System.Management): Mono's ManagementObjectSearcher.Get throws
' NotImplementedException. Only the members KIMonitor's login watch uses are here. A query on
' Win32_ComputerSystem is answered from this machine: one object whose UserName is the console
' user as MachineName\name, taken from the USER environment variable, or Nothing when USER is
' unset or empty (nobody at the console). Other classes give an empty collection.

Public Class ManagementObjectSearcher
    Inherits System.ComponentModel.Component
    Private ReadOnly _sQuery As String

    Public Sub New(ByVal sQuery As String)
        _sQuery = sQuery
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim result As New ManagementObjectCollection
        If _sQuery.IndexOf("Win32_ComputerSystem", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Dim sUser As String = Environment.GetEnvironmentVariable("USER")
            Dim computer As New ManagementObject
            computer.Properties("UserName") = If(String.IsNullOrEmpty(sUser), Nothing, Environment.MachineName & "\" & sUser)
            result.Add(computer)
        End If
        Return result
    End Function
End Class

Public Class ManagementObjectCollection
    Inherits List(Of ManagementObject)
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
    End Sub
End Class

Public Class ManagementObject
    Friend ReadOnly Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(ByVal sPropertyName As String) As Object
        Get
            Return Properties(sPropertyName)
        End Get
    End Property
End Class
