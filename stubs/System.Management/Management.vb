' A stand-in for Windows Management Instrumentation (System.Management) where it is missing, as under Mono on Linux.
' It reads the same facts from Linux at each GetInstances: Win32_Processor from /proc/cpuinfo and cpufreq,
' Win32_BaseBoard from /sys/class/dmi/id. Any other class has no instances. Only the members that FingerPrint uses are here.
Imports System.IO

Public Class ManagementClass
    Implements IDisposable

    Private _Path As String

    Public Sub New(path As String)
        _Path = path
    End Sub

    Public Function GetInstances() As ManagementObjectCollection
        Dim result As New List(Of ManagementObject)
        Select Case _Path
            Case "Win32_Processor"
                result.Add(Processor())
            Case "Win32_BaseBoard"
                result.Add(BaseBoard())
        End Select
        Return New ManagementObjectCollection(result)
    End Function

    ''' <summary>
    ''' This is empty here, while the real ManagementClass frees its WMI resources on Dispose.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Private Shared Function Processor() As ManagementObject
        Dim cpuInfo As New Dictionary(Of String, String)
        For Each line As String In ReadLines("/proc/cpuinfo")
            Dim parts As String() = line.Split(New Char() {":"c}, 2)
            If parts.Length = 2 AndAlso Not cpuInfo.ContainsKey(parts(0).Trim()) Then
                cpuInfo.Add(parts(0).Trim(), parts(1).Trim())
            End If
        Next
        Dim result As New ManagementObject()
        result.SetValue("Name", FirstOf(cpuInfo, "model name", "CPU part"))
        result.SetValue("Manufacturer", FirstOf(cpuInfo, "vendor_id", "CPU implementer"))
        Dim maxFreq As String = ReadValue("/sys/devices/system/cpu/cpu0/cpufreq/cpuinfo_max_freq")
        Dim kHz As Long
        If Long.TryParse(maxFreq, kHz) Then
            ' This is stored as a Long, while WMI reports MaxClockSpeed as a UInt32.
            result.SetValue("MaxClockSpeed", kHz \ 1000)
        End If
        Return result
    End Function

    Private Shared Function BaseBoard() As ManagementObject
        Dim result As New ManagementObject()
        result.SetValue("Manufacturer", ReadValue("/sys/class/dmi/id/board_vendor"))
        result.SetValue("Model", ReadValue("/sys/class/dmi/id/board_version"))
        result.SetValue("Name", ReadValue("/sys/class/dmi/id/board_name"))
        result.SetValue("SerialNumber", ReadValue("/sys/class/dmi/id/board_serial"))
        Return result
    End Function

    Private Shared Function FirstOf(values As Dictionary(Of String, String), ParamArray keys As String()) As String
        For Each key As String In keys
            If values.ContainsKey(key) Then Return values(key)
        Next
        Return Nothing
    End Function

    Private Shared Function ReadLines(filename As String) As String()
        Try
            Return File.ReadAllLines(filename)
        Catch ex As Exception
            Return New String() {}
        End Try
    End Function

    Private Shared Function ReadValue(filename As String) As String
        Return String.Join(" ", ReadLines(filename)).Trim()
    End Function

End Class

Public Class ManagementObjectCollection
    Implements IEnumerable

    Private _Items As List(Of ManagementObject)

    Friend Sub New(items As List(Of ManagementObject))
        _Items = items
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _Items.GetEnumerator()
    End Function

End Class

Public Class ManagementObject

    Private _Properties As New Dictionary(Of String, Object)

    ''' <summary>
    ''' A name with no stored value gives Nothing here, including values that SetValue dropped as
    ''' empty. System.Management instead throws ManagementException for a property the class does
    ''' not have.
    ''' </summary>
    Default Public ReadOnly Property Item(name As String) As Object
        Get
            Dim result As Object = Nothing
            _Properties.TryGetValue(name, result)
            Return result
        End Get
    End Property

    Friend Sub SetValue(name As String, value As Object)
        If value IsNot Nothing AndAlso value.ToString() <> "" Then
            _Properties(name) = value
        End If
    End Sub

End Class
