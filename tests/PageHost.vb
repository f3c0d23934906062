' Runs a job against the real page classes inside an ASP.NET host: a copy of the web root src/ in a
' temporary folder, with the tests' own web.config and alravio.config, and these tests in its bin/.
Public Class PageHost : Inherits MarshalByRefObject
    Shared host As PageHost

    Shared Function Instance() As PageHost
        If host Is Nothing Then
            Dim here = AppDomain.CurrentDomain.BaseDirectory
            Dim source = Path.GetFullPath(Path.Combine(here, "../../../../src"))
            Dim root = Path.Combine(Path.GetTempPath(), "anm-tests-" & Guid.NewGuid().ToString("N"))
            My.Computer.FileSystem.CopyDirectory(source, root)
            For Each name In {"obj", "bin"}
                If Directory.Exists(Path.Combine(root, name)) Then Directory.Delete(Path.Combine(root, name), True)
            Next
            My.Computer.FileSystem.CopyDirectory(here, Path.Combine(root, "bin"))
            For Each name In {"web.config", "alravio.config"}
                File.Copy(Path.Combine(here, "../../../" & name), Path.Combine(root, name), True)
            Next
            host = CType(ApplicationHost.CreateApplicationHost(GetType(PageHost), "/", root), PageHost)
        End If
        Return host
    End Function

    ' Runs the job on a page opened in a request with that cookie header, query and referrer; returns
    ' what the page wrote, and "[ended]" after it when the page ended the request, as
    ' Response.End and Response.Redirect do in a real request by aborting the thread.
    Shared Function Run(job As Action(Of AbsoluteNewsManager), Optional cookie As String = "", Optional query As String = "", Optional referer As String = "") As String
        Return Instance().RunHere(job, cookie, query, referer)
    End Function

    Function RunHere(job As Action(Of AbsoluteNewsManager), cookie As String, query As String, referer As String) As String
        Dim output As New StringWriter()
        Dim context As New HttpContext(New Request(query, output, cookie, referer))
        HttpContext.Current = context
        ' Mono's pipeline calls this for every request; it makes Response.End abort the thread.
        GetType(HttpContext).GetMethod("BeginTimeoutPossible", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(context, Nothing)
        Dim ended = ""
        Try
            AppConfiguration.resetcache()
            Dim page As New AbsoluteNewsManager()
            page.ProcessRequest(context) ' opens the page as a request would: Page_Init runs
            job(page)
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
            ended = "[ended]"
        Catch ex As Exception
            Throw New Exception(ex.ToString()) ' the exception itself may not cross to the tests' domain
        End Try
        context.Response.Flush()
        Return output.ToString() & ended
    End Function

    Class Request : Inherits SimpleWorkerRequest
        ReadOnly cookie, referer As String
        Sub New(query As String, output As TextWriter, cookie As String, referer As String)
            MyBase.New("default.aspx", query, output)
            Me.cookie = cookie
            Me.referer = referer
        End Sub
        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            If index = HeaderCookie Then Return cookie
            If index = HeaderReferer Then Return referer
            Return Nothing
        End Function
    End Class
End Class
