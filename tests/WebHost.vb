Imports System.IO
Imports System.Threading
Imports System.Web.Hosting

''' <summary>
''' Runs a piece of test code inside a real ASP.NET request: ASP.NET's runtime in-process over a
''' folder with web.config and bin/ (the tests' own assemblies), serving "run.axd" with RunHandler.
''' </summary>
Public Class WebHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Host is a proxy to the WebHost that CreateApplicationHost builds inside the ASP.NET
    ''' application domain. Its Process method therefore runs in that domain, where the Shared Job
    ''' and RunHandler.Failure live.
    ''' </summary>
    Private Shared Host As WebHost
    Private Shared _Folder As String
    ''' <summary>
    ''' Job is set by Process and read by RunHandler, both in the web domain, so no other copy of
    ''' the field is involved.
    ''' </summary>
    Private Shared Job As Action

    ''' <summary>The web site's physical folder ("~/" maps here).</summary>
    Public Shared ReadOnly Property Folder As String
        Get
            ' Reading Folder starts the host if it is not running yet.
            Start()
            Return _Folder
        End Get
    End Property

    ''' <summary>The response headers of the last Run, one "Name: value" line each.</summary>
    Public Shared Property Headers As String = ""

    ''' <summary>
    ''' Builds the site once per process. Every file of the test output folder is copied into bin so
    ''' the web domain can load the tests, WebHost and RunHandler, and web.config maps run.axd to
    ''' RunHandler.
    ''' </summary>
    Private Shared Sub Start()
        If Host IsNot Nothing Then Return
        _Folder = Path.Combine(Path.GetTempPath(), "seldeto-web-" & Guid.NewGuid.ToString("N"))
        Dim bin As String = Path.Combine(_Folder, "bin")
        Directory.CreateDirectory(bin)
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(f, Path.Combine(bin, Path.GetFileName(f)), True)
        Next
        File.WriteAllText(Path.Combine(_Folder, "web.config"),
            "<?xml version=""1.0""?><configuration><system.web><compilation debug=""true""/>" &
            "<httpHandlers><add verb=""*"" path=""run.axd"" type=""" & GetType(RunHandler).FullName & ", " & GetType(RunHandler).Assembly.GetName.Name & """/></httpHandlers>" &
            "</system.web></configuration>")
        ' CreateApplicationHost creates the WebHost inside the new domain rooted at the folder and
        ' returns a proxy to it, which requires WebHost to inherit MarshalByRefObject.
        Host = CType(ApplicationHost.CreateApplicationHost(GetType(WebHost), "/", _Folder), WebHost)
    End Sub

    ''' <summary>
    ''' Runs the Shared Sub inside a request to "run.axd?query" and returns the response body.
    ''' An exception in it is thrown again here.
    ''' </summary>
    Public Shared Function Run(ByVal code As Action, Optional ByVal query As String = "") As String
        Start()
        ' The result array holds the body, then the headers, then the failure text.
        Dim result() As String = Host.Process(code, query)
        Headers = result(1)
        ' The failure comes back only as text, so it is raised here as a new Exception carrying
        ' that text.
        If result(2) <> "" Then Throw New Exception("In the request: " & result(2))
        Return result(0)
    End Function

    ''' <summary>
    ''' Failure is cleared before each request so a previous failure cannot be reported again. The
    ''' wait gives the request up to 60 seconds to reach EndOfRequest, and if it times out, whatever
    ''' body and headers exist by then are returned.
    ''' </summary>
    Public Function Process(ByVal code As Action, ByVal query As String) As String()
        Job = code
        RunHandler.Failure = ""
        Dim body As New StringWriter
        Dim request As New TestRequest(query, body)
        HttpRuntime.ProcessRequest(request)
        request.Done.WaitOne(60000)
        Return {body.ToString, request.HeaderText.ToString, RunHandler.Failure}
    End Function

    ''' <summary>
    ''' Returning Nothing means the remoting lease never expires, so the cross-domain proxy in Host
    ''' stays usable for the whole test run.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Private Class TestRequest
        Inherits SimpleWorkerRequest
        ''' <summary>
        ''' Signalled from EndOfRequest, once ASP.NET has finished the request.
        ''' </summary>
        Public ReadOnly Done As New ManualResetEvent(False)
        Public ReadOnly HeaderText As New Text.StringBuilder

        Public Sub New(ByVal query As String, ByVal output As TextWriter)
            MyBase.New("run.axd", query, output)
        End Sub

        ''' <summary>
        ''' Each header is appended as a "Name: value" line, which Run hands out through Headers.
        ''' </summary>
        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
            HeaderText.AppendLine(HttpWorkerRequest.GetKnownResponseHeaderName(index) & ": " & value)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
            HeaderText.AppendLine(name & ": " & value)
        End Sub

        Public Overrides Sub EndOfRequest()
            MyBase.EndOfRequest()
            Done.Set()
        End Sub
    End Class

    Public Class RunHandler
        Implements IHttpHandler
        Public Shared Failure As String = ""

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                ' False makes ASP.NET create a new handler for every request.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Any exception from the job is stored as text instead of becoming an ASP.NET error
        ''' response, so Process can report it.
        ''' </summary>
        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Try
                Job.Invoke()
            Catch ex As Exception
                Failure = ex.ToString
            End Try
        End Sub
    End Class
End Class
