Imports System.IO

Public Class EvaluationMonitor

    ''' <summary>
    ''' Shared by the whole process. It stays Nothing until the first LoadLicense call, and each
    ''' later call replaces it.
    ''' </summary>
    Private Shared _CurrentLicense As License

    Public Shared ReadOnly Property CurrentLicense As License
        Get
            Return _CurrentLicense
        End Get
    End Property

    Public Shared Sub LoadLicense(Filename As String)
        _CurrentLicense = License.Load(Filename)
    End Sub

    Public Shared Sub LoadLicense(LicenseData As Byte())
        ' The stream is disposed as soon as License.Load returns.
        Using ms As New MemoryStream(LicenseData)
            _CurrentLicense = License.Load(ms)
        End Using
    End Sub

End Class
