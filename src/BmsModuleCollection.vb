''' <summary>
''' Lists licence modules, parsed from and joined into comma-separated names such as
''' "Sales,Service". An empty string gives no modules, and an unknown name throws.
''' </summary>
Public Class BmsModuleCollection
    Inherits List(Of BmsLicenseModule)

#Region "  Constructor  "
    Public Sub New()
    End Sub

    Public Sub New(modules As String)
        If String.IsNullOrEmpty(modules) Then Return
        For Each item As String In modules.Split(","c)
            Add(CType([Enum].Parse(GetType(BmsLicenseModule), item), BmsLicenseModule))
        Next
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return String.Join(",", Me)
    End Function

End Class
