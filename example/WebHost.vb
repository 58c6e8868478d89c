Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Does the ASP.NET host's part for a program outside a web server: an HttpContext for this
''' thread with a session holding the values the pages put there, in an application rooted at the
''' program's folder, for a page one folder below the root (so that MapPath("..") is the root, as
''' for the site's pages). The settings stay those of the program's own App.config (Mono's System.Web
''' would otherwise switch to a web.config reader).
''' </summary>
Public Module WebHost

    Public Sub StartRequest(ByVal session As IDictionary(Of String, Object))
        Dim configField As FieldInfo = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim configSystem As Object = If(configField Is Nothing, Nothing, configField.GetValue(Nothing))
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        Dim context As New HttpContext(New PageRequest())
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("local", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        If configField IsNot Nothing Then configField.SetValue(Nothing, configSystem)
        For Each item In session
            context.Session(item.Key) = item.Value
        Next
    End Sub

    ' Mono's SimpleWorkerRequest takes a page in a folder ("Pages/Page.aspx") as page "Pages" with
    ' path info, so the file path is given here.
    Private Class PageRequest
        Inherits Hosting.SimpleWorkerRequest
        Public Sub New()
            MyBase.New("", "", New StringWriter())
        End Sub
        Public Overrides Function GetFilePath() As String
            Return "/Pages/Page.aspx"
        End Function
    End Class

End Module
