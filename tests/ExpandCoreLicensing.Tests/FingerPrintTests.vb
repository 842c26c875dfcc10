Imports System.Text.RegularExpressions
Imports Expand.Core.Licensing
Imports Xunit

Public Class FingerPrintTests

    <Fact>
    Public Sub FingerPrintHashesThisMachine()
        Dim value As String = FingerPrint.Value()

        ' The value must be eight dash-separated groups of four uppercase hex digits.
        Assert.Matches(New Regex("^[0-9A-F]{4}(-[0-9A-F]{4}){7}$"), value)
        ' A second call on the same machine must give the same value.
        Assert.Equal(value, FingerPrint.Value())
        Assert.NotEqual("9689-BB09-B294-6E6D-CED5-B479-7089-0856", value)
    End Sub

End Class
