' Stand-in for the Shopaid web application, the host that loads this print format, and for its
' data layer. It holds only the members that BelvaDor calls. The host's database is stood in for
' by one XML data file, named by the ShopaidDataFile setting in the site's web.config, whose
' elements Setup, Store, TransferOut, TransferOutDetail and Option are read as the tables of a
' DataSet and filtered by the keys that the callers give.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web

Namespace Shopaid.Interfaces
    ''' <summary>What the host sets on a transfer-out print format before it calls CreatePrint.</summary>
    Public Interface ITOPrint
        Property FilePath() As String
        Property ImagePath() As String
        Property Mode() As String
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property ToStoreCode() As Integer
        Property [Type]() As String
        Function CreatePrint() As Object
    End Interface
End Namespace

Namespace Shopaid.Data4sql
    Public Module ShopaidData
        ''' <summary>A connection built from the "Shopaid" connection string in web.config.</summary>
        Public Function GetConnection() As SqlConnection
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("Shopaid").ConnectionString)
        End Function

        ''' <summary>The Value of the option with this ParamKey for this store, or "" when it has none.</summary>
        Public Function GetOptionValue4ParamKey(paramKey As String, storeCode As Integer, con As SqlConnection, transaction As SqlTransaction) As String
            For Each r As DataRow In ReadTable("Option").Rows
                If r("ParamKey").ToString = paramKey AndAlso CInt(r("StoreCode")) = storeCode Then Return r("Value").ToString
            Next
            Return ""
        End Function

        ''' <summary>A table of the data file, empty when the file has no such element.</summary>
        Friend Function ReadTable(name As String) As DataTable
            Dim data As New DataSet
            data.ReadXml(Hosting.HostingEnvironment.MapPath(ConfigurationManager.AppSettings("ShopaidDataFile")))
            Return If(data.Tables(name), New DataTable(name))
        End Function

        ''' <summary>The Store row with this code, or Nothing.</summary>
        Friend Function StoreRow(storeCode As String) As DataRow
            Return ReadTable("Store").Select("StoreCode=" & CInt(storeCode)).FirstOrDefault
        End Function
    End Module

    Public Class Setup
        Public Shared Function GetClientName(con As SqlConnection) As String
            Dim rows As DataRowCollection = ReadTable("Setup").Rows
            Return If(rows.Count = 0, "", rows(0)("ClientName").ToString)
        End Function
    End Class

    ''' <summary>The store that the filter, such as "StoreCode=1", selects.</summary>
    Public Class Store
        Public Property Precision As Integer

        Public Sub New(filter As String, con As SqlConnection)
            For Each r As DataRow In ReadTable("Store").Select(filter)
                Precision = CInt(r("Precision"))
            Next
        End Sub
    End Class
End Namespace

