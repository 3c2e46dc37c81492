Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports RendaVik.MachPanel.Utility

Public Class ScriptMethodTests
    <Fact>
    Public Sub StringArgumentsReachTheMethodSanitised()
        ' Execute HTML-encodes string arguments before calling the method, so the method sees the
        ' encoded text.
        Assert.Equal("&lt;b&gt;", InPageScriptMethodExecutor.Execute(Of String, String)(Function(s) s, "<b>"))
        ' Each element of a string array is encoded.
        Assert.Equal("&lt;i&gt;|a&amp;b", InPageScriptMethodExecutor.Execute(Of String(), String)(Function(a) String.Join("|", a), {"<i>", "a&b"}))
        Dim list As New List(Of String) From {"<u>"}
        Assert.Equal("&lt;u&gt;", InPageScriptMethodExecutor.Execute(Of List(Of String), String)(Function(l) l(0), list))
        ' The caller's list is left unchanged, so the method received an encoded copy.
        Assert.Equal("<u>", list(0))
        ' Encoding also applies when the argument is typed as IList(Of String).
        Assert.Equal("&lt;u&gt;", InPageScriptMethodExecutor.Execute(Of IList(Of String), String)(Function(l) l(0), list))
        ' This overload hands the method an array of its arguments, and strings inside a nested
        ' list are encoded too.
        Assert.Equal("&lt;b&gt;|&lt;u&gt;", InPageScriptMethodExecutor.Execute(Of String)(Function(a) a(0) & "|" & a(1)(0), "<b>", list))
    End Sub

    <Fact>
    Public Sub AThrowingMethodGivesTheMaskedErrorObject()
        ' A throwing method makes Execute return an object with success, message and code instead
        ' of throwing; its members are read late-bound.
        Dim result As Object = InPageScriptMethodExecutor.Execute(Of String, String)(
            Function(s)
                Throw New InvalidOperationException("no answer from 10.20.30.40 for " & s)
            End Function, "x")
        Assert.False(result.success)
        ' The address in the exception text is replaced with one star per character, eleven for
        ' 10.20.30.40.
        Assert.Equal("no answer from *********** for x", result.message)
        ' No code is set for this exception, so code comes back as an empty string.
        Assert.Equal("", result.code)
        ' The two-argument overload masks its error message the same way.
        Dim twoArguments As Object = InPageScriptMethodExecutor.Execute(Of String, String, String)(
            Function(a, b)
                Throw New InvalidOperationException("no answer from 10.20.30.40")
            End Function, "x", "y")
        Assert.False(twoArguments.success)
        Assert.Equal("no answer from ***********", twoArguments.message)
    End Sub
End Class

Public Class AuthenticationHeaderTests
    <Fact>
    Public Sub OnlyTheServerSetsTokenAndIds()
        Dim xml As String = "<MPAuthenticationHeader><UserName>ann</UserName><UserPassword>pw</UserPassword><AuthenticationToken>forged</AuthenticationToken><CompanyId>5</CompanyId><EmployeeId>7</EmployeeId></MPAuthenticationHeader>"
        ' Deserializing ignores the token and both ids sent in the XML, so only name and password
        ' come from the client.
        Dim header As MPAuthenticationHeader = New XmlSerializer(GetType(MPAuthenticationHeader)).Deserialize(New StringReader(xml))
        Assert.Equal({"ann", "pw", ""}, {header.UserName, header.UserPassword, header.AuthenticationToken})
        ' Both ids stay 0 until set through the server-side setters.
        Assert.Equal({0, 0}, {header.CompanyId, header.EmployeeId})
        ' Only these setters fill the token and the ids.
        header.SetAuthenticationToken("t1")
        header.SetCompanyInfo(5)
        header.SetEmployeeInfo(7, "Ann")
        Assert.Equal({"t1", "5", "7"}, {header.AuthenticationToken, CStr(header.CompanyId), CStr(header.EmployeeId)})
    End Sub
End Class

Public Class UtilityTests
    <Fact>
    Public Sub DecryptReversesEncryptAndRefusesPlainText()
        Dim secret As String = Utility.Encrypt("Customer|-1|ann|1|4")
        ' Two encryptions of the same text differ, so Encrypt is not deterministic, yet each
        ' output decrypts back.
        Assert.NotEqual(secret, Utility.Encrypt("Customer|-1|ann|1|4"))
        Assert.Equal("Customer|-1|ann|1|4", Utility.Decrypt(secret))
        ' Text that is not Encrypt output raises an exception instead of passing through; a short
        ' string fails as a CryptographicException.
        Assert.ThrowsAny(Of Exception)(Function() Utility.Decrypt("custplesk"))
        Assert.ThrowsAny(Of CryptographicException)(Function() Utility.Decrypt("abcd"))
    End Sub

    <Fact>
    Public Sub MaskingStarsEveryAddressUpToItsStop()
        ' Every occurrence from the start marker up to the next stop is starred, one star per
        ' character, with the markers themselves kept.
        Assert.Equal("IP=********* and IP=******** ok", Utility.MaskStringBettweenStartAndStopWithStars("IP=127.0.0.1 and IP=10.0.0.2 ok", "IP=", " ", False))
        ' With no stop after the last marker, masking runs to the end of the string.
        Assert.Equal("last IP=********", Utility.MaskStringBettweenStartAndStopWithStars("last IP=10.0.0.2", "IP=", " ", False))
    End Sub
End Class
