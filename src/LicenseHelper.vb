Imports Microsoft.Win32
Imports System.Security.AccessControl

''' <summary>
''' Converts stored License objects to BmsLicense results and supplies a per-user hardware key.
''' Loading goes through EvaluationMonitor, whose loaded license is shared state guarded by Lock.
''' </summary>
Public Class LicenseHelper

    Const STR_DbId As String = "DbId"
    Const STR_Expiry As String = "Expiry"
    Const STR_MaintExpiry As String = "MaintExpiry"
    Const STR_Modules As String = "Modules"
    Const STR_Company As String = "Company"
    Const STR_LoginSeats = "LoginSeats"
    Const STR_TechSeats = "TechSeats"
    Const STR_SaleSeats = "SaleSeats"

    ''' <summary>
    ''' Pairs each LoadLicense call with the CurrentLicense read that follows, so one caller cannot
    ''' read a license another caller has just loaded.
    ''' </summary>
    Private Shared Lock As New Object

    Public Shared Function GetLicense(Filename As String) As BmsLicense
        SyncLock Lock
            EvaluationMonitor.LoadLicense(Filename)
            Return GetLicense(EvaluationMonitor.CurrentLicense)
        End SyncLock
    End Function

    Public Shared Function GetLicense(LicenseData As Byte()) As BmsLicense
        SyncLock Lock
            EvaluationMonitor.LoadLicense(LicenseData)
            Return GetLicense(EvaluationMonitor.CurrentLicense)
        End SyncLock
    End Function

    Public Shared Function GetLicenseObject(LicenseData As Byte()) As License
        ' Null or empty input returns a default License without touching EvaluationMonitor, and
        ' that default is marked valid.
        If LicenseData Is Nothing OrElse LicenseData.Length = 0 Then Return New License
        SyncLock Lock
            If LicenseData Is Nothing Then Return Nothing
            EvaluationMonitor.LoadLicense(LicenseData)
            Return EvaluationMonitor.CurrentLicense
        End SyncLock
    End Function


    ''' <summary>
    ''' Maps the stored fields onto a BmsLicense. Status only tells Licensed from InvalidSignature
    ''' here, and a field whose text does not parse is skipped rather than failing the call.
    ''' </summary>
    Public Shared Function GetLicense(LicenseObject As License) As BmsLicense
        Dim result As New BmsLicense()
        With result

            If Not LicenseObject.IsValid Then
                .SetStatus(BmsLicenseStatus.InvalidSignature)
            Else
                .SetStatus(BmsLicenseStatus.Licensed)
            End If

            ' The date is cleared first, so an empty or unparsable Expiry leaves no date. The
            ' yyyy-MM-dd text written by CreateLicenseObject parses with Date.TryParse.
            .SetExpiryDate(Nothing)
            Dim expiryDate As Date
            If Date.TryParse(LicenseObject.Expiry, expiryDate) Then
                .SetExpiryDate(expiryDate)

            End If
            .SetMaintExpiryDate(Nothing)
            Dim maintExpiryDate As Date
            If Date.TryParse(LicenseObject.MaintExpiry, maintExpiryDate) Then
                .SetMaintExpiryDate(maintExpiryDate)
            End If
            ' Modules holds the text CreateLicenseObject took from BmsModuleCollection.ToString,
            ' which is handed back to a BmsModuleCollection constructor here.
            .SetModules(New BmsModuleCollection(LicenseObject.Modules.ToString()))

            ' A seat field such as "25" becomes 25. Text such as "" fails TryParse, so the setter
            ' is not called.
            Dim iLoginSeats As Integer
            If Integer.TryParse(LicenseObject.LoginSeats.ToString, iLoginSeats) Then
                .SetLoginSeats(iLoginSeats)
            End If

            Dim iTechSeats As Integer
            If Integer.TryParse(LicenseObject.TechSeats.ToString, iTechSeats) Then
                .SetTechSeats(iTechSeats)
            End If

            Dim iSaleSeats As Integer
            If Integer.TryParse(LicenseObject.SaleSeats.ToString, iSaleSeats) Then
                .SetSaleSeats(iSaleSeats)
            End If

            .SetDbId(LicenseObject.DbId)
            .SetCompany("")
            .SetCompany(LicenseObject.Company)

        End With
        Return result
    End Function

    Public Shared Function CreateLicense(ProjectData As String, HardwareID As String, Company As String, SiteCode As String, ExpiryDate As Nullable(Of Date), MaintExpiryDate As Nullable(Of Date), IsTrial As Boolean, Modules As BmsModuleCollection, LoginSeats As Integer, TechSeats As Integer, SaleSeats As Integer) As String
        ' Returns base64 text, the format License.Load accepts.
        Return CreateLicenseObject(ProjectData, HardwareID, Company, SiteCode, ExpiryDate, MaintExpiryDate, IsTrial, Modules, LoginSeats, TechSeats, SaleSeats).AsBase64()
    End Function
    Public Shared Function CreateLicenseObject(ProjectData As String, HardwareID As String, Company As String, SiteCode As String, ExpiryDate As Nullable(Of Date), MaintExpiryDate As Nullable(Of Date), IsTrial As Boolean, Modules As BmsModuleCollection, LoginSeats As Integer, TechSeats As Integer, SaleSeats As Integer) As License
        ' SiteCode is stored as DbId, dates become yyyy-MM-dd text or "" when absent, and seat
        ' counts become decimal text. The new object keeps IsValid True from the constructor.
        Return New License() With {.HardwareID = HardwareID, .IsTrial = IsTrial, .Company = Company, .DbId = SiteCode, .Expiry = If(ExpiryDate.HasValue, ExpiryDate.Value.ToString("yyyy-MM-dd"), ""), .MaintExpiry = If(MaintExpiryDate.HasValue, MaintExpiryDate.Value.ToString("yyyy-MM-dd"), ""), .Modules = If(Modules IsNot Nothing, Modules.ToString, ""), .LoginSeats = LoginSeats.ToString, .TechSeats = TechSeats.ToString, .SaleSeats = SaleSeats.ToString}
    End Function

    ''' <summary>
    ''' When this holds a non-empty value, GetHardwareKey returns it without touching the registry.
    ''' </summary>
    Private Shared OverrideHardwareKey As String = Nothing

    Public Shared Sub SetHardwareKey(key As String)
        OverrideHardwareKey = key
    End Sub

    ''' <summary>
    ''' Returns a GUID kept in the current user's registry hive, creating and storing one on first
    ''' use. If the write fails the error is swallowed, and each later call generates a new GUID.
    ''' </summary>
    Public Shared Function GetHardwareKey() As String
        If Not String.IsNullOrEmpty(OverrideHardwareKey) Then Return OverrideHardwareKey
        ' Opened with read rights first; a missing key or an empty value leads to generating a
        ' GUID below.
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Contoso\BMS\", RegistryRights.ExecuteKey)
        Dim result As Object = Nothing
        If key IsNot Nothing Then
            result = key.GetValue("bmsMachineGuid")
        End If

        If String.IsNullOrEmpty(CStr(result)) Then
            ' Format "D" gives 36 characters: 32 hex digits in groups of 8-4-4-4-12 separated by
            ' hyphens, upper-cased here.
            result = Guid.NewGuid.ToString("D").ToUpper
            Try
                ' Reopened with write rights, or created if it does not yet exist, so that the new
                ' value can be stored.
                key = Registry.CurrentUser.OpenSubKey("Software\Contoso\BMS\", RegistryRights.WriteKey)
                If key Is Nothing Then
                    key = Registry.CurrentUser.CreateSubKey("Software\Contoso\BMS\", True)
                End If
                key.SetValue("bmsMachineGuid", result)
            Catch ex As Exception

            End Try

        End If
        Return result.ToString
    End Function
End Class

Module LicensingMainModule

    Friend Function ToBase64(Value As Byte()) As String
        Return System.Convert.ToBase64String(Value)
    End Function
    ''' <summary>
    ''' Returns Nothing for null or empty text; otherwise Convert throws FormatException on
    ''' malformed base64.
    ''' </summary>
    Friend Function ToBase64Bytes(value As String) As Byte()
        If Not String.IsNullOrEmpty(value) Then
            Return Convert.FromBase64String(value)
        Else
            Return Nothing
        End If
    End Function

End Module

''' <summary>
''' Numbering starts at 1, so 0 is not a named module.
''' </summary>
<CLSCompliant(True)>
Public Enum BmsLicenseModule
    Sales = 1
    Service = 2
    Mobiles = 3
    Mapping = 4
    Accounting = 5
    TBSPT = 6
    DealerStandard = 7
    DealerPremium = 8
End Enum
''' <summary>
''' Explicit values fix each status's number, so reordering these members changes no numeric value.
''' </summary>
<CLSCompliant(True)>
Public Enum BmsLicenseStatus
    Deactivated = 8
    EvaluationExpired = 3
    EvaluationMode = 2
    HardwareKeyMismatch = 5
    InvalidSignature = 6
    Licensed = 1
    LicenseNotFound = 4
    NotChecked = 0
    Reactivated = 9
    ServerValidationFailed = 7
End Enum
