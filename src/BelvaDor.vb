' Builds a transfer-out copy as a fixed-width plain-text file for a dot-matrix printout, 95
' characters wide. A caller sets the transfer's store codes, date, series, number, type and output
' folder through the interface properties, then calls CreatePrint, which does all the work in one
' pass. CreatePrint gets the header and detail rows as XML from the print helpers, and the details
' of both stores from a stored procedure. It then writes, in order: the client banner, a
' two-column from/to store heading, the transaction line, the item table, totals, an
' acknowledgement block, the tax breakup, optional terms, a footer message, an optional address
' and signature lines. One SQL connection is opened up front, passed to the helpers that accept it
' and closed at the end, and any exception inside the main block becomes a returned message tagged
' with the last stage reached.
Imports System.Xml
Imports System.IO
Imports System.Text
Imports Fennoren.Shopaid.Data4sql
Imports Fennoren.Web.Help
Imports System.Data.SqlClient

''' <summary>
''' Holds one print request per instance: values set through the properties stay in the fields, so a
''' second CreatePrint on the same object reuses anything the caller did not set again.
''' </summary>
Public Class BelvaDor
    Implements Shopaid.Interfaces.ITOPrint
            Dim TOFilepath As String
            Dim TOMode As String
            Dim TOToStoreCode As String
            Dim TOFromStoreCode As String
            Dim TODate As String
            Dim TOSeries As String
            Dim TONumber As String
            Dim TOType As String
            ''' <summary>
            ''' TermFileName and HOAddress are set by CreatePrint only when the matching text file
            ''' exists. Being instance fields, on a reused object they keep a path found by an
            ''' earlier call.
            ''' </summary>
            Dim TermFileName As String
            Dim HOAddress As String
            ''' <summary>
            ''' Backing fields for the interface properties. CreatePrint reads these directly, and
            ''' the properties pass values through unchanged except Mode.
            ''' </summary>
            Private Print_FilePath As String
            Private Print_ImagePath As String
            Private Print_Mode As Integer
            Private Print_StoreCode As Integer
            Private Print_TerminalNumber As Integer
            Private Print_TransactionDate As Date
            Private Print_TransactionNumber As Integer
            Private Print_TransactionSeries As String
            Private Print_Type As String
            Private Print_ToStoreCode As Integer
            Public Property FilePath() As String Implements Shopaid.Interfaces.ITOPrint.FilePath

                Get
                    Return Print_FilePath
                End Get
                Set(ByVal value As String)
                    Print_FilePath = value
                End Set
            End Property
            Public Property ImagePath() As String Implements Shopaid.Interfaces.ITOPrint.ImagePath

                Get
                    Return Print_ImagePath
                End Get
                Set(ByVal value As String)
                    Print_ImagePath = value
                End Set
            End Property
            ''' <summary>
            ''' Exposed as String but stored as Integer. The setter converts with CType, so a
            ''' non-numeric string throws InvalidCastException, and the getter hands back the
            ''' number's text.
            ''' </summary>
            Public Property Mode() As String Implements Shopaid.Interfaces.ITOPrint.Mode

                Get
                    Return Print_Mode
                End Get
                Set(ByVal value As String)
                    Print_Mode = CType(value, Integer)
                End Set
            End Property
            Public Property StoreCode() As Integer Implements Shopaid.Interfaces.ITOPrint.StoreCode

                Get
                    Return Print_StoreCode
                End Get
                Set(ByVal value As Integer)
                    Print_StoreCode = value
                End Set
            End Property
            Public Property TerminalNumber() As Integer Implements Shopaid.Interfaces.ITOPrint.TerminalNumber

                Get
                    Return Print_TerminalNumber
                End Get
                Set(ByVal value As Integer)
                    Print_TerminalNumber = value
                End Set
            End Property
            Public Property TransactionDate() As Date Implements Shopaid.Interfaces.ITOPrint.TransactionDate

                Get
                    Return Print_TransactionDate
                End Get
                Set(ByVal value As Date)
                    Print_TransactionDate = value
                End Set
            End Property
            Public Property TransactionNumber() As Integer Implements Shopaid.Interfaces.ITOPrint.TransactionNumber

                Get
                    Return Print_TransactionNumber
                End Get
                Set(ByVal value As Integer)
                    Print_TransactionNumber = value
                End Set
            End Property
            Public Property TransactionSeries() As String Implements Shopaid.Interfaces.ITOPrint.TransactionSeries

                Get
                    Return Print_TransactionSeries
                End Get
                Set(ByVal value As String)
                    Print_TransactionSeries = value
                End Set
            End Property
            Public Property ToStoreCode() As Integer Implements Shopaid.Interfaces.ITOPrint.ToStoreCode

                Get
                    Return Print_ToStoreCode
                End Get
                Set(ByVal value As Integer)
                    Print_ToStoreCode = value
                End Set
            End Property
            ''' <summary>
            ''' Printed in the heading on the Address2 row. When it is empty, no Address2 row is
            ''' written for either store.
            ''' </summary>
            Public Property [Type]() As String Implements Shopaid.Interfaces.ITOPrint.[Type]

                Get
                    Return Print_Type
                End Get
                Set(ByVal value As String)
                    Print_Type = value
                End Set
            End Property
    ''' <summary>
    ''' Returns "1" when the whole file is written, otherwise the exception message with the stage
    ''' number. The connection is opened before the Try, so a failure to get or open it is not
    ''' turned into a message and reaches the caller. The Finally closes the writer, file and
    ''' connection whether or not writing finished.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Shopaid.Interfaces.ITOPrint.CreatePrint

        Dim i As Integer

        Dim Parentfolder, ClientName As String

        Dim heading2 As New StringBuilder
        Dim Result As String = "1"
        Dim row As XmlNode = Nothing
        Dim confile As FileStream = Nothing
        Dim sw As StreamWriter = Nothing
        ' Page width drives the dash line, the centering of the client name and Type, and the
        ' wrapping of the terms and address files.
        Dim pagewidth As Integer = 95
        Dim StrData As String = ""
        Dim DashLine As String = ""
        Dim PrintFileName As String = ""
        Dim AlignLine As String = ""
        ' Stage records the last stage reached and is appended to any error message, so the stage
        ' numbers set below show where a failure happened.
        Dim Stage As String = "1"

        ' All database helpers that take a connection share this one. It stays open until the
        ' Finally below.
        Dim con As SqlClient.SqlConnection = GetConnection()
        If con.State <> ConnectionState.Open Then con.Open()
        Try

            Stage = "3"
            ' Builds the 95-dash separator once and reuses it between every section.
            For i = 1 To pagewidth
                DashLine = DashLine & "-"
            Next
            ' Looks up the sending store by a "StoreCode=n" filter to get its precision setting.
            ' That setting and the quantity precision are passed to both print helpers so header
            ' and detail numbers are formatted alike.
            Dim Store As New Store("StoreCode=" & Print_StoreCode, con)
            Dim Precision As String = GetPrecision4FormatFnc(Store.Precision)
            Dim precision4qty As String = GetPrecision4XtraReportQty(con, False, Print_StoreCode, False, Nothing, False, Nothing)
            Parentfolder = GetParentFolderName()
            ClientName = Shopaid.Data4Sql.Setup.GetClientName(con)


            Stage = "4"
            ' The same parameter table goes to the header and the detail helper, so both describe
            ' the same transfer: date, number, series and both store codes.
            Dim HtToParameter As New System.Collections.Hashtable
            HtToParameter.Add("ToDate", Print_TransactionDate)
            HtToParameter.Add("ToNumber", Print_TransactionNumber)
            HtToParameter.Add("ToStore", Print_ToStoreCode)
            HtToParameter.Add("FromStore", Print_StoreCode)
            HtToParameter.Add("ToSeries", Print_TransactionSeries)

            Dim TODocH As String = Web.Util4TOPrint.ToPrintHelper.GetTransferOutCopyHeader4Print(con, HtToParameter, Precision, precision4qty)
            Dim TODocHXMLdoc As New XmlDocument
            TODocHXMLdoc.LoadXml(TODocH)
            ' If the helper's XML has no TransferOut node under TransferOutCopy, this is Nothing
            ' and the first attribute read from it, at stage 9, throws.
            Dim TOHeaderNode As XmlNode = TODocHXMLdoc.DocumentElement.SelectSingleNode("//TransferOutCopy/TransferOut")

            Stage = "5"

            Dim TODoc As String = Web.Util4TOPrint.ToPrintHelper.GetTransferOutCopyDetail4Print(con, HtToParameter, 0, Precision, precision4qty)

            Dim TODocXMLdoc As New XmlDocument
            TODocXMLdoc.LoadXml(TODoc)
            Dim TODetailNodes As XmlNodeList = TODocXMLdoc.DocumentElement.SelectNodes("//TransferOutDetails/TransferOutDetail")


            Stage = "6"
            ' The procedure result is treated as store XML only if it contains the literal
            ' "<StoreDetails>" tag. Any other text is thrown as the error message with the
            ' procedure name appended, and so ends up in the returned result.
            Dim FromStoreXML As String = Web.eshopaidTransferoutFormats.TransferoutHelper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", CStr(Print_StoreCode))
            Dim FromStoreXMLdoc As XmlDocument
            If FromStoreXML.Contains("<StoreDetails>") Then
                FromStoreXMLdoc = New XmlDocument
                FromStoreXMLdoc.LoadXml(FromStoreXML)
            Else
                Throw New ApplicationException(FromStoreXML & "-" & "ssp_GetStoreDetails4PrintOut")
            End If
            ' Every attribute read below must exist on both Store nodes. A missing one makes
            ' Attributes(...) return Nothing and the .Value access throws, ending the print at
            ' stage 8.
            Dim FromStoreXmlNode As XmlNode = FromStoreXMLdoc.SelectSingleNode("//StoreDetails/Store")


            Dim ToStoreXML As String = Web.eshopaidTransferoutFormats.TransferoutHelper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", CStr(Print_ToStoreCode))
            Dim ToStoreXMLdoc As XmlDocument = Nothing
            If ToStoreXML.Contains("<StoreDetails>") Then
                ToStoreXMLdoc = New XmlDocument
                ToStoreXMLdoc.LoadXml(ToStoreXML)
            Else
                Throw New ApplicationException(ToStoreXML & "-" & "ssp_GetStoreDetails4PrintOut")
            End If
            Dim ToStoreXmlNode As XmlNode = ToStoreXMLdoc.SelectSingleNode("//StoreDetails/Store")

            Stage = "7"
            ' The file is named from series plus number, so folder "C:\p", series "TO" and number
            ' 15 give "C:\p\TO15.Txt". FileMode.Create overwrites an earlier print of the same
            ' transfer.
            If System.IO.Directory.Exists(Print_FilePath) = False Then System.IO.Directory.CreateDirectory(Print_FilePath)
            PrintFileName = Print_FilePath & "\" & Print_TransactionSeries & Print_TransactionNumber & ".Txt"
            ' The file exists from here on. A failure at a later stage leaves the lines written so
            ' far in it, since the Finally only closes it.
            confile = New FileStream(PrintFileName, System.IO.FileMode.Create, FileAccess.Write, FileShare.Write)
            sw = New StreamWriter(confile)
            Stage = "8"
            ' The client name, cut to 95 characters, is centered by padding it left to 95/2 plus
            ' half its length, with the Double result rounded to Integer. A 20-character name
            ' gives 47.5+10=57.5, which rounds to 58, so 38 spaces precede it.
            If ClientName <> "" Then
                AlignLine = AlignLine & DashLine & vbNewLine
                AlignLine = AlignLine & ChrW(27) & "E" & Chr(1) & Left(ClientName, pagewidth).PadLeft(pagewidth / 2 + Left(ClientName, pagewidth).Length / 2) & ChrW(27) & "F" & vbNewLine

                AlignLine = AlignLine & DashLine & vbNewLine
            End If
            ' With no client name AlignLine is still empty, and writing it adds nothing to the
            ' file.
            sw.Write(AlignLine)
            ' The store-name row is written only when the sending store has an abbreviation.
            ' Otherwise neither store's name appears in the heading, even if the receiving store
            ' has one.
            If FromStoreXmlNode.Attributes("StoreAbbrevation").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("StoreAbbrevation").Value <> "" Then
                Dim heading As New StringBuilder

                If ToStoreXmlNode.Attributes("StoreAbbrevation").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("StoreAbbrevation").Value <> "" Then
                    heading.Append(FromStoreXmlNode.Attributes("StoreName").Value & " (" & FromStoreXmlNode.Attributes("StoreAbbrevation").Value & ")")
                    ' Padding is applied to the text before the escape bytes are added around it,
                    ' so the receiving store's column starts after 65 characters of text.
                    sw.WriteLine(ChrW(27) & "E" & Chr(1) & heading.ToString.PadRight(65) & ToStoreXmlNode.Attributes("StoreName").Value & "(" & ToStoreXmlNode.Attributes("StoreAbbrevation").Value & ")" & ChrW(27) & "F")
                Else
                    heading.Append(FromStoreXmlNode.Attributes("StoreName").Value & " (" & FromStoreXmlNode.Attributes("StoreAbbrevation").Value & ")")
                    sw.WriteLine(ChrW(27) & "E" & Chr(1) & heading.ToString.PadRight(65) & ToStoreXmlNode.Attributes("StoreName").Value & ChrW(27) & "F")
                End If
            End If

            ' Address1 row: the sending store's address plus a comma on the left, padded to 65.
            ' When it is empty, the receiving store's address is pushed to the same column by 65
            ' spaces.
            If FromStoreXmlNode.Attributes("Address1").Value <> "" AndAlso FromStoreXmlNode.Attributes("Address1").Value IsNot Nothing Then
                Dim heading As New StringBuilder
                heading.Append(FromStoreXmlNode.Attributes("Address1").Value & ",")
                If ToStoreXmlNode.Attributes("Address1").Value <> "" AndAlso ToStoreXmlNode.Attributes("Address1").Value IsNot Nothing Then
                    sw.WriteLine(heading.ToString.PadRight(65) & ToStoreXmlNode.Attributes("Address1").Value)
                Else
                    sw.WriteLine(heading.ToString.PadRight(65))
                End If
            Else
                If ToStoreXmlNode.Attributes("Address1").Value <> "" AndAlso ToStoreXmlNode.Attributes("Address1").Value IsNot Nothing Then
                    sw.WriteLine("".PadRight(65) & ToStoreXmlNode.Attributes("Address1").Value)
                End If
            End If
            If FromStoreXmlNode.Attributes("Address2").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("Address2").Value <> "" Then
                Dim heading As New StringBuilder

                ' The Type text sits between the two addresses. The left address is padded to 40
                ' and Type to 25, so the receiving address again starts after 65 characters.
                ' Without a receiving Address2, Type is padded only to 20.
                If [Type] <> "" Then
                    heading.Append(FromStoreXmlNode.Attributes("Address2").Value & ",")

                    If ToStoreXmlNode.Attributes("Address2").Value <> "" AndAlso ToStoreXmlNode.Attributes("Address2").Value IsNot Nothing Then
                        sw.WriteLine(heading.ToString.PadRight(40) & ChrW(27) & "E" & Chr(1) & [Type].PadRight(25) & ChrW(27) & "F" & ToStoreXmlNode.Attributes("Address2").Value)
                    Else
                        sw.WriteLine(heading.ToString.PadRight(40) & ChrW(27) & "E" & Chr(1) & [Type].PadRight(20) & ChrW(27) & "F")
                    End If
                End If
            Else
                If [Type] <> "" Then
                    If ToStoreXmlNode.Attributes("Address2").Value <> "" AndAlso ToStoreXmlNode.Attributes("Address2").Value IsNot Nothing Then
                        sw.WriteLine("".PadRight(40) & ChrW(27) & "E" & Chr(1) & [Type].PadRight(25) & ChrW(27) & "F" & ToStoreXmlNode.Attributes("Address2").Value)
                    Else
                        ' Only Type is known here, so it is centered with the same rule as the
                        ' client name. A 10-character Type pads to 47.5+5=52.5, rounded to 52.
                        sw.WriteLine(ChrW(27) & "E" & Chr(1) & [Type].PadLeft(pagewidth / 2 + [Type].Length / 2) & ChrW(27) & "F")
                    End If
                End If
            End If
            ' This row uses column 60 for the receiving store instead of the 65 used by the other
            ' rows. A sending-only address is padded to 40.
            If FromStoreXmlNode.Attributes("Address3").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("Address3").Value <> "" Then
                Dim heading As New StringBuilder
                heading.Append(FromStoreXmlNode.Attributes("Address3").Value)
                If ToStoreXmlNode.Attributes("Address3").Value <> "" AndAlso ToStoreXmlNode.Attributes("Address3").Value IsNot Nothing Then
                    sw.WriteLine(heading.ToString.PadRight(60) & ToStoreXmlNode.Attributes("Address3").Value)
                Else
                    sw.WriteLine(heading.ToString.PadRight(40))
                End If
            Else
                If ToStoreXmlNode.Attributes("Address3").Value <> "" AndAlso ToStoreXmlNode.Attributes("Address3").Value IsNot Nothing Then
                    sw.WriteLine("".PadRight(60) & ToStoreXmlNode.Attributes("Address3").Value)
                End If
            End If
            ' City row: the left text is padded to 30 and the "(Copy for Sales Tax Purpose)" label
            ' to 35, putting the receiving store at column 65. The branches fall back from city
            ' plus pincode, to city alone, to pincode alone. The label is written only when one of
            ' those is present on either side.
            If FromStoreXmlNode.Attributes("CityName").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("CityName").Value <> "" AndAlso FromStoreXmlNode.Attributes("Pincode").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("Pincode").Value <> "" Then
                Dim heading As New StringBuilder
                heading.Append(FromStoreXmlNode.Attributes("CityName").Value)
                heading.Append(" - " & FromStoreXmlNode.Attributes("Pincode").Value)
                If ToStoreXmlNode.Attributes("CityName").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("CityName").Value <> "" AndAlso ToStoreXmlNode.Attributes("Pincode").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("Pincode").Value <> "" Then
                    sw.WriteLine(heading.ToString.PadRight(30) & "(Copy for Sales Tax Purpose)".PadRight(35) & ToStoreXmlNode.Attributes("CityName").Value & " - " & ToStoreXmlNode.Attributes("Pincode").Value)
                Else
                    sw.WriteLine(heading.ToString.PadRight(30) & "(Copy for Sales Tax Purpose)")
                End If
            Else
                ' Reached when the sending store lacks a pincode or city. Here the receiving side
                ' prints only its city, even if it also has a pincode.
                If FromStoreXmlNode.Attributes("CityName").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("CityName").Value <> "" Then
                    Dim heading As New StringBuilder
                    heading.Append(FromStoreXmlNode.Attributes("CityName").Value)
                    If ToStoreXmlNode.Attributes("CityName").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("CityName").Value <> "" Then
                        sw.WriteLine(heading.ToString.PadRight(30) & "(Copy for Sales Tax Purpose)".PadRight(35) & ToStoreXmlNode.Attributes("CityName").Value)
                    Else
                        sw.WriteLine(heading.ToString.PadRight(30) & "(Copy for Sales Tax Purpose)")
                    End If
                Else
                    If ToStoreXmlNode.Attributes("CityName").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("CityName").Value <> "" Then
                        sw.WriteLine("".PadRight(30) & "(Copy for Sales Tax Purpose)".PadRight(35) & ToStoreXmlNode.Attributes("CityName").Value)
                    Else
                        ' Neither store has a city, so the row falls back to "Pincode - " values,
                        ' keeping the same 30/35 columns.
                        If FromStoreXmlNode.Attributes("Pincode").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("Pincode").Value <> "" Then
                            Dim heading As New StringBuilder
                            heading.Append("Pincode - " & FromStoreXmlNode.Attributes("Pincode").Value)
                            If ToStoreXmlNode.Attributes("Pincode").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("Pincode").Value <> "" Then
                                sw.WriteLine(heading.ToString.PadRight(30) & "(Copy for Sales Tax Purpose)".PadRight(35) & "Pincode - " & ToStoreXmlNode.Attributes("Pincode").Value)
                            Else
                                sw.WriteLine(heading.ToString.PadRight(30) & "(Copy for Sales Tax Purpose)")
                            End If
                        Else
                            If ToStoreXmlNode.Attributes("Pincode").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("Pincode").Value <> "" Then
                                sw.WriteLine("".PadRight(30) & "(Copy for Sales Tax Purpose)".PadRight(35) & "Pincode - " & ToStoreXmlNode.Attributes("Pincode").Value)
                            End If
                        End If
                    End If
                End If
            End If
            ' Phone row: "Phone : landline/mobile" only when both numbers exist, otherwise mobile
            ' alone, then landline alone. The receiving side is printed only in the same form as
            ' the sending side. For example, a sending store with both numbers and a receiving
            ' store with only a mobile leaves the right column empty.
            If FromStoreXmlNode.Attributes("LandLine").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("LandLine").Value <> "" AndAlso FromStoreXmlNode.Attributes("Mobile").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("Mobile").Value <> "" Then
                Dim heading As New StringBuilder
                heading.Append("Phone : " & FromStoreXmlNode.Attributes("LandLine").Value)
                heading.Append("/" & FromStoreXmlNode.Attributes("Mobile").Value)
                If ToStoreXmlNode.Attributes("LandLine").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("LandLine").Value <> "" AndAlso ToStoreXmlNode.Attributes("Mobile").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("Mobile").Value <> "" Then
                    sw.WriteLine(heading.ToString.PadRight(65) & "Phone : " & ToStoreXmlNode.Attributes("LandLine").Value & "/" & ToStoreXmlNode.Attributes("Mobile").Value)
                Else
                    sw.WriteLine(heading.ToString.PadRight(65))
                End If
            Else
                ' In this branch only the receiving store's mobile is considered for the right
                ' column.
                If FromStoreXmlNode.Attributes("Mobile").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("Mobile").Value <> "" Then
                    Dim heading As New StringBuilder
                    If ToStoreXmlNode.Attributes("Mobile").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("Mobile").Value <> "" Then
                        heading.Append("Mobile :" & FromStoreXmlNode.Attributes("Mobile").Value)
                        sw.WriteLine(heading.ToString.PadRight(65) & "Mobile : " & ToStoreXmlNode.Attributes("Mobile").Value)
                    Else
                        heading.Append("Mobile :" & FromStoreXmlNode.Attributes("Mobile").Value)
                        sw.WriteLine(heading.ToString.PadRight(65))
                    End If
                Else
                    If FromStoreXmlNode.Attributes("LandLine").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("LandLine").Value <> "" Then
                        Dim heading As New StringBuilder
                        heading.Append("Phone :" & FromStoreXmlNode.Attributes("LandLine").Value)
                        If ToStoreXmlNode.Attributes("LandLine").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("LandLine").Value <> "" Then
                            sw.WriteLine(heading.ToString.PadRight(65) & "Phone :" & ToStoreXmlNode.Attributes("LandLine").Value)
                        Else
                            sw.WriteLine(heading.ToString.PadRight(65))
                        End If
                    Else
                        If ToStoreXmlNode.Attributes("Mobile").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("Mobile").Value <> "" Then
                            sw.WriteLine("".PadRight(65) & "Mobile : " & ToStoreXmlNode.Attributes("Mobile").Value)
                        Else
                            If ToStoreXmlNode.Attributes("LandLine").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("LandLine").Value <> "" Then
                                sw.WriteLine("".PadRight(65) & "Phone : " & ToStoreXmlNode.Attributes("LandLine").Value)
                            End If
                        End If
                    End If
                End If
            End If
            ' Tax-number rows. When the sending store has both TIN and CST, the second row prints
            ' the DLNumber attribute under the label "CIN". The CST value itself is not printed in
            ' this heading.
            If FromStoreXmlNode.Attributes("TINNumber").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("TINNumber").Value <> "" AndAlso FromStoreXmlNode.Attributes("CSTNumber").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("CSTNumber").Value <> "" Then
                Dim heading As New StringBuilder
                If ToStoreXmlNode.Attributes("TINNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("TINNumber").Value <> "" AndAlso ToStoreXmlNode.Attributes("CSTNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("CSTNumber").Value <> "" Then
                    heading.Append("TIN Number : " & FromStoreXmlNode.Attributes("TINNumber").Value)
                    sw.WriteLine(heading.ToString.PadRight(65) & "TIN Number : " & ToStoreXmlNode.Attributes("TINNumber").Value)
                    heading = New StringBuilder
                    heading.Append("CIN : " & FromStoreXmlNode.Attributes("DLNumber").Value)
                    sw.WriteLine(heading.ToString.PadRight(65) & "CIN : " & ToStoreXmlNode.Attributes("DLNumber").Value)
                Else
                    ' The receiving store lacks TIN or CST here, so only left-hand rows are
                    ' written, with the TIN row padded to 40.
                    heading.Append("TIN : " & FromStoreXmlNode.Attributes("TINNumber").Value)
                    sw.WriteLine(heading.ToString.PadRight(40))
                    heading = New StringBuilder
                    heading.Append("CIN : " & FromStoreXmlNode.Attributes("DLNumber").Value)
                    sw.WriteLine(heading.ToString.PadRight(65))
                End If
            Else
                If FromStoreXmlNode.Attributes("DLNumber").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("DLNumber").Value <> "" Then
                    Dim heading As New StringBuilder
                    heading.Append("CIN : " & FromStoreXmlNode.Attributes("DLNumber").Value)
                    If ToStoreXmlNode.Attributes("DLNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("DLNumber").Value <> "" Then
                        sw.WriteLine(heading.ToString.PadRight(65) & "CIN : " & ToStoreXmlNode.Attributes("DLNumber").Value)
                    Else
                        sw.WriteLine(heading.ToString.PadRight(65))
                    End If
                Else
                    If FromStoreXmlNode.Attributes("TINNumber").Value IsNot Nothing AndAlso FromStoreXmlNode.Attributes("TINNumber").Value <> "" Then
                        Dim heading As New StringBuilder
                        heading.Append("TIN  : " & FromStoreXmlNode.Attributes("TINNumber").Value)
                        If ToStoreXmlNode.Attributes("TINNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("TINNumber").Value <> "" Then
                            sw.WriteLine(heading.ToString.PadRight(65) & "TIN  : " & ToStoreXmlNode.Attributes("TINNumber").Value)
                        Else
                            ' A lone sending TIN is padded left to 20 plus half its length. A
                            ' 16-character text gives 28, so 12 spaces precede it.
                            sw.WriteLine(heading.ToString.PadLeft(20 + (heading.ToString.Length / 2)))
                        End If
                    Else
                        If ToStoreXmlNode.Attributes("TINNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("TINNumber").Value <> "" Then
                            sw.WriteLine("".PadLeft(65) & "TIN  : " & ToStoreXmlNode.Attributes("TINNumber").Value)
                        Else
                            If ToStoreXmlNode.Attributes("DLNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("DLNumber").Value <> "" Then
                                sw.WriteLine("".PadRight(65) & "CIN : " & ToStoreXmlNode.Attributes("DLNumber").Value)
                            End If
                        End If
                    End If
                End If
            End If

            sw.WriteLine(DashLine)

            Stage = "9"
            ' Transaction row widths are 20 for the label, 45 for series plus number, 8 for "Date
            ' :" and 12 for the date, which is printed exactly as the header XML gives it.
            StrData = "Transfer Out No:".PadRight(20)
            StrData = StrData & (Print_TransactionSeries & Print_TransactionNumber).PadRight(45)
            StrData = StrData & "Date :".PadRight(8)
            StrData = StrData & (TOHeaderNode.Attributes("TransferOutDate").Value).PadRight(12)

            sw.WriteLine(StrData)
            sw.WriteLine(DashLine)

            Stage = "10"
            StrData = ""


            ' Column header widths plus separators are 5, 11, 37, 9, 9, 6, 8 and 8, which total
            ' 93. The detail rows below also total 93 with product name one narrower and MRP one
            ' wider, so the Amount column ends at the same place.
            StrData = StrData & ("SNo ").PadRight(4) & " "
            StrData = StrData & (" Item No ").PadRight(10) & " "
            StrData = StrData & ("   Product Name     ").PadRight(36) & " "

            StrData = StrData & ("Color").PadRight(8) & " "
            StrData = StrData & ("Size").PadLeft(8) & " "
            StrData = StrData & ("Qty").PadLeft(5) & " "
            StrData = StrData & ("MRP").PadLeft(7) & " "
            StrData = StrData & ("Amount").PadLeft(8)

            sw.WriteLine(ChrW(27) & "E" & Chr(1) & StrData & ChrW(27) & "F")
            sw.WriteLine(DashLine)


            Stage = "11"
            StrData = ""



            For Each row In TODetailNodes

                ' Each field but the last, the amount, is cut with Left before padding so a long
                ' value cannot shift later columns. Every row ends with a newline inside StrData,
                ' so the WriteLine after the loop adds one blank line. An empty detail list writes
                ' just that blank line.
                StrData = StrData & (Left(row.Attributes("SNo").Value, 4)).PadRight(4) & " "
                StrData = StrData & (Left(row.Attributes("ProductCode").Value, 10)).PadRight(10) & " "
                StrData = StrData & (Left(row.Attributes("ProductName").Value, 35)).PadRight(35) & " "

                StrData = StrData & (Left(row.Attributes("Color").Value, 8)).PadRight(8) & " "
                StrData = StrData & (Left(row.Attributes("Size").Value, 8)).PadLeft(8) & " "
                StrData = StrData & (Left(row.Attributes("Quantity").Value, 5)).PadLeft(5) & " "
                StrData = StrData & (Left(row.Attributes("MRP").Value, 8)).PadLeft(8) & " "
                StrData = StrData & (row.Attributes("GrossAmount").Value).PadLeft(8) & vbNewLine
            Next
            sw.WriteLine(StrData)
            sw.WriteLine(DashLine)
            sw.WriteLine("")
            ' "Total" is padded to 71 so the quantity follows. A quantity of 3 formats as "3.00",
            ' padded to 5, and ends at character 76.
            StrData = "Total".PadRight(71)


            ' The quantity total comes from the header's NetQuantity, not from the rows. The
            ' amount total is summed again from the detail XML through the tables ReadXml infers
            ' from it, and rows with an empty GrossAmount are skipped. An empty detail list infers
            ' no table, and the total is 0.
            Dim TotalQty As Double = CDbl(TOHeaderNode.Attributes("NetQuantity").Value)
            ' CDbl throws if NetQuantity is empty or not numeric, so the print fails at stage 11.
            ' A total wider than five characters shifts the amount column right.
            StrData = StrData & Format(TotalQty, "###0.00").PadLeft(5)
            Dim DetailDataSet As New DataSet("ProductDetail")
            DetailDataSet.ReadXml(New System.IO.StringReader(TODoc))
            Dim nettotal As Double = 0
            Dim counter As Integer
            If DetailDataSet.Tables.Count > 0 Then
                For counter = 0 To DetailDataSet.Tables(0).Rows.Count - 1
                    If DetailDataSet.Tables(0).Rows(counter).Item("GrossAmount").ToString <> "" Then
                        ' The addition is late-bound, so each GrossAmount value is converted to a
                        ' number here. A non-numeric value throws.
                        nettotal = nettotal + DetailDataSet.Tables(0).Rows(counter).Item("GrossAmount")
                    End If
                Next
            End If
            ' The amount is padded to 18 after the quantity. With a 5-character quantity it ends
            ' at character 94, inside the 95-column page.
            StrData = StrData & Format(nettotal, "##,##0.00").PadLeft(18)
            sw.WriteLine(ChrW(27) & "E" & Chr(1) & StrData & ChrW(27) & "F")
            sw.WriteLine(DashLine)

            StrData = "ACKNOWLEDGEMENT"

            sw.WriteLine(ChrW(27) & "E" & Chr(1) & StrData & ChrW(27) & "F")
            ' The acknowledgement block repeats only the receiving store's details, one per line,
            ' without the two-column layout.
            If ToStoreXmlNode.Attributes("StoreName").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("StoreName").Value <> "" Then
                If ToStoreXmlNode.Attributes("StoreAbbrevation").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("StoreAbbrevation").Value <> "" Then
                    Dim heading As New StringBuilder
                    heading.Append(ToStoreXmlNode.Attributes("StoreName").Value & " (" & ToStoreXmlNode.Attributes("StoreAbbrevation").Value & ")")
                    sw.WriteLine(heading)
                Else
                    Dim heading As New StringBuilder

                    heading.Append(ToStoreXmlNode.Attributes("StoreName").Value)
                    sw.WriteLine(heading)
                End If
            End If

            If ToStoreXmlNode.Attributes("Address1").Value <> "" AndAlso ToStoreXmlNode.Attributes("Address1").Value IsNot Nothing Then
                Dim heading As New StringBuilder
                ' When a client name exists, it is placed at column 58 on the receiving store's
                ' Address1 row.
                If ClientName <> "" Then
                    heading.Append(((ToStoreXmlNode.Attributes("Address1").Value & ",").PadRight(58) & ClientName))
                    sw.WriteLine(heading)
                Else
                    heading.Append(ToStoreXmlNode.Attributes("Address1").Value & ",")
                    sw.WriteLine(heading)
                End If
            Else
                ' With no receiving Address1, the client name still gets its own row at column 58.
                ' heading2 is used only here.
                If ClientName <> "" Then
                    heading2.Append("".PadRight(58) & ClientName)
                    sw.WriteLine(heading2)
                End If
            End If

            If ToStoreXmlNode.Attributes("Address2").Value <> "" AndAlso ToStoreXmlNode.Attributes("Address2").Value IsNot Nothing Then
                Dim heading As New StringBuilder
                heading.Append(ToStoreXmlNode.Attributes("Address2").Value & ",")

                sw.WriteLine(heading)
            End If
            If ToStoreXmlNode.Attributes("Address3").Value <> "" AndAlso ToStoreXmlNode.Attributes("Address3").Value IsNot Nothing Then
                Dim heading As New StringBuilder
                heading.Append(ToStoreXmlNode.Attributes("Address3").Value)
                sw.WriteLine(heading)
            End If

            ' The "Created By" label and user name are appended to the TIN row. Here "TIN Number :
            ' " is 13 characters, the value is padded to 20 and the label to 41, so the user name
            ' starts after 74 characters. A value longer than 20 pushes it right.
            If ToStoreXmlNode.Attributes("TINNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("TINNumber").Value <> "" AndAlso ToStoreXmlNode.Attributes("CSTNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("CSTNumber").Value <> "" Then
                Dim heading As New StringBuilder
                heading.Append("TIN Number : " & ToStoreXmlNode.Attributes("TINNumber").Value.PadRight(20) & "Created By    : ".PadLeft(41) & TOHeaderNode.Attributes("UserName").Value)
                sw.WriteLine(heading)
                heading = New StringBuilder
                heading.Append("CST : " & ToStoreXmlNode.Attributes("CSTNumber").Value)
                sw.WriteLine(heading)
            Else
                ' CST-only variant. An 8-character prefix plus 20 plus 40 puts the user name after
                ' 68 characters.
                If ToStoreXmlNode.Attributes("CSTNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("CSTNumber").Value <> "" Then
                    Dim heading As New StringBuilder
                    heading.Append("  CST : " & ToStoreXmlNode.Attributes("CSTNumber").Value.PadRight(20) & "Created By    : ".PadLeft(40) & TOHeaderNode.Attributes("UserName").Value)
                    sw.WriteLine(heading)
                Else
                    ' TIN-only variant, with the name after 73 characters. When the receiving
                    ' store has neither number, no "Created By" row is written at all.
                    If ToStoreXmlNode.Attributes("TINNumber").Value IsNot Nothing AndAlso ToStoreXmlNode.Attributes("TINNumber").Value <> "" Then
                        Dim heading As New StringBuilder
                        heading.Append("TIN Number : " & ToStoreXmlNode.Attributes("TINNumber").Value.PadRight(20) & "Created By    : ".PadLeft(40) & TOHeaderNode.Attributes("UserName").Value)
                        sw.WriteLine(heading)

                    End If
                End If
            End If

            sw.WriteLine("")
            ' PadLeft(73) right-aligns each signature label so its colon ends at character 73,
            ' which also lines up the date appended to the last one.
            sw.WriteLine("Checked By    :".PadLeft(73))
            sw.WriteLine("")
            StrData = "TAX BREAKUP:"
            sw.Write(ChrW(27) & "E" & Chr(1) & StrData & ChrW(27) & "F" & vbNewLine)

            StrData = ""
            ' A zero VAT total leaves an empty line here. Otherwise the rows' rates are listed
            ' once each, joined by "/".
            If CDbl(TOHeaderNode.Attributes("TotVat").Value) <> 0 Then
                ' Rates are compared as text, so "5" and "5.00" count as two rates. Rows at 5, 12
                ' and 5 give "5/12" followed by the spacing, the colon and the header's TotVat
                ' text. CDbl above throws if TotVat is empty.
                StrData = String.Join("/", TODetailNodes.Cast(Of XmlNode).Select(Function(n) n.Attributes("TaxPercentage").Value).Distinct) & "           : " & TOHeaderNode.Attributes("TotVat").Value
            End If
            sw.WriteLine(StrData)
            sw.WriteLine("")
            sw.WriteLine("Goods received in good condition")
            ' The header must carry a Remarks attribute, even an empty one. An empty value skips
            ' the row.
            If TOHeaderNode.Attributes("Remarks").Value <> "" Then
                sw.WriteLine("Remarks :" & TOHeaderNode.Attributes("Remarks").Value)
            End If
            sw.WriteLine("")
            ' MapPath needs HttpContext.Current, so outside a web request this throws and the
            ' print fails at stage 11. Each file is optional, and its path is kept only if it
            ' exists.
            If System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath("/shopaid/transferoutpages/transferouts/Terms.txt")) Then
                TermFileName = System.Web.HttpContext.Current.Server.MapPath("/shopaid/transferoutpages/transferouts/Terms.txt")
            End If
            If System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath("/shopaid/transferoutpages/transferouts/Address.txt")) Then
                HOAddress = System.Web.HttpContext.Current.Server.MapPath("/shopaid/transferoutpages/transferouts/Address.txt")
            End If
            If TermFileName <> "" Then
                Dim termLines() As String
                Using termReader As New IO.StreamReader(TermFileName)
                    ' Line feeds become spaces before the split at the carriage return. A
                    ' CRLF-ended file therefore yields lines that start with that space, for
                    ' example "a" CR LF "b" becomes "a" and " b".
                    termLines = termReader.ReadToEnd.Replace(ChrW(10), " ").Split(ControlChars.CrLf)
                End Using

                For Each line As String In termLines
                    If line.Length > pagewidth Then
                        ' Lines longer than the page are cut into 95-character pieces with the
                        ' 1-based Mid. A 200-character line gives pieces starting at 1, 96 and
                        ' 191, of 95, 95 and 10 characters. These pieces keep any leading space.
                        For chunkStart As Integer = 1 To line.Length Step pagewidth
                            sw.WriteLine(Mid(line, chunkStart, pagewidth))
                        Next
                    Else
                        If line.Length > 0 Then
                            ' Strips the single leading space left by the line-feed replacement.
                            ' IIf evaluates both branches, which is fine here because the length
                            ' is at least 1.
                            sw.WriteLine(IIf(line.Substring(0, 1) = " ", line.Substring(1, line.Length - 1), line))
                        End If
                    End If
                Next
            End If

            ' The store's footer option text is written between the terms and the address, whether
            ' or not either file exists.
            sw.WriteLine(GetOptionValue4ParamKey("TOutFooterMsg", Print_StoreCode, con, Nothing))

            If HOAddress <> "" Then
                Dim addressLines() As String
                Using addressReader As New IO.StreamReader(HOAddress)
                    ' Read and wrapped exactly like the terms file: line feeds become spaces, long
                    ' lines are cut into 95-character pieces and one leading space is stripped.
                    addressLines = addressReader.ReadToEnd.Replace(ChrW(10), " ").Split(ControlChars.CrLf)
                End Using

                For Each line As String In addressLines
                    If line.Length > pagewidth Then
                        For chunkStart As Integer = 1 To line.Length Step pagewidth
                            sw.WriteLine(Mid(line, chunkStart, pagewidth))
                        Next
                    Else
                        If line.Length > 0 Then
                            sw.WriteLine(IIf(line.Substring(0, 1) = " ", line.Substring(1, line.Length - 1), line))
                        End If
                    End If
                Next
            Else

            End If


            sw.WriteLine("Received By   :".PadLeft(73))
            sw.WriteLine("Signature     :".PadLeft(73))
            ' The closing date is the header's TransferOutDate text, written after the
            ' right-aligned label.
            sw.WriteLine("Date          :".PadLeft(73) & TOHeaderNode.Attributes("TransferOutDate").Value)
        Catch x As Exception
            ' Stage holds the last step reached, so the message shows which section failed. This
            ' message replaces the "1" the caller checks for success.
            Result = x.Message & " - Error In BellalorTO DotMatrix Print : " & Stage
        Finally
            ' Closing the writer first flushes its buffered text into the file before the stream
            ' and connection are closed.
            If sw IsNot Nothing Then sw.Close()
            If confile IsNot Nothing Then confile.Close()
            If con IsNot Nothing Then con.Close()
        End Try
        ' Either "1" or the error text, returned as Object to satisfy the interface.
        Return Result
    End Function
End Class
