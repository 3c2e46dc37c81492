Imports System.IO
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.UI
Imports RendaVik.MachPanel.Utility

''' <summary>
''' Keeps page view state on the server, in files under App_Data/ViewState; the page's form carries
''' only the key.
''' </summary>
Public Class ViewStateManagement
    Private Const KeyField As String = "__VIEWSTATE_KEY"

    Private Shared Function StoreFolder() As String
        Dim folder As String = Path.Combine(Utility.GetBaseFolderPath(), "App_Data", "ViewState")
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Stores the state under a key made from the id and puts the key into the page's form; False
    ''' when it could not be stored.
    ''' </summary>
    Public Shared Function SetViewState(ByVal page As Page, ByVal context As HttpContext, ByVal viewState As Object, ByVal viewStateId As String) As Boolean
        Try
            Dim key As String
            Using md5 As MD5 = MD5.Create()
                key = BitConverter.ToString(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(viewStateId))).Replace("-", "") & Guid.NewGuid().ToString("N")
            End Using
            Using stream As FileStream = File.Create(Path.Combine(StoreFolder(), key))
                Call New ObjectStateFormatter().Serialize(stream, viewState)
            End Using
            page.ClientScript.RegisterHiddenField(KeyField, key)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The state stored under the posted key, or Nothing.
    ''' </summary>
    Public Shared Function GetViewState(ByVal context As HttpContext) As Object
        Dim key As String = context.Request.Form(KeyField)
        If String.IsNullOrEmpty(key) Then Return Nothing
        Dim file As String = Path.Combine(StoreFolder(), Path.GetFileName(key))
        If Not IO.File.Exists(file) Then Return Nothing
        Using stream As FileStream = IO.File.OpenRead(file)
            Return New ObjectStateFormatter().Deserialize(stream)
        End Using
    End Function
End Class
