''' <summary>
''' Holds what was read from one licence as read-only properties: status, company, site code in
''' DbId, the two nullable expiry dates, modules and three seat counts. Values go in only through
''' the Friend setters, so code outside this assembly can read a licence but cannot set one; the
''' tests show LicenseHelper.GetLicense returning one filled. A setter that is never called leaves
''' its field at its default: Nothing, 0 or the status enum's zero value. Modules hands out the
''' stored collection itself, so a caller that adds or removes items changes this licence.
''' </summary>
Public Class BmsLicense

#Region "Private members: "
    Private _Status As BmsLicenseStatus
    Private _ExpiryDate As Nullable(Of Date)
    Private _MaintExpiryDate As Nullable(Of Date)
    Private _Modules As BmsModuleCollection
    Private _LoginSeats As Integer
    Private _TechSeats As Integer
    Private _SaleSeats As Integer
    Private _DbId As String
    Private _Company As String

#End Region

#Region "Public Properties: "

    Public ReadOnly Property Status As BmsLicenseStatus
        Get
            Return _Status
        End Get
    End Property

    Public ReadOnly Property ExpiryDate As Nullable(Of Date)
        Get
            Return _ExpiryDate
        End Get
    End Property

    Public ReadOnly Property MaintExpiryDate As Nullable(Of Date)
        Get
            Return _MaintExpiryDate
        End Get
    End Property

    Public ReadOnly Property Modules As BmsModuleCollection
        Get
            Return _Modules
        End Get
    End Property

    Public ReadOnly Property LoginSeats As Integer
        Get
            Return _LoginSeats
        End Get
    End Property

    Public ReadOnly Property TechSeats As Integer
        Get
            Return _TechSeats
        End Get
    End Property

    Public ReadOnly Property SaleSeats As Integer
        Get
            Return _SaleSeats
        End Get
    End Property

    Public ReadOnly Property DbId As String
        Get
            Return _DbId
        End Get
    End Property

    Public ReadOnly Property Company As String
        Get
            Return _Company
        End Get
    End Property

#End Region

#Region "  Setters  "

    Friend Sub SetStatus(value As BmsLicenseStatus)
        _Status = value
    End Sub

    Friend Sub SetExpiryDate(value As Nullable(Of Date))
        _ExpiryDate = value
    End Sub

    Friend Sub SetMaintExpiryDate(value As Nullable(Of Date))
        _MaintExpiryDate = value
    End Sub

    Friend Sub SetModules(value As BmsModuleCollection)
        _Modules = value
    End Sub

    Friend Sub SetLoginSeats(value As Integer)
        _LoginSeats = value
    End Sub

    Friend Sub SetTechSeats(value As Integer)
        _TechSeats = value
    End Sub

    Friend Sub SetSaleSeats(value As Integer)
        _SaleSeats = value
    End Sub

    Friend Sub SetDbId(value As String)
        _DbId = value
    End Sub

    Friend Sub SetCompany(value As String)
        _Company = value
    End Sub

#End Region

End Class