Namespace Web.Help
    Public Module Help
        ''' <summary>The format string for amounts with this many decimals: 2 gives "0.00".</summary>
        Public Function GetPrecision4FormatFnc(precision As Integer) As String
            Return "0" & If(precision > 0, "." & New String("0"c, precision), "")
        End Function

        ''' <summary>The format string for quantities, from the store's QtyPrecision.</summary>
        Public Function GetPrecision4XtraReportQty(con As SqlConnection, flag1 As Boolean, storeCode As Integer, flag2 As Boolean, value1 As Object, flag3 As Boolean, value2 As Object) As String
            Dim r As DataRow = Shopaid.Data4sql.StoreRow(storeCode)
            Return GetPrecision4FormatFnc(If(r Is Nothing OrElse r.IsNull("QtyPrecision"), 0, CInt(r("QtyPrecision"))))
        End Function

        ''' <summary>The name of the folder that the web application runs from.</summary>
        Public Function GetParentFolderName() As String
            Return New IO.DirectoryInfo(HttpRuntime.AppDomainAppPath).Name
        End Function
    End Module
End Namespace

Namespace Web.Util4TOPrint
    Public Class ToPrintHelper
        ''' <summary>The TransferOut row that the ToDate, ToNumber, ToStore, FromStore and ToSeries keys select.</summary>
        Private Shared Function TransferOut(parameters As Hashtable) As DataRow
            For Each r As DataRow In Shopaid.Data4sql.ReadTable("TransferOut").Rows
                If CInt(r("FromStore")) = CInt(parameters("FromStore")) AndAlso CInt(r("ToStore")) = CInt(parameters("ToStore")) AndAlso
                   r("ToSeries").ToString = parameters("ToSeries").ToString AndAlso CInt(r("ToNumber")) = CInt(parameters("ToNumber")) AndAlso
                   CDate(r("ToDate")) = CDate(parameters("ToDate")).Date Then Return r
            Next
            Return Nothing
        End Function

        Public Shared Function GetTransferOutCopyHeader4Print(con As SqlConnection, parameters As Hashtable, precision As String, precision4qty As String) As String
            Dim h As DataRow = TransferOut(parameters)
            If h Is Nothing Then Return (<TransferOutCopy/>).ToString
            Return (<TransferOutCopy>
                        <TransferOut TransferOutDate=<%= Format(CDate(h("ToDate")), "dd/MM/yyyy") %>
                            NetQuantity=<%= Format(CDbl(h("NetQuantity")), precision4qty) %>
                            UserName=<%= h("UserName").ToString %>
                            TotVat=<%= Format(CDbl(h("TotVat")), precision) %>
                            Remarks=<%= h("Remarks").ToString %>/>
                    </TransferOutCopy>).ToString
        End Function

        ''' <summary>The lines of the selected transfer-out, in the order of the data file.</summary>
        Public Shared Function GetTransferOutCopyDetail4Print(con As SqlConnection, parameters As Hashtable, mode As Integer, precision As String, precision4qty As String) As String
            Dim h As DataRow = TransferOut(parameters)
            Dim details As New XElement("TransferOutDetails")
            For Each r As DataRow In Shopaid.Data4sql.ReadTable("TransferOutDetail").Rows
                If h IsNot Nothing AndAlso r("FromStore").ToString = h("FromStore").ToString AndAlso
                   r("ToSeries").ToString = h("ToSeries").ToString AndAlso r("ToNumber").ToString = h("ToNumber").ToString Then
                    details.Add(<TransferOutDetail SNo=<%= r("SNo").ToString %> ProductCode=<%= r("ProductCode").ToString %>
                                    ProductName=<%= r("ProductName").ToString %> Color=<%= r("Color").ToString %> Size=<%= r("Size").ToString %>
                                    Quantity=<%= Format(CDbl(r("Quantity")), precision4qty) %> MRP=<%= Format(CDbl(r("MRP")), precision) %>
                                    GrossAmount=<%= Format(CDbl(r("GrossAmount")), precision) %> TaxPercentage=<%= r("TaxPercentage").ToString %>/>)
                End If
            Next
            Return details.ToString
        End Function
    End Class
End Namespace

Namespace Web.eshopaidTransferoutFormats
    Public Class TransferoutHelper
        Private Shared ReadOnly StoreFields As String() = {"StoreName", "StoreAbbrevation", "Address1", "Address2", "Address3", "CityName",
                                                          "Pincode", "LandLine", "Mobile", "TINNumber", "CSTNumber", "DLNumber"}

        ''' <summary>The store's details as the procedure returns them, or the procedure's error text.</summary>
        Public Shared Function GetResult4StoredProcedure(procedureName As String, storeCode As String) As String
            Dim r As DataRow = Shopaid.Data4sql.StoreRow(storeCode)
            If r Is Nothing Then Return "Store " & storeCode & " does not exist"
            Return New XElement("StoreDetails", New XElement("Store",
                From f In StoreFields Select New XAttribute(f, If(r.Table.Columns.Contains(f), r(f).ToString, "")))).ToString
        End Function
    End Class
End Namespace
