' The host's part, as the Shopaid web application plays it: an ASP.NET application on a site
' folder, with the SQL Server stand-in listening, creates the BelvaDor format as an ITOPrint,
' sets its properties and calls CreatePrint inside a request.
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports Fennoren.Shopaid.Data4sql
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Stubs
Imports Fennoren.TO.Transaction

Public Class PrintHost
    Inherits MarshalByRefObject

    Private Shared Listening As Boolean

    ''' <summary>Hosts the site folder as an ASP.NET application, with the assemblies it runs in its bin folder.</summary>
    Public Shared Function Create(siteDir As String) As PrintHost
        siteDir = Path.GetFullPath(siteDir)
        Directory.CreateDirectory(Path.Combine(siteDir, "bin"))
        For Each assembly In {GetType(PrintHost).Assembly, GetType(BelvaDor).Assembly, GetType(ITOPrint).Assembly}
            File.Copy(assembly.Location, Path.Combine(siteDir, "bin", Path.GetFileName(assembly.Location)), True)
        Next
        Return CType(ApplicationHost.CreateApplicationHost(GetType(PrintHost), "/", siteDir), PrintHost)
    End Function

    ''' <summary>Runs CreatePrint inside a request of the hosted application and returns what it returned.</summary>
    Public Function Print(storeCode As Integer, toStoreCode As Integer, transactionDate As Date, series As String,
                          number As Integer, filePath As String, type As String) As String
        If Not Listening Then SqlServerStandIn.Start(GetConnection().DataSource)
        Listening = True
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("default.aspx", "", New StringWriter()))
        Dim format As ITOPrint = New BelvaDor()
        format.StoreCode = storeCode
        format.ToStoreCode = toStoreCode
        format.TransactionDate = transactionDate
        format.TransactionSeries = series
        format.TransactionNumber = number
        format.FilePath = filePath
        format.Type = type
        Return format.CreatePrint().ToString
    End Function
End Class

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 7 Then
            Console.Error.WriteLine("Arguments: SiteFolder StoreCode ToStoreCode Date(yyyy-MM-dd) Series Number FilePath [Type]")
            Return 2
        End If
        Dim filePath As String = Path.GetFullPath(args(6))
        Dim result As String = PrintHost.Create(args(0)).Print(CInt(args(1)), CInt(args(2)), CDate(args(3)),
                                                               args(4), CInt(args(5)), filePath, If(args.Length > 7, args(7), ""))
        Console.WriteLine(result)
        If result = "1" Then Console.WriteLine(Path.Combine(filePath, args(4) & args(5) & ".Txt"))
        Return If(result = "1", 0, 1)
    End Function
End Module
