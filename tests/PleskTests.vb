Imports System.Net
Imports RendaVik.MachPanel.DBCore
Imports RendaVik.MachPanel.Utility

Public Class PleskTests
    ''' <summary>
    ''' PleskInfo is a pipe-separated record whose third field is the encrypted password; the reader
    ''' must be read once before indexing and is closed here after use.
    ''' </summary>
    Private Shared Function PleskPassword(ByVal customerId As String) As String
        Dim reader = Clients.GetCustomerByCustomerId(customerId)
        reader.Read()
        Dim info As String = reader("PleskInfo")
        reader.Close()
        Return Utility.Decrypt(info.Split("|")(2))
    End Function

    <Fact>
    Public Sub SignInUrlCarriesTheCustomersLoginAndSignsIn()
        Dim url As String = CustomPage.LoginToPlesk("1")
        ' The sign-in URL carries the plain password in its query string, so it must equal the
        ' decrypted stored value; the trailing & shows further parameters follow.
        Assert.StartsWith("http://127.0.0.1:8880/login_up.php3?login_name=custplesk&passwd=" & PleskPassword("1") & "&", url)
        ' Fetching the URL checks that the server really accepts the login, not just that the
        ' address looks right.
        Assert.Equal("Signed in as custplesk", New WebClient().DownloadString(url))
    End Sub

    <Fact>
    Public Sub ResetChangesThePasswordAtTheServerAndInTheData()
        CustomPage.ResetPleskPassword("1", "CustNew1")
        Assert.Equal("CustNew1", PleskPassword("1"))
        Assert.Contains("passwd=CustNew1&", CustomPage.LoginToPlesk("1"))
        Assert.Equal("Signed in as custplesk", New WebClient().DownloadString(CustomPage.LoginToPlesk("1")))
        ' Customer 2 is reset as well, so the reset does not depend on the first customer.
        CustomPage.ResetPleskPassword("2", "ResNew1")
        Assert.Equal("ResNew1", PleskPassword("2"))

        Sql("DELETE FROM Customers WHERE CustomerId = 99")
        ' Deleting first keeps the insert repeatable; even with a well-formed PleskInfo row this
        ' customer's reset is refused with the message below, so a row in Customers is not enough.
        Sql("INSERT INTO Customers (CustomerId, CompanyId, OwnerId, PleskInfo) VALUES (99, 1, 0, @Info)", "@Info", "ghost|1|" & Utility.Encrypt("x") & "|127.0.0.1")
        Dim refused As Exception = Assert.ThrowsAny(Of Exception)(Sub() CustomPage.ResetPleskPassword("99", "Ghost1"))
        Assert.Equal("customer does not exist", refused.Message)
    End Sub
End Class
