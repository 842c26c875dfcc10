Imports System.IO
Imports Expand.Core.Licensing

''' <summary>
''' Any failure, such as a missing licence file, is shown only as its message text.
''' </summary>
Module Program

    ' Example.exe FILE COMPANY issues a licence for COMPANY into FILE; Example.exe FILE reads FILE.
    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("Usage: Example.exe FILE [COMPANY]")
            Return
        End If
        Try
            ' With a company name given, a licence is first written for this machine's hardware
            ' key: site SITE-1, both expiry dates a year from today, Sales and Service modules,
            ' and login/tech/sale seats of 10/5/5. The file is then read back either way.
            If args.Length > 1 Then
                Dim modules As New BmsModuleCollection() From {BmsLicenseModule.Sales, BmsLicenseModule.Service}
                File.WriteAllText(args(0), LicenseHelper.CreateLicense("", LicenseHelper.GetHardwareKey(), args(1), "SITE-1", Date.Today.AddYears(1), Date.Today.AddYears(1), False, modules, 10, 5, 5))
            End If

            Dim result As BmsLicense = LicenseHelper.GetLicense(args(0))
            Console.WriteLine("Status:              {0}", result.Status)
            Console.WriteLine("Company:             {0}", result.Company)
            Console.WriteLine("Site code:           {0}", result.DbId)
            ' A date that is Nothing prints as an empty string.
            Console.WriteLine("Expiry:              {0:yyyy-MM-dd}", result.ExpiryDate)
            Console.WriteLine("Maintenance expiry:  {0:yyyy-MM-dd}", result.MaintExpiryDate)
            ' The module collection prints as comma-joined names, for example Sales,Service.
            Console.WriteLine("Modules:             {0}", result.Modules)
            Console.WriteLine("Seats (login/tech/sale): {0}/{1}/{2}", result.LoginSeats, result.TechSeats, result.SaleSeats)
            Console.WriteLine("Hardware key:        {0}", LicenseHelper.GetHardwareKey())
            Console.WriteLine("Fingerprint:         {0}", FingerPrint.Value())
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Module
