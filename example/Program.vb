Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Seldeto

''' <summary>
''' Serves one request for Prices.aspx through ASP.NET's own runtime in this process, over a
''' site folder with web.config and bin/, and prints the page's HTML.
''' </summary>
Module Program
    ''' <summary>
    ''' Lays out the site the hosted runtime reads: web.config at the root, and each .dll and .exe
    ''' from the program's folder in bin, where the new domain loads Server and the page classes
    ''' from. Copies overwrite, so a rerun refreshes the same temp folder.
    ''' </summary>
    Sub Main()
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Dim site As String = Path.Combine(Path.GetTempPath(), "seldeto-example")
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        File.Copy(Path.Combine(here, "web.config"), Path.Combine(site, "web.config"), True)
        For Each f In Directory.GetFiles(here, "*.dll").Concat(Directory.GetFiles(here, "*.exe"))
            File.Copy(f, Path.Combine(site, "bin", Path.GetFileName(f)), True)
        Next
        ' The host is a proxy into a new application domain rooted at the site folder with virtual
        ' root "/"; Server inherits MarshalByRefObject so that Serve runs inside that domain.
        Dim host = CType(ApplicationHost.CreateApplicationHost(GetType(Server), "/", site), Server)
        Console.WriteLine(host.Serve("Prices.aspx"))
    End Sub
End Module

Public Class Server
    Inherits MarshalByRefObject

    ''' <summary>
    ''' ProcessRequest can return before the page has finished, so Serve blocks until EndOfRequest
    ''' sets Done. After 30 seconds it stops waiting and returns whatever HTML the writer holds by
    ''' then.
    ''' </summary>
    Public Function Serve(ByVal page As String) As String
        Dim html As New StringWriter
        Dim request As New Request(page, html)
        HttpRuntime.ProcessRequest(request)
        request.Done.WaitOne(30000)
        Return html.ToString
    End Function

    Private Class Request
        Inherits SimpleWorkerRequest
        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        Public Sub New(ByVal page As String, ByVal output As TextWriter)
            MyBase.New(page, "", output)
        End Sub
        Public Overrides Sub EndOfRequest()
            MyBase.EndOfRequest()
            Done.Set()
        End Sub
    End Class
End Class

''' <summary>
''' A page of prices: a clsDL.HTMLTable whose amounts go through clsDL.MakeMoney, with the
''' currency kept as a setting.
''' </summary>
Public Class PricesPage
    Inherits Page

    ''' <summary>
    ''' The calls follow HTMLTable's order: Reset makes the Headers list that AddHeader fills,
    ''' Caption is set before Prepare copies it, and Prepare adds the header row before the AddRow
    ''' calls.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        clsDL.SaveSetting("Currency", "ZAR")
        Dim table As New Table
        clsDL.HTMLTable.Caption = "Prices in " & clsDL.ReadSetting("currency")
        clsDL.HTMLTable.Reset(table)
        Dim builder As New clsDL.HTMLTable
        builder.AddHeader("item", "Item")
        builder.AddHeader("price", "Price", "{0}", HorizontalAlign.Right)
        clsDL.HTMLTable.Prepare()
        clsDL.HTMLTable.AddRow("Coffee", clsDL.MakeMoney("25.5"))
        clsDL.HTMLTable.AddRow("Sandwich", clsDL.MakeMoney("1234"))
        clsDL.HTMLTable.AddRow("Refund", clsDL.MakeMoney("40", True))
        Controls.Add(table)
    End Sub
End Class
