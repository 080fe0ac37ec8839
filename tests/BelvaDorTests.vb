Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Fennoren.Example
Imports Xunit

''' <summary>A site folder of the tests' own, hosted as the example hosts it.</summary>
Public Class TestSite
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "belvador-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Host As PrintHost

    Public Sub New()
        Dim port As New TcpListener(IPAddress.Loopback, 0)
        port.Start()
        Dim dataSource As String = "127.0.0.1," & CType(port.LocalEndpoint, IPEndPoint).Port
        port.Stop()
        Directory.CreateDirectory(Path.Combine(Folder, "App_Data"))
        Directory.CreateDirectory(TextFolder)
        Call <configuration>
                 <connectionStrings>
                     <add name="Shopaid" connectionString=<%= "Data Source=" & dataSource & ";User ID=t;Password=t;Pooling=false" %>/>
                 </connectionStrings>
                 <appSettings><add key="ShopaidDataFile" value="~/App_Data/Shopaid.xml"/></appSettings>
             </configuration>.Save(Path.Combine(Folder, "web.config"))
        Call <Shopaid>
                 <Setup ClientName="Test Client"/>
                 <Store StoreCode="11" StoreName="North Depot" StoreAbbrevation="ND" Address1="1 North Road" Address2="Dock Area"
                     Address3="" CityName="Northtown" Pincode="100011" LandLine="" Mobile="" TINNumber="" CSTNumber="" DLNumber="" Precision="2" QtyPrecision="0"/>
                 <Store StoreCode="12" StoreName="South Shop" StoreAbbrevation="SS" Address1="2 South Street" Address2="Market"
                     Address3="" CityName="Southtown" Pincode="100012" LandLine="" Mobile="" TINNumber="" CSTNumber="CST-12" DLNumber="" Precision="2" QtyPrecision="0"/>
                 <TransferOut FromStore="11" ToStore="12" ToSeries="TO" ToNumber="15" ToDate="2026-12-01" NetQuantity="3"
                     UserName="tester" TotVat="80" Remarks="Handle with care"/>
                 <TransferOutDetail FromStore="11" ToSeries="TO" ToNumber="15" SNo="1" ProductCode="P100" ProductName="Shirt"
                     Color="Blue" Size="40" Quantity="2" MRP="500" GrossAmount="1000" TaxPercentage="5%"/>
                 <TransferOutDetail FromStore="11" ToSeries="TO" ToNumber="15" SNo="2" ProductCode="P200" ProductName="Scarf"
                     Color="Red" Size="Free" Quantity="1" MRP="600" GrossAmount="600" TaxPercentage="12%"/>
                 <TransferOut FromStore="11" ToStore="12" ToSeries="TO" ToNumber="16" ToDate="2026-12-01" NetQuantity="0"
                     UserName="tester" TotVat="10" Remarks=""/>
                 <Option ParamKey="TOutFooterMsg" StoreCode="11" Value="North footer"/>
                 <Option ParamKey="TOutFooterMsg" StoreCode="12" Value="South footer"/>
             </Shopaid>.Save(Path.Combine(Folder, "App_Data", "Shopaid.xml"))
        Host = PrintHost.Create(Folder)
    End Sub

    Public ReadOnly Property TextFolder As String
        Get
            Return Path.Combine(Folder, "shopaid", "transferoutpages", "transferouts")
        End Get
    End Property

    ''' <summary>Prints TO number, 15 unless given, from store 11 to toStore and returns CreatePrint's value and the file's lines.</summary>
    Public Function Print(toStore As Integer, ByRef lines As String(), Optional number As Integer = 15) As String
        Dim prints As String = Path.Combine(Folder, "prints")
        Dim result As String = Host.Print(11, toStore, #12/1/2026#, "TO", number, prints, "")
        Dim printed As String = Path.Combine(prints, "TO" & number & ".Txt")
        lines = If(File.Exists(printed), File.ReadAllLines(printed), New String() {})
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class

Public Class BelvaDorTests
    Implements IClassFixture(Of TestSite)

    Private Const Bold As String = ChrW(27) & "E" & ChrW(1)
    Private Const EndBold As String = ChrW(27) & "F"
    Private ReadOnly Site As TestSite

    Public Sub New(site As TestSite)
        Me.Site = site
    End Sub

    Private Sub WriteTexts(terms As String, address As String)
        File.WriteAllText(Path.Combine(Site.TextFolder, "Terms.txt"), terms)
        File.WriteAllText(Path.Combine(Site.TextFolder, "Address.txt"), address)
    End Sub

    <Fact>
    Public Sub PrintWritesTheDocumentForBothStores()
        WriteTexts("Terms line one" & vbCrLf & "Terms line two" & vbCrLf, "Head office, 1 Main Street" & vbCrLf)
        Dim lines As String() = Nothing
        Assert.Equal("1", Site.Print(12, lines))
        Dim expected As String() = {
            Bold & "North Depot (ND)".PadRight(65) & "South Shop(SS)" & EndBold,
            "1 North Road,".PadRight(65) & "2 South Street",
            "Transfer Out No:    TO15                                         Date :  01/12/2026  ",
            "1    P100       Shirt                               Blue           40     2   500.00  1000.00",
            "2    P200       Scarf                               Red          Free     1   600.00   600.00",
            Bold & "Total".PadRight(71) & " 3.00" & "1,600.00".PadLeft(18) & EndBold,
            Bold & "ACKNOWLEDGEMENT" & EndBold,
            "South Shop (SS)",
            "2 South Street,".PadRight(58) & "Test Client",
            "5%/12%           : 80.00",
            "Remarks :Handle with care",
            "Terms line one",
            "Terms line two",
            "North footer",
            "Head office, 1 Main Street"}
        Dim at As Integer = 0
        For Each line As String In expected
            at = Array.IndexOf(lines, line, at)
            Assert.True(at >= 0, "Missing or out of order: " & line)
        Next
    End Sub

    <Fact>
    Public Sub DocumentWithoutRowsPrintsItsTaxTotal()
        Dim lines As String() = Nothing
        Assert.Equal("1", Site.Print(12, lines, 16))
        Assert.Contains("           : 10.00", lines)
    End Sub

    <Fact>
    Public Sub UnknownToStoreGivesBackTheErrorText()
        Dim lines As String() = Nothing
        Dim result As String = Site.Print(99, lines)
        Assert.Contains("ssp_GetStoreDetails4PrintOut", result)
        Assert.EndsWith("Error In BellalorTO DotMatrix Print : 6", result)
    End Sub

    <Fact>
    Public Sub TermsAreCutToThePageWidthAndLeftOutWhenAbsent()
        Dim longLine As String = String.Concat(Enumerable.Range(0, 200).Select(Function(i) (i Mod 10).ToString))
        WriteTexts(longLine & vbCrLf, "Head office" & vbCrLf)
        Dim lines As String() = Nothing
        Assert.Equal("1", Site.Print(12, lines))
        Assert.Contains(longLine.Substring(0, 95), lines)
        Assert.Contains(longLine.Substring(95, 95), lines)
        Assert.Contains(longLine.Substring(190), lines)

        File.Delete(Path.Combine(Site.TextFolder, "Terms.txt"))
        File.Delete(Path.Combine(Site.TextFolder, "Address.txt"))
        Assert.Equal("1", Site.Print(12, lines))
        Assert.DoesNotContain(longLine.Substring(0, 95), lines)
        Assert.DoesNotContain("Head office", lines)
    End Sub
End Class
