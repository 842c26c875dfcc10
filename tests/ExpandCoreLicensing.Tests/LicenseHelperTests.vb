Imports System.IO
Imports System.Text
Imports Expand.Core.Licensing
Imports Xunit

Public Class LicenseHelperTests

    Private Shared Function TwoModules() As BmsModuleCollection
        Return New BmsModuleCollection() From {BmsLicenseModule.Sales, BmsLicenseModule.Service}
    End Function

    <Fact>
    Public Sub IssuedLicenseReadsBack()
        ' Issues a licence string for hardware key HW-1 and reads it back from its ASCII bytes.
        ' The last three arguments are login, tech and sale seats, so 5, 3 and 2 come back in
        ' those properties.
        Dim issued As String = LicenseHelper.CreateLicense("", "HW-1", "Acme Ltd", "SITE-7", #2027-06-30#, #2027-12-31#, False, TwoModules(), 5, 3, 2)

        Dim result As BmsLicense = LicenseHelper.GetLicense(Encoding.ASCII.GetBytes(issued))

        Assert.Equal(BmsLicenseStatus.Licensed, result.Status)
        Assert.Equal("Acme Ltd", result.Company)
        Assert.Equal("SITE-7", result.DbId)
        Assert.Equal(#2027-06-30#, result.ExpiryDate.Value)
        Assert.Equal(#2027-12-31#, result.MaintExpiryDate.Value)
        ' The collections are compared element by element, so module order must survive the round
        ' trip.
        Assert.Equal(TwoModules(), result.Modules)
        Assert.Equal(5, result.LoginSeats)
        Assert.Equal(3, result.TechSeats)
        Assert.Equal(2, result.SaleSeats)
    End Sub

    <Fact>
    Public Sub LicenseFileReadsBack()
        ' Builds the License object instead of its string, with no dates, so that Save and
        ' AsBase64 can be tested.
        Dim issued As License = LicenseHelper.CreateLicenseObject("", "HW-1", "Acme Ltd", "SITE-7", Nothing, Nothing, True, TwoModules(), 1, 0, 0)
        Dim filename As String = Path.GetTempFileName()
        Try
            issued.Save(filename)
            Assert.Equal("Acme Ltd", LicenseHelper.GetLicense(filename).Company)

            ' Replaces the saved file with the bytes decoded from AsBase64, so GetLicense must
            ' also read this second form.
            File.WriteAllBytes(filename, Convert.FromBase64String(issued.AsBase64()))
            Dim fromXml As BmsLicense = LicenseHelper.GetLicense(filename)
            Assert.Equal(BmsLicenseStatus.Licensed, fromXml.Status)
            Assert.Equal("SITE-7", fromXml.DbId)
        Finally
            File.Delete(filename)
        End Try

        ' Runs after Finally has deleted the file, so reading a missing file must throw with "does
        ' not exist" in its message.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() LicenseHelper.GetLicense(filename))
        Assert.Contains("does not exist", ex.Message)
    End Sub

    <Fact>
    Public Sub DamagedLicenseIsInvalid()
        ' Unreadable input does not throw; it yields a licence marked InvalidSignature.
        Assert.Equal(BmsLicenseStatus.InvalidSignature, LicenseHelper.GetLicense(Encoding.ASCII.GetBytes("not a licence!")).Status)
        Assert.True(LicenseHelper.GetLicenseObject(New Byte() {}).IsValid)
    End Sub

    <Fact>
    Public Sub HardwareKeyIsKept()
        Dim stored As String = LicenseHelper.GetHardwareKey()
        ' The stored key is a GUID string and is the same on each call.
        Assert.True(Guid.TryParse(stored, Nothing))
        Assert.Equal(stored, LicenseHelper.GetHardwareKey())

        ' Passing Nothing restores the stored key, and Finally does this so that later tests see
        ' the original key.
        LicenseHelper.SetHardwareKey("HW-OVERRIDE")
        Try
            Assert.Equal("HW-OVERRIDE", LicenseHelper.GetHardwareKey())
        Finally
            LicenseHelper.SetHardwareKey(Nothing)
        End Try
        Assert.Equal(stored, LicenseHelper.GetHardwareKey())
    End Sub

    <Fact>
    Public Sub BlankFieldsReadAsNothing()
        ' The seat count "many" cannot be parsed and reads as 0. Unset dates read as Nothing and
        ' unset modules as an empty collection.
        Dim result As BmsLicense = LicenseHelper.GetLicense(New License() With {.LoginSeats = "many"})

        Assert.Null(result.ExpiryDate)
        Assert.Null(result.MaintExpiryDate)
        Assert.Empty(result.Modules)
        Assert.Equal(0, result.LoginSeats)
    End Sub

End Class
