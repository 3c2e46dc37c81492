Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace RendaVik.MachPanel.Utility
    Public Class Utility
        ''' <summary>
        ''' The sign-in page writes this value into the MPVersion entry of the "MachPanel" cookie.
        ''' </summary>
        Public Const CoreVersion As String = "1.0.0"

        ' AES with a random IV in front of the cipher text; the key is derived from the EncryptionKey setting.
        Private Shared Function CreateAes() As Aes
            ' The key is the SHA-256 of the EncryptionKey setting, so it is always 32 bytes
            ' (AES-256). Changing the setting makes every value encrypted earlier undecryptable,
            ' including stored passwords and AuditAccount.
            Dim aes As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(ConfigurationManager.AppSettings("EncryptionKey")))
            End Using
            Return aes
        End Function

        ''' <summary>
        ''' A fresh IV is generated on each call, so the same text encrypts differently each time.
        ''' Encrypted values can only be compared after Decrypt.
        ''' </summary>
        Public Shared Function Encrypt(ByVal text As String) As String
            Using aes As Aes = CreateAes()
                aes.GenerateIV()
                Dim plain As Byte() = Encoding.UTF8.GetBytes(text)
                Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                ' Gives Base64 of the 16-byte IV followed by the cipher text, the layout Decrypt
                ' expects.
                Return Convert.ToBase64String(aes.IV.Concat(cipher).ToArray())
            End Using
        End Function

        Public Shared Function Decrypt(ByVal text As String) As String
            Dim data As Byte() = Convert.FromBase64String(text)
            ' At least one IV and one cipher block, 16 + 16 bytes, are needed, and the length must
            ' be whole blocks. Anything else throws, and CommonPage turns that into an empty login
            ' type.
            If data.Length < 32 OrElse data.Length Mod 16 <> 0 Then Throw New CryptographicException("The text is not encrypted.")
            Using aes As Aes = CreateAes()
                ' The first 16 bytes are the IV, and the rest is decrypted.
                aes.IV = data.Take(16).ToArray()
                Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
            End Using
        End Function

        Public Shared Function GetRandomPassword() As String
            ' Gives 12 lowercase hexadecimal characters taken from the GUID.
            Return Guid.NewGuid().ToString("N").Substring(0, 12)
        End Function

        ''' <summary>
        ''' Every character between a start marker and the next stop marker (or the end) becomes '*'.
        ''' </summary>
        Public Shared Function MaskStringBettweenStartAndStopWithStars(ByVal text As String, ByVal startString As String, ByVal stopString As String, ByVal caseSensitive As Boolean) As String
            Dim comparison As StringComparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim result As New StringBuilder(text)
            ' For "user=bob;pass=x1;" with start "pass=" and stop ";": "pass=" is found at 9, so
            ' start becomes 14, stop is 16, and positions 14 and 15 are masked, giving
            ' "user=bob;pass=**;".
            Dim start As Integer = text.IndexOf(startString, comparison)
            While start >= 0
                start += startString.Length
                Dim [stop] As Integer = text.IndexOf(stopString, start, comparison)
                ' With no stop marker, masking runs to the end of the text.
                If [stop] < 0 Then [stop] = text.Length
                For i As Integer = start To [stop] - 1
                    result(i) = "*"c
                Next
                ' The next search begins at the stop marker, so masked text is never searched
                ' again.
                start = text.IndexOf(startString, [stop], comparison)
            End While
            Return result.ToString()
        End Function

        Public Shared Function GetBaseFolderPath() As String
            Return AppDomain.CurrentDomain.BaseDirectory
        End Function

        Public Shared Function GetRegistryKeyValueFromPanel(ByVal name As String) As String
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Panel")
                ' Returns "" when the subkey is missing, and also when the value is missing.
                If key Is Nothing Then Return ""
                Return CStr(key.GetValue(name, ""))
            End Using
        End Function

        ''' <summary>
        ''' Empties and hides Div_Message, and does nothing when the master has none.
        ''' </summary>
        Public Shared Sub Msg_Blank(ByVal master As MasterPage)
            Dim messageDiv As HtmlGenericControl = master.FindControl("Div_Message")
            If messageDiv IsNot Nothing Then
                messageDiv.InnerHtml = ""
                messageDiv.Visible = False
            End If
        End Sub

        Public Shared Function Sanitize(ByVal input As String) As String
            Return System.Net.WebUtility.HtmlEncode(input)
        End Function

        ''' <summary>
        ''' IP addresses and file paths in an error message become stars before it reaches a browser.
        ''' </summary>
        Public Shared Function GetMaskedErrorMessage(ByVal message As String) As String
            Return Regex.Replace(message, "\b\d{1,3}(\.\d{1,3}){3}\b|([A-Za-z]:\\|/)[\w\-.\\/]+\.\w+", Function(m) New String("*"c, m.Length))
        End Function

        Public Shared Function IsExtendedLoggingEnabled() As Boolean
            ' Only the exact text "true" enables it.
            Return ConfigurationManager.AppSettings("ExtendedLogging") = "true"
        End Function

        Public Shared Function GetLogFolder() As String
            Dim folder As String = Path.Combine(GetBaseFolderPath(), "App_Data", "Logs")
            ' The folder is created if it is absent. The returned path ends with a separator, so
            ' callers only add a file name.
            Directory.CreateDirectory(folder)
            Return folder & Path.DirectorySeparatorChar
        End Function

        Public Shared Sub LogEvent(ByVal fileName As String, ByVal source As String, ByVal text As String, ByVal append As Boolean)
            ' append False overwrites the file. Each line is "yyyy-MM-dd HH:mm:ss source: text".
            Using w As New StreamWriter(fileName, append)
                w.WriteLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & source & ": " & text)
            End Using
        End Sub

        Public Shared Function GetErrorDetails(ByVal ex As Exception) As String
            ' Includes the exception type, message, inner exceptions and stack trace.
            Return ex.ToString()
        End Function
    End Class
End Namespace
