Imports System.Text
Imports System.Management
Imports System.Security.Cryptography

''' <summary>
''' Builds a per-machine identifier from WMI hardware properties and reduces it to a fixed-length
''' hex hash. Only Value is public; it reaches WMI through cpuId and baseId, which call identifier,
''' which gets its ManagementClass from the shared class cache.
''' </summary>
Public Class FingerPrint


    ''' <summary>
    ''' Holds the hash after the first call. GetHash never returns an empty string, so the WMI
    ''' queries run once per process in normal use.
    ''' </summary>
    Private Shared cachedFingerPrint As String = String.Empty
    Public Shared Function Value() As String
        If String.IsNullOrEmpty(cachedFingerPrint) Then
            ' Only the processor and baseboard descriptions feed the hash, so changes to BIOS,
            ' disk, video or network hardware do not change the value.
            cachedFingerPrint = GetHash(String.Format("{0}{1}", cpuId(), baseId()))
        End If
        Return cachedFingerPrint
    End Function
    Private Shared Function GetHash(s As String) As String
        Dim sec As New MD5CryptoServiceProvider()
        ' ASCIIEncoding turns any character outside 0 to 127 into '?', so two descriptions that
        ' differ only in such characters hash the same.
        Dim bt As Byte() = (New System.Text.ASCIIEncoding()).GetBytes(s)
        ' MD5 yields 16 bytes, which GetHexString renders as 32 hex digits plus 7 dashes, 39
        ' characters in all.
        Return GetHexString(sec.ComputeHash(bt))
    End Function

    ''' <summary>
    ''' Writes each byte as two uppercase hex digits, high nibble first, with a dash after every
    ''' second byte except the last. For bytes AB 3C 05 the result is "AB3C-05", and a 16-byte hash
    ''' gives eight groups of four digits.
    ''' </summary>
    Private Shared Function GetHexString(bt As Byte()) As String
        Dim s As String = String.Empty
        For i As Integer = 0 To bt.Length - 1
            Dim b As Byte = bt(i)
            Dim n1 As Integer, n2 As Integer
            ' n1 is the low nibble and n2 the high one, each from 0 to 15. Values 10 to 15 map to
            ' 'A' through 'F' by offsetting from AscW("A").
            n1 = b And 15
            n2 = (b >> 4) And 15
            If n2 > 9 Then
                s += ChrW((n2 - 10) + AscW("A"))
            Else
                s += n2.ToString()
            End If
            If n1 > 9 Then
                s += ChrW((n1 - 10) + AscW("A"))
            Else
                s += n1.ToString()
            End If
            ' i + 1 counts the bytes written so far. A dash follows each even count unless that
            ' byte is the final one, so no trailing dash appears.
            If ((i + 1) <> bt.Length) AndAlso ((i + 1) Mod 2 = 0) Then
                s += "-"
            End If
        Next
        Return s
    End Function
    ''' <summary>
    ''' Shares one ManagementClass per WMI class name across all identifier calls, so the repeated
    ''' Win32_Processor reads reuse one object; fClassCacheLock guards creation and insertion.
    ''' </summary>
    Private Shared fClassCache As Dictionary(Of String, ManagementClass)
    Private Shared fClassCacheLock As New Object()

    ''' <summary>
    ''' Creates the dictionary lazily, so the next access after ClearClassCache sets the field to
    ''' Nothing gets a fresh empty one.
    ''' </summary>
    Private Shared ReadOnly Property ClassCache() As Dictionary(Of String, ManagementClass)
        Get
            SyncLock fClassCacheLock
                If fClassCache Is Nothing Then
                    fClassCache = New Dictionary(Of String, ManagementClass)()
                End If
            End SyncLock
            Return fClassCache
        End Get
    End Property
    ''' <summary>
    ''' Detaches the dictionary under the lock before disposing each cached ManagementClass.
    ''' </summary>
    Private Shared Sub ClearClassCache()
        SyncLock fClassCacheLock
            Dim cache As Dictionary(Of String, ManagementClass) = fClassCache
            fClassCache = Nothing
            For Each mc In cache.Values
                mc.Dispose()
            Next mc
            cache.Clear()
        End SyncLock
    End Sub

    Private Shared Function GetMgmtClass(wmiClass As String) As ManagementClass
        SyncLock fClassCacheLock
            If Not ClassCache.ContainsKey(wmiClass) Then
                ClassCache.Add(wmiClass, New ManagementClass(wmiClass))
            End If
        End SyncLock
        Return ClassCache(wmiClass)
    End Function

    ''' <summary>
    ''' Returns the property of the first instance whose wmiMustBeTrue property prints as "True",
    ''' e.g. the MACAddress of the first adapter configuration with IPEnabled set. A failed read
    ''' leaves the result empty, so a later matching instance can still supply it.
    ''' </summary>
    Private Shared Function identifier(wmiClass As String, wmiProperty As String, wmiMustBeTrue As String) As String
        Dim result As String = ""
        Dim mc As ManagementClass = GetMgmtClass(wmiClass)
        Dim moc As ManagementObjectCollection = mc.GetInstances()
        For Each mo As ManagementObject In moc
            If mo(wmiMustBeTrue).ToString() = "True" Then
                If result = "" Then
                    Try
                        result = mo(wmiProperty).ToString()
                    Catch
                    End Try
                End If
            End If
        Next
        Return result

    End Function
    ''' <summary>
    ''' Returns, as text, the first non-null value of the property across the class's instances. Any
    ''' WMI failure is swallowed and yields "", so the description string still forms with an empty
    ''' segment.
    ''' </summary>
    Private Shared Function identifier(wmiClass As String, wmiProperty As String) As String
        Dim result As String = ""
        Try

            Dim mc As ManagementClass = GetMgmtClass(wmiClass)
            Dim moc As ManagementObjectCollection = mc.GetInstances()
            For Each mo As ManagementObject In moc
                If result = "" Then
                    If mo IsNot Nothing AndAlso mo(wmiProperty) IsNot Nothing Then
                        Try
                            result = mo(wmiProperty).ToString()

                        Catch
                        End Try
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return result
    End Function

    Private Shared Function cpuId() As String
        ' Each value sits behind its own label, so an unavailable property still leaves its label
        ' in place, as in "UID-|PID-...".
        Return String.Format("CPU(UID-{0}|PID-{1}|NAME-{2}|MANU-{3}|SPEED-{4})", identifier("Win32_Processor", "UniqueId"), identifier("Win32_Processor", "ProcessorId"), identifier("Win32_Processor", "Name"), identifier("Win32_Processor", "Manufacturer"), identifier("Win32_Processor", "MaxClockSpeed"))
    End Function
    Private Shared Function biosId() As String
        Return String.Format("BIOS(MANU-{0}|SMVER-{1}|ID-{2}|SN-{3}|RELEASE-{4}|VER-{5})", identifier("Win32_BIOS", "Manufacturer"), identifier("Win32_BIOS", "SMBIOSBIOSVersion"), identifier("Win32_BIOS", "IdentificationCode"), identifier("Win32_BIOS", "SerialNumber"), identifier("Win32_BIOS", "ReleaseDate"), identifier("Win32_BIOS", "Version"))
    End Function
    Private Shared Function diskId() As String
        Return String.Format("DISK(MANU-{0}|MODEL-{1}|SIG-{2}|HEADS-{3})", identifier("Win32_DiskDrive", "Manufacturer"), identifier("Win32_DiskDrive", "Model"), identifier("Win32_DiskDrive", "Signature"), identifier("Win32_DiskDrive", "TotalHeads"))
    End Function
    ''' <summary>
    ''' Together with cpuId this is the whole input to Value, so a different baseboard gives a
    ''' different fingerprint.
    ''' </summary>
    Private Shared Function baseId() As String
        Return String.Format("SYSBOARD(MANU-{0}|MODEL-{1}|NAME-{2}|SN-{3})", identifier("Win32_BaseBoard", "Manufacturer"), identifier("Win32_BaseBoard", "Model"), identifier("Win32_BaseBoard", "Name"), identifier("Win32_BaseBoard", "SerialNumber"))
    End Function
    Private Shared Function videoId() As String
        ' Concatenates driver version and name with no separator, each taken from the first
        ' controller that reports it.
        Return identifier("Win32_VideoController", "DriverVersion") & identifier("Win32_VideoController", "Name")
    End Function
    Private Shared Function macId() As String
        Return identifier("Win32_NetworkAdapterConfiguration", "MACAddress", "IPEnabled")
    End Function
End Class
