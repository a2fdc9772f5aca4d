' Builds a filled bill report for one sales transaction and returns it through the bill-print
' interface. The caller first sets the store code, transaction date, series and number (and
' optionally Mode) through the properties, then calls CreatePrint, which reads those backing
' fields. CreatePrint opens a connection and pulls the bill header, header totals and line details
' as XML. It loads store and customer details from two stored procedures and writes everything
' into the report's labels and totals. It then pivots the product lines into a table with a
' quantity row and an amount row for each product and style, spreading sizes over six columns,
' pads the table and binds it to the report cells. The connection and the report are fields that
' every call replaces, and the connection is closed before CreatePrint returns or throws.
Option Strict Off
Imports System
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Text
Imports System.Drawing
Imports Fennoren.Web.Help.Helper
Imports System.Xml
Imports Fennoren.Web.Util4WSPrint
Imports System.Collections

Imports WsHelper = Fennoren.Web.Util4WSPrint.WSPrintHelper
Imports Fennoren.Shopaid.Data4Sql

''' <summary>
''' Holds the bill keys as plain fields; no property setter validates anything, so a wrong key only
''' shows up when CreatePrint queries the database with it.
''' </summary>
Public Class PelroNo
    Implements Fennoren.Shopaid.Interfaces.IBillPrint

    ''' <summary>
    ''' Backing fields for the interface properties. CreatePrint reads the store code, date, series
    ''' and number straight from these fields, so they must be set before it is called.
    ''' </summary>
    Dim Print_StoreCode As Integer
    Dim Print_TerminalNumber As Integer
    Dim Print_TransactionDate As DateTime
    Dim Print_TransactionNumber As Integer
    Dim Print_TransactionSeries As String
    Dim Print_Type As String
    Dim Print_FilePath As String
    Dim Print_Mode As String

    ''' <summary>
    ''' Opened at the start of CreatePrint, shared by every helper and option lookup there, and
    ''' closed in its Finally block; each call assigns a new connection.
    ''' </summary>
    Dim Con As Common.DbConnection
    ''' <summary>
    ''' A new report object is created in each CreatePrint call, filled there and returned as the
    ''' Object result.
    ''' </summary>
    Dim RWSBillPrint As RWSBillPrint4MirevioGALVONEX
    ''' <summary>
    ''' The store code keys the price-precision option, the three bill queries, the store-details
    ''' procedure and the watermark options.
    ''' </summary>
    Property StoreCode() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.StoreCode
        Get
            StoreCode = Print_StoreCode
        End Get
        Set(ByVal Value As Integer)
            Print_StoreCode = Value
        End Set
    End Property

    Property TerminalNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.TerminalNumber
        Get
            TerminalNumber = Print_TerminalNumber
        End Get
        Set(ByVal Value As Integer)
            Print_TerminalNumber = Value
        End Set
    End Property

    Property TransactionDate() As DateTime Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionDate
        Get
            TransactionDate = Print_TransactionDate
        End Get
        Set(ByVal Value As DateTime)
            Print_TransactionDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Joined with TransactionSeries as series/number for the printed bill number; series A and
    ''' number 12 give A/12.
    ''' </summary>
    Property TransactionNumber() As Integer Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionNumber
        Get
            TransactionNumber = Print_TransactionNumber
        End Get
        Set(ByVal Value As Integer)
            Print_TransactionNumber = Value
        End Set
    End Property

    Property TransactionSeries() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.TransactionSeries
        Get
            TransactionSeries = Print_TransactionSeries
        End Get
        Set(ByVal Value As String)
            Print_TransactionSeries = Value
        End Set
    End Property

    Property [Type]() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.[Type]
        Get
            [Type] = Print_Type
        End Get
        Set(ByVal Value As String)
            Print_Type = Value
        End Set
    End Property

    Property FilePath() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.FilePath
        Get
            FilePath = Print_FilePath
        End Get
        Set(ByVal Value As String)
            Print_FilePath = Value
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, CreatePrint copies Mode into the bill-type cell; an empty Mode leaves that
    ''' cell with the report's own text.
    ''' </summary>
    Property Mode() As String Implements Fennoren.Shopaid.Interfaces.IBillPrint.Mode
        Get
            Mode = Print_Mode
        End Get
        Set(ByVal Value As String)
            Print_Mode = Value
        End Set
    End Property

    ''' <summary>
    ''' This method builds and fills RWSBillPrint from the bill XML and the store and customer
    ''' details, then returns it. Any exception is caught, its message is kept in ErrorMessage,
    ''' and the function then throws an ApplicationException with that message to the caller.
    ''' </summary>
    Public Function CreatePrint() As Object Implements Fennoren.Shopaid.Interfaces.IBillPrint.CreatePrint
        ' Serial number given to the next new product group; only the quantity row of a group
        ' receives it.
        Dim intCount As Integer
        Dim TotalCenVAT As Double
        Dim SizeDesc As String

        Dim DetailsXml As String

        Dim HeaderXml As String

        Dim TotalAccessableValue As Double

        Dim strPricePrecision As String
        ' Format string from the precision helper, passed to Format for every money figure
        ' computed below, so all totals share one number of decimals.
        Dim PricePrecision As String

        ' Halves of a cell value written as left/right, where one size column carries two sizes
        ' separated by a slash.
        Dim QtyParts() As String
        Dim AmtParts() As String

        Dim sr As StringReader
        Dim srDetails As StringReader
        Dim tDs As DataSet
        Dim ds As DataSet
        Dim PrintStage As String = "1"
        Dim StoreCityName As String
        Dim XmlSource As XmlNode
        Dim StoreDetails As String
        Dim StoreDetailsDoc As XmlDocument
        Dim StoreDetailsNode As XmlNode
        Dim NewAddress As New StringBuilder
        Dim CustXmlSource As XmlNode
        Dim CustStoreDetails As String
        Dim CustStoreDetailsDoc As XmlDocument
        Dim CustStoreDetailsNode As XmlNode
        Dim CustNewAddress As New System.Text.StringBuilder
        Dim HeaderTotalXml As String
        Dim ErrorMessage As String = "1"
        ' GrandTot is the first subtotal (MRP less discount), SubTotal3 copies it, and TNVAT is
        ' the tax added to it. All start at 0, so a missing attribute simply drops out of the sum.
        Dim GrandTot As Double = 0
        Dim SubTotal3 As Double = 0
        Dim TNVAT As Double = 0

        ' Every failure inside is rethrown as an ApplicationException, and the Finally closes the
        ' connection either way.
        Try
            Con = Fennoren.Web.Help.Helper.GetConnection()
            ' Opened only if it is not already open; every query below shares this one connection.
            If Con.State <> ConnectionState.Open Then Con.Open()

            ' added for implementing precision feature - start
            strPricePrecision = GetOptionValue4ParamKey("PricePrecision", Print_StoreCode, Con, Nothing)


            ' Turns the store's raw option value into the format string used for every money
            ' figure below.
            PricePrecision = GetPrecision4FormatFnc(strPricePrecision)

            RWSBillPrint = New RWSBillPrint4MirevioGALVONEX

            ' Each query gets a fresh table with the same four bill keys (date, series, number,
            ' store). Only the two header calls add a Mode entry, and the details call has none.
            Dim ParamTable As Hashtable
            ParamTable = New Hashtable
            ParamTable.Add("BillDate", Print_TransactionDate)
            ParamTable.Add("BSeries", Print_TransactionSeries)
            ParamTable.Add("BNumber", Print_TransactionNumber)
            ParamTable.Add("SCode", Print_StoreCode)
            ParamTable.Add("Mode", "Header")
            ' Besides feeding the Header table, this XML must contain a BillInfo element, which is
            ' checked further down.
            HeaderXml = WsHelper.GetWSHeader4PrintNew(Con, ParamTable, "Header")
            PrintStage = "2"

            ParamTable = New Hashtable
            ParamTable.Add("BillDate", Print_TransactionDate)
            ParamTable.Add("BSeries", Print_TransactionSeries)
            ParamTable.Add("BNumber", Print_TransactionNumber)
            ParamTable.Add("SCode", Print_StoreCode)
            ParamTable.Add("Mode", "HeaderTotal")
            ' Parsed later for the BillHeaderTotal node, whose attributes supply the customer code
            ' and every total printed on the bill.
            HeaderTotalXml = WsHelper.GetWSHeader4PrintNew(Con, ParamTable, "BillHeaderTotal")
            PrintStage = "2.1"

            ParamTable = New Hashtable
            ParamTable.Add("BillDate", Print_TransactionDate)
            ParamTable.Add("BSeries", Print_TransactionSeries)
            ParamTable.Add("BNumber", Print_TransactionNumber)
            ParamTable.Add("SCode", Print_StoreCode)
            ' One element per sold line, read in the product loop for SizeDesc, Quantity, Amount,
            ' AlternateProductCodes, GarmentTypeDesc, ChapterNumber and ProductName.
            DetailsXml = WsHelper.GetWSalesDetail4Print(Con, ParamTable)

            PrintStage = "3"
            sr = New StringReader(HeaderXml)
            tDs = New DataSet
            ' ReadXml infers the tables from the XML, and the first inferred table is renamed and
            ' used; if no table is inferred, Tables(0) throws.
            tDs.ReadXml(sr)
            tDs.Tables(0).TableName = "Header"

            srDetails = New StringReader(DetailsXml)
            ds = New DataSet
            ' Same for the details: the first inferred table becomes Products and drives the pivot
            ' loop.
            ds.ReadXml(srDetails)
            ds.Tables(0).TableName = "Products"
            PrintStage = "4"

            Dim xmld As XmlDocument
            ' The header text must contain <BillInfo>. Otherwise xmld stays Nothing, the next line
            ' throws, and the Catch passes the error on to the caller.
            If HeaderXml.Contains("<BillInfo>") Then
                xmld = New XmlDocument
                xmld.LoadXml(HeaderXml)
            End If
            XmlSource = xmld.DocumentElement.SelectSingleNode("//BillInfo/BillHeader")

            Dim xmldCust As XmlDocument
            ' The header-total text has the same requirement: it must contain <BillInfo>, or the
            ' print fails.
            If HeaderTotalXml.Contains("<BillInfo>") Then
                xmldCust = New XmlDocument
                xmldCust.LoadXml(HeaderTotalXml)
            End If
            ' Every later label, total and the customer lookup read this one node, so from here on
            ' the header-total XML drives the printout.
            CustXmlSource = xmldCust.DocumentElement.SelectSingleNode("//BillInfo/BillHeaderTotal")

            PrintStage = "5"
            ' The procedure's text result must contain a StoreDetails element. Any other text is
            ' treated as an error message and thrown with the procedure name appended.
            StoreDetails = GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", Print_StoreCode)
            If StoreDetails.Contains("<StoreDetails>") Then
                StoreDetailsDoc = New XmlDocument
                StoreDetailsDoc.LoadXml(StoreDetails)
            Else
                Throw New ApplicationException(StoreDetails + "-ssp_GetStoreDetails4PrintOut")
            End If

            StoreDetailsNode = StoreDetailsDoc.SelectSingleNode("//StoreDetails/Store")
            ' The attribute indexer gives Nothing for a missing name, so each attribute read below
            ' must exist on the Store node, or the .Value access throws and the print fails.
            StoreCityName = StoreDetailsNode.Attributes("CityName").Value
            ' When the brand name equals Address1, only the brand name is shown, so the same text
            ' is not printed twice. Otherwise the brand name goes to its own label and Address1
            ' opens the address block.
            If Not StoreDetailsNode.Attributes("StoreBrandName").Value Is Nothing AndAlso Not StoreDetailsNode.Attributes("Address1").Value Is Nothing Then
                If StoreDetailsNode.Attributes("StoreBrandName").Value = StoreDetailsNode.Attributes("Address1").Value Then
                    If StoreDetailsNode.Attributes("StoreBrandName").Value <> "" Then

                        RWSBillPrint.storebrandname.Text = StoreDetailsNode.Attributes("StoreBrandName").Value

                    End If
                Else
                    If StoreDetailsNode.Attributes("StoreBrandName").Value <> "" Then

                        RWSBillPrint.storebrandname.Text = StoreDetailsNode.Attributes("StoreBrandName").Value

                    End If
                    If StoreDetailsNode.Attributes("Address1").Value <> "" Then

                        NewAddress.Append(StoreDetailsNode.Attributes("Address1").Value)
                        NewAddress.Append(vbCr + vbLf)

                    End If
                End If
            End If


            ' Each non-empty address line ends with CR LF, so the label shows one line per part.
            If Not StoreDetailsNode.Attributes("Address2").Value Is Nothing Then
                If StoreDetailsNode.Attributes("Address2").Value <> "" Then

                    NewAddress.Append(StoreDetailsNode.Attributes("Address2").Value)
                    NewAddress.Append(vbCr + vbLf)

                End If
            End If
            If Not StoreDetailsNode.Attributes("Address3").Value Is Nothing Then
                If StoreDetailsNode.Attributes("Address3").Value <> "" Then
                    ' A non-empty pincode is joined to Address3 with a dash, so X and 6 give X -
                    ' 6; without a pincode Address3 stands alone.
                    If Not StoreDetailsNode.Attributes("Pincode").Value Is Nothing AndAlso StoreDetailsNode.Attributes("Pincode").Value <> "" Then
                        NewAddress.Append(StoreDetailsNode.Attributes("Address3").Value + " - " + StoreDetailsNode.Attributes("Pincode").Value)
                        NewAddress.Append(vbCr + vbLf)
                    Else
                        NewAddress.Append(StoreDetailsNode.Attributes("Address3").Value)
                        NewAddress.Append(vbCr + vbLf)
                    End If

                End If
            End If

            ' Landline, mobile and fax share one line: with all three set it reads Ph.no : L
            ' Mobile : M Fax : F and ends with CR LF.
            If Not StoreDetailsNode.Attributes("LandLine").Value Is Nothing Then
                If StoreDetailsNode.Attributes("LandLine").Value <> "" Then
                    NewAddress.Append("Ph.no : " + StoreDetailsNode.Attributes("LandLine").Value)
                End If
            End If
            If Not StoreDetailsNode.Attributes("Mobile").Value Is Nothing Then
                If StoreDetailsNode.Attributes("Mobile").Value <> "" Then
                    NewAddress.Append(" Mobile : " + StoreDetailsNode.Attributes("Mobile").Value)
                End If
            End If
            If Not StoreDetailsNode.Attributes("Fax").Value Is Nothing AndAlso StoreDetailsNode.Attributes("Fax").Value <> "" Then
                NewAddress.Append(" Fax : " + StoreDetailsNode.Attributes("Fax").Value + vbCr + vbLf)
            Else
                ' Without a fax the line still ends with CR LF, but only when both landline and
                ' mobile are non-empty; with just one of them Email follows on the same line.
                If Not StoreDetailsNode.Attributes("LandLine").Value Is Nothing Then
                    If StoreDetailsNode.Attributes("LandLine").Value <> "" Then
                        If Not StoreDetailsNode.Attributes("Mobile").Value Is Nothing Then
                            If StoreDetailsNode.Attributes("Mobile").Value <> "" Then

                                NewAddress.Append(vbCr + vbLf)

                            End If
                        End If
                    End If
                End If
            End If
            If Not StoreDetailsNode.Attributes("Email").Value Is Nothing Then
                If StoreDetailsNode.Attributes("Email").Value <> "" Then
                    NewAddress.Append("Email : " + StoreDetailsNode.Attributes("Email").Value)
                End If

            End If

            ' The label is set here and again after the tax numbers are appended, and the second
            ' assignment carries the full text.
            RWSBillPrint.lblCurrentCustDetails1.Text = NewAddress.ToString

            ' A TIN starts a new line only when an Email was written before it. When a CST
            ' follows, the TIN ends with a comma, giving for example TIN No-T,CST-C.
            If Not StoreDetailsNode.Attributes("TINNumber").Value Is Nothing Then
                If StoreDetailsNode.Attributes("TINNumber").Value <> "" Then
                    If StoreDetailsNode.Attributes("CSTNumber").Value <> "" Then
                        If Not StoreDetailsNode.Attributes("Email").Value Is Nothing Then
                            If StoreDetailsNode.Attributes("Email").Value <> "" Then
                                NewAddress.Append(vbCr + vbLf)
                            End If
                        End If
                        NewAddress.Append("TIN No-" + StoreDetailsNode.Attributes("TINNumber").Value + ",")
                    Else
                        If Not StoreDetailsNode.Attributes("Email").Value Is Nothing Then
                            If StoreDetailsNode.Attributes("Email").Value <> "" Then
                                NewAddress.Append(vbCr + vbLf)
                            End If
                        End If
                        NewAddress.Append("TIN No-" + StoreDetailsNode.Attributes("TINNumber").Value)
                    End If
                End If
            End If
            ' CST is appended whether or not a TIN was printed; with no TIN it follows the
            ' previous text directly.
            If Not StoreDetailsNode.Attributes("CSTNumber").Value Is Nothing Then
                If StoreDetailsNode.Attributes("CSTNumber").Value <> "" Then
                    NewAddress.Append("CST-" + StoreDetailsNode.Attributes("CSTNumber").Value)

                End If
            End If
            RWSBillPrint.lblCurrentCustDetails1.Text = NewAddress.ToString

            PrintStage = "CustomerStoreDetail"
            ' The customer code comes from the header-total node. As with the store, a result
            ' without a CustomerDetails element is thrown as an error carrying the procedure name.
            CustStoreDetails = GetResult4StoredProcedure("ssp_GetCustomerDetails4PrintOut", CustXmlSource.Attributes("CustomerCode").Value)
            If CustStoreDetails.Contains("<CustomerDetails>") Then

                CustStoreDetailsDoc = New XmlDocument
                CustStoreDetailsDoc.LoadXml(CustStoreDetails)
            Else
                Throw New ApplicationException(CustStoreDetails + "-ssp_GetCustomerDetails4PrintOut")
            End If
            CustStoreDetailsNode = CustStoreDetailsDoc.SelectSingleNode("//CustomerDetails/Customer")

            If Not CustStoreDetailsNode.Attributes("CustomerName").Value Is Nothing AndAlso Not CustStoreDetailsNode.Attributes("CAAddress1").Value Is Nothing Then
                ' Same rule as the store block: a customer name equal to CAAddress1 prints only
                ' once, with the M/s. prefix.
                If CustStoreDetailsNode.Attributes("CustomerName").Value = CustStoreDetailsNode.Attributes("CAAddress1").Value Then
                    If CustStoreDetailsNode.Attributes("CustomerName").Value <> "" Then

                        CustNewAddress.Append("M/s. " + CustStoreDetailsNode.Attributes("CustomerName").Value + vbCr + vbLf)

                    End If
                Else
                    If CustStoreDetailsNode.Attributes("CustomerName").Value <> "" Then

                        CustNewAddress.Append("M/s. " + CustStoreDetailsNode.Attributes("CustomerName").Value + vbCr + vbLf)

                    End If

                    If CustStoreDetailsNode.Attributes("CAAddress1").Value <> "" Then

                        CustNewAddress.Append(CustStoreDetailsNode.Attributes("CAAddress1").Value + vbCr + vbLf)

                    End If
                End If
            End If


            ' Unlike the store lines, customer address lines end with a comma before the CR LF.
            If Not CustStoreDetailsNode.Attributes("CAAddress2").Value Is Nothing Then
                If CustStoreDetailsNode.Attributes("CAAddress2").Value <> "" Then
                    CustNewAddress.Append(CustStoreDetailsNode.Attributes("CAAddress2").Value + "," + vbCr + vbLf)
                End If
            End If
            If Not CustStoreDetailsNode.Attributes("CAAddress3").Value Is Nothing Then
                If CustStoreDetailsNode.Attributes("CAAddress3").Value <> "" Then
                    CustNewAddress.Append(CustStoreDetailsNode.Attributes("CAAddress3").Value + "," + vbCr + vbLf)
                End If

            End If

            ' The city is printed only together with a non-empty pincode, as City - Pin. on one
            ' line; a city without a pincode is left out.
            If Not CustStoreDetailsNode.Attributes("CAPinCode").Value Is Nothing Then
                If CustStoreDetailsNode.Attributes("CAPinCode").Value <> "" Then
                    CustNewAddress.Append(CustStoreDetailsNode.Attributes("CACityName").Value + " - " + CustStoreDetailsNode.Attributes("CAPinCode").Value + "." + vbCr + vbLf)
                End If
            End If
            If Not CustStoreDetailsNode.Attributes("CALandLine").Value Is Nothing Then
                If CustStoreDetailsNode.Attributes("CALandLine").Value <> "" Then
                    CustNewAddress.Append("Phone : " + CustStoreDetailsNode.Attributes("CALandLine").Value + vbCr + vbLf)
                End If
            End If
            If Not CustStoreDetailsNode.Attributes("CAMobile").Value Is Nothing Then
                If CustStoreDetailsNode.Attributes("CAMobile").Value <> "" Then
                    CustNewAddress.Append("Mobile : " + CustStoreDetailsNode.Attributes("CAMobile").Value + vbCr + vbLf)
                End If
            End If
            ' Each tax number gets its own line here, unlike the store block, which joins them.
            If Not CustStoreDetailsNode.Attributes("TINNumber").Value Is Nothing Then
                If CustStoreDetailsNode.Attributes("TINNumber").Value <> "" Then
                    CustNewAddress.Append("Tin : " + CustStoreDetailsNode.Attributes("TINNumber").Value + vbCr + vbLf)
                End If
            End If
            If Not CustStoreDetailsNode.Attributes("CSTNumber").Value Is Nothing Then
                If CustStoreDetailsNode.Attributes("CSTNumber").Value <> "" Then
                    CustNewAddress.Append("CST : " + CustStoreDetailsNode.Attributes("CSTNumber").Value + vbCr + vbLf)
                End If
            End If
            ' The assembled customer block goes into the supplier-address label.
            RWSBillPrint.lblSupplierAddress.Text = CustNewAddress.ToString

            PrintStage = "TransactionValidity"
            ' Option Strict Off lets the attribute text be compared with the number 1; on a match
            ' the report's text color turns red.
            If CustXmlSource.Attributes("TransactionValidity").Value = 1 Then
                RWSBillPrint.ForeColor = Color.Red
                ' A watermark is added only when option (1, 118) equals 1 and option (1, 119) is
                ' non-empty. Its text is upper-cased and drawn diagonally behind the content in
                ' red.
                If GetOptionValue(1, 118, Print_StoreCode, Con, Nothing) = 1 Then
                    Dim strWaterMark As Object
                    strWaterMark = GetOptionValue(1, 119, Print_StoreCode, Con, Nothing)
                    If strWaterMark <> "" Then
                        RWSBillPrint.Watermark.Text = strWaterMark.ToString.ToUpper()
                        RWSBillPrint.Watermark.TextDirection = DevExpress.XtraPrinting.Drawing.DirectionMode.ForwardDiagonal
                        RWSBillPrint.Watermark.ShowBehind = True
                        RWSBillPrint.Watermark.TextTransparency = 2
                        RWSBillPrint.Watermark.ForeColor = Color.Red
                    End If
                End If
            End If
            ' Reads the Mode property, which returns Print_Mode.
            If Not Mode = "" Then
                RWSBillPrint.CellBillType.Text = Mode
            End If
            PrintStage = "BillSeries"


            ' Series and number are joined with a slash here for the invoice-number cell, and
            ' again for lblBillNo further down.
            RWSBillPrint.CellInvoiceNumber.Text = Print_TransactionSeries & "/" & Print_TransactionNumber
            RWSBillPrint.CellInvoiceDate.Text = CustXmlSource.Attributes("BillDate").Value

            ' GetNamedItem returns Nothing for a missing attribute, so these optional fields are
            ' tested for presence before .Value is read; a value that is absent or empty leaves
            ' the report's own text.
            If Not CustXmlSource.Attributes.GetNamedItem("TransID") Is Nothing Then
                If CustXmlSource.Attributes("TransID").Value <> "" Then
                    ' A TransID of 2 captions the bill SALES RETURN; any other non-empty value
                    ' captions it INVOICE.
                    If CustXmlSource.Attributes("TransID").Value = "2" Then
                        RWSBillPrint.cellInvoiceCaption.Text = "SALES RETURN"
                    Else
                        RWSBillPrint.cellInvoiceCaption.Text = "INVOICE"
                    End If
                End If
            End If

            ' Transport, LR number and date, destination, document, bank and agent are each copied
            ' only when present and non-empty.
            If Not CustXmlSource.Attributes.GetNamedItem("Transport") Is Nothing Then
                If CustXmlSource.Attributes("Transport").Value <> "" Then
                    RWSBillPrint.CellTransport.Text = CustXmlSource.Attributes("Transport").Value
                End If
            End If
            If Not CustXmlSource.Attributes.GetNamedItem("LRNumber") Is Nothing Then
                If CustXmlSource.Attributes("LRNumber").Value <> "" Then
                    RWSBillPrint.CellLRNo.Text = CustXmlSource.Attributes("LRNumber").Value
                End If
            End If
            If Not CustXmlSource.Attributes.GetNamedItem("LRDate") Is Nothing Then
                If CustXmlSource.Attributes("LRDate").Value <> "" Then
                    RWSBillPrint.CellDate.Text = CustXmlSource.Attributes("LRDate").Value

                End If
            End If
            If Not CustXmlSource.Attributes.GetNamedItem("AreaName") Is Nothing Then
                If CustXmlSource.Attributes("AreaName").Value <> "" Then
                    RWSBillPrint.CellDestination.Text = CustXmlSource.Attributes("AreaName").Value
                End If
            End If
            If Not CustXmlSource.Attributes.GetNamedItem("DocBy") Is Nothing Then
                If CustXmlSource.Attributes("DocBy").Value <> "" Then
                    RWSBillPrint.CellDoc.Text = CustXmlSource.Attributes("DocBy").Value
                End If
            End If
            If Not CustXmlSource.Attributes.GetNamedItem("Bank") Is Nothing Then
                If CustXmlSource.Attributes("Bank").Value <> "" Then
                    RWSBillPrint.CellBankPlace.Text = CustXmlSource.Attributes("Bank").Value
                End If
            End If
            If Not CustXmlSource.Attributes.GetNamedItem("AgentName") Is Nothing Then
                If CustXmlSource.Attributes("AgentName").Value <> "" Then
                    RWSBillPrint.CellAgent.Text = CustXmlSource.Attributes("AgentName").Value
                End If

            End If
            RWSBillPrint.CellInvoiceDate.Text = CustXmlSource.Attributes("BillDate").Value
            RWSBillPrint.lblBillNo.Text = Print_TransactionSeries & "/" & Print_TransactionNumber

            ' TtlMRPValue and DiscountAmount are copied as text; the subtotal below parses them
            ' again.
            If Not CustXmlSource.Attributes.GetNamedItem("TtlMRPValue") Is Nothing Then
                If CustXmlSource.Attributes("TtlMRPValue").Value <> "" Then

                    RWSBillPrint.CellMRPValue.Text = CustXmlSource.Attributes("TtlMRPValue").Value

                End If
            End If

            If Not CustXmlSource.Attributes.GetNamedItem("DiscountPercentage") Is Nothing Then
                If CustXmlSource.Attributes("DiscountPercentage").Value <> "" Then

                    ' The discount label embeds the percentage text, so a value of 10 gives Less
                    ' Disc(10).
                    RWSBillPrint.lblDiscountAmt.Text = "Less Disc(" & CustXmlSource.Attributes("DiscountPercentage").Value & ")"

                End If
            End If

            If Not CustXmlSource.Attributes.GetNamedItem("DiscountAmount") Is Nothing Then
                If CustXmlSource.Attributes("DiscountAmount").Value <> "" Then
                    RWSBillPrint.CellDiscountAmt.Text = CustXmlSource.Attributes("DiscountAmount").Value

                End If
            End If

            ' With both values present and non-empty, the subtotal is MRP minus discount (1000 and
            ' 100 give 900); with only one usable value, that value alone is used. With neither,
            ' CellSubTotal1 keeps its report text and GrandTot stays 0.
            If (Not CustXmlSource.Attributes.GetNamedItem("TtlMRPValue") Is Nothing) And (Not CustXmlSource.Attributes.GetNamedItem("DiscountAmount") Is Nothing) Then
                ' Both attributes are known to exist here, so And can evaluate both sides without
                ' touching a missing attribute.
                If (CustXmlSource.Attributes.GetNamedItem("TtlMRPValue").Value <> "") And (CustXmlSource.Attributes("DiscountAmount").Value <> "") Then
                    RWSBillPrint.CellSubTotal1.Text = Format(CDbl(CustXmlSource.Attributes("TtlMRPValue").Value) - CDbl(CustXmlSource.Attributes("DiscountAmount").Value), PricePrecision)
                    ' Format returns text rounded to the price precision, which Option Strict Off
                    ' converts back to Double, so GrandTot holds the rounded subtotal.
                    GrandTot = Format(CDbl(CustXmlSource.Attributes("TtlMRPValue").Value) - CDbl(CustXmlSource.Attributes("DiscountAmount").Value), PricePrecision)
                ElseIf CustXmlSource.Attributes.GetNamedItem("TtlMRPValue").Value <> "" Then
                    RWSBillPrint.CellSubTotal1.Text = Format(CDbl(CustXmlSource.Attributes("TtlMRPValue").Value), PricePrecision)
                    GrandTot = Format(CDbl(CustXmlSource.Attributes("TtlMRPValue").Value), PricePrecision)
                ElseIf CustXmlSource.Attributes.GetNamedItem("DiscountAmount").Value <> "" Then
                    RWSBillPrint.CellSubTotal1.Text = Format(CDbl(CustXmlSource.Attributes("DiscountAmount").Value), PricePrecision)
                    GrandTot = Format(CDbl(CustXmlSource.Attributes("DiscountAmount").Value), PricePrecision)
                End If
            ElseIf Not CustXmlSource.Attributes.GetNamedItem("TtlMRPValue") Is Nothing Then
                If CustXmlSource.Attributes.GetNamedItem("TtlMRPValue").Value <> "" Then
                    RWSBillPrint.CellSubTotal1.Text = Format(CDbl(CustXmlSource.Attributes("TtlMRPValue").Value), PricePrecision)
                    GrandTot = Format(CDbl(CustXmlSource.Attributes("TtlMRPValue").Value), PricePrecision)
                End If
            ElseIf Not CustXmlSource.Attributes.GetNamedItem("DiscountAmount") Is Nothing Then
                If CustXmlSource.Attributes.GetNamedItem("DiscountAmount").Value <> "" Then
                    RWSBillPrint.CellSubTotal1.Text = Format(CDbl(CustXmlSource.Attributes("DiscountAmount").Value), PricePrecision)
                    GrandTot = Format(CDbl(CustXmlSource.Attributes("DiscountAmount").Value), PricePrecision)
                End If
            End If


            ' Sums AccessableValue and CenVAT over every header row. Each row must carry both
            ' columns with numeric values, because a missing column or DBNull throws.
            For Each HeaderRow In tDs.Tables(0).Rows
                TotalAccessableValue = TotalAccessableValue + HeaderRow.Item("AccessableValue")
            Next
            For Each HeaderRow In tDs.Tables(0).Rows
                TotalCenVAT = TotalCenVAT + HeaderRow.Item("CenVAT")
            Next

            If Not CustXmlSource.Attributes.GetNamedItem("TaxDescription") Is Nothing Then
                If CustXmlSource.Attributes("TaxDescription").Value <> "" Then
                    ' The tax label embeds TaxDescription, so 5% gives Add TNVAT/CST (5%).
                    RWSBillPrint.lblTNCSTAmt.Text = "Add TNVAT/CST (" & CustXmlSource.Attributes("TaxDescription").Value & ")"
                End If
            End If
            If Not CustXmlSource.Attributes.GetNamedItem("TtlTNGSTAmount") Is Nothing Then
                If CustXmlSource.Attributes("TtlTNGSTAmount").Value <> "" Then
                    RWSBillPrint.CellTNCSTAmt.Text = CustXmlSource.Attributes("TtlTNGSTAmount").Value
                    ' The tax is rounded to the price precision in the same way as GrandTot.
                    TNVAT = Format(CDbl(CustXmlSource.Attributes("TtlTNGSTAmount").Value), PricePrecision)

                End If
            End If
            SubTotal3 = GrandTot
            ' Subtotal plus tax: 900 and 45 give 945 in the precision format.
            RWSBillPrint.CellSubTotal3.Text = Format(SubTotal3 + TNVAT, PricePrecision)
            ' The round-off is the gap between the grand total and its nearest whole number, with
            ' the sign flipped: 1234.60 gives CInt 1235 and 0.40, and 1234.30 gives -0.30. CInt
            ' rounds halves to even, so 1234.50 gives 1234 and -0.50.
            RWSBillPrint.CellRoundOff.Text = Format((CDbl(CustXmlSource.Attributes("GrandTotal").Value) - CInt(CustXmlSource.Attributes("GrandTotal").Value)) * -1, PricePrecision)
            RWSBillPrint.cellTotalQty.Text = CustXmlSource.Attributes("TtlQuantity").Value
            ' The printed total and the amount in words both use the whole-number CInt value, so
            ' they match each other and differ from GrandTotal by the round-off.
            RWSBillPrint.cellTotalAmount.Text = Format(CInt(CustXmlSource.Attributes("GrandTotal").Value), PricePrecision)
            RWSBillPrint.lblAmtInWords.Text = Fennoren.Web.Help.Helper.AmountInWords(CInt(CustXmlSource.Attributes("GrandTotal").Value))

            If Not CustXmlSource.Attributes.GetNamedItem("Remarks") Is Nothing Then
                If CustXmlSource.Attributes("Remarks").Value <> "" Then
                    RWSBillPrint.XrAdditionalInfo.Text = CustXmlSource.Attributes("Remarks").Value
                End If
            End If

            ' The logo path embeds the client name with ampersands and spaces removed, so A & B
            ' becomes AB.
            RWSBillPrint.XrPictureBox2.ImageUrl = "/shopaid/logo/" & Setup.GetClientName(Con).Replace("&", "").Replace(" ", "") & "/GALVONEXLogo4WS.jpg"

            PrintStage = "Products"
            Dim datatbl As DataTable

            ' Pivot table with a quantity row and an amount row for each AlternateProductCodes and
            ' Style pair. The two rows are added together, so the amount row sits at the quantity
            ' row's index plus one.
            datatbl = New DataTable
            datatbl.Columns.Add(New DataColumn("SlNo", GetType(String)))
            datatbl.Columns.Add(New DataColumn("ChapterNumber", GetType(String)))
            datatbl.Columns.Add(New DataColumn("ProductName", GetType(String)))
            datatbl.Columns.Add(New DataColumn("AlternateProductCodes", GetType(String)))
            datatbl.Columns.Add(New DataColumn("Style", GetType(String)))
            ' Size columns are strings because one column can carry two sizes as left/right text,
            ' such as 5/0.
            datatbl.Columns.Add(New DataColumn("Size1", GetType(System.String)))
            datatbl.Columns.Add(New DataColumn("Size2", GetType(System.String)))
            datatbl.Columns.Add(New DataColumn("Size3", GetType(System.String)))
            datatbl.Columns.Add(New DataColumn("Size4", GetType(System.String)))
            datatbl.Columns.Add(New DataColumn("Size5", GetType(System.String)))
            datatbl.Columns.Add(New DataColumn("Size6", GetType(System.String)))

            ' TotalQuantity is set only on quantity rows and TotalAmount only on amount rows.
            datatbl.Columns.Add(New DataColumn("TotalQuantity", GetType(System.Decimal)))
            datatbl.Columns.Add(New DataColumn("TotalAmount", GetType(System.Decimal)))


            intCount = 1

            For Each productrow In ds.Tables(0).Rows
                SizeDesc = productrow.Item("SizeDesc")
                ' Amt is multiplied by Quantity for the amount total, so an Amount of 250 and a
                ' Quantity of 2 add 500.
                Dim Quantity As Double = productrow.Item("Quantity")
                Dim Amt As Double = productrow.Item("Amount")

                Dim QtyCell As String = ""
                Dim QtyRight As String = ""
                Dim AmtRight As String = ""
                Dim dr As DataRow
                Dim dr1 As DataRow

                Dim foundRows() As DataRow
                ' Finds the existing quantity row for this product code and style. Single quotes
                ' are doubled, so a value like A'B stays one literal in the filter. Amount rows
                ' leave both columns empty and never match.
                foundRows = datatbl.Select("AlternateProductCodes='" & Convert.ToString(productrow.Item("AlternateProductCodes")).Replace("'", "''") & "' AND Style='" & Convert.ToString(productrow.Item("GarmentTypeDesc")).Replace("'", "''") & "'")
                If foundRows.Length > 0 Then

                    ' RowIndx is the quantity row, and RowIndx + 1 is its paired amount row.
                    Dim RowIndx As Integer = datatbl.Rows.IndexOf(foundRows(0))
                    ' SizeDesc picks the column: 40, 30, 80, M and 110 go to Size2; 42, 32, 85 and
                    ' L to Size3; 44, 34, 90 and XL to Size4; 46, 36, 95 and XXL to Size5; 38 and
                    ' 100 to Size6; anything else to Size1.
                    If SizeDesc = "40" Or SizeDesc = "30" Or SizeDesc = "80" Or SizeDesc = "M" Or SizeDesc = "110" Then

                        ' An empty cell reads as 0 through IIf, and Option Strict Off turns that
                        ' into the text 0, so the split below yields at least one part.
                        QtyCell = IIf(Not datatbl.Rows(RowIndx).Item("Size2") Is DBNull.Value, datatbl.Rows(RowIndx).Item("Size2"), 0)

                        QtyParts = QtyCell.Split("/")
                        AmtRight = IIf(Not datatbl.Rows(RowIndx + 1).Item("Size2") Is DBNull.Value, datatbl.Rows(RowIndx + 1).Item("Size2"), 0)

                        AmtParts = AmtRight.Split("/")
                        ' A value with no slash has no right part, so the right side counts as 0.
                        If QtyParts.Count = 1 Then
                            QtyRight = 0
                        Else
                            QtyRight = QtyParts(1)
                        End If
                        If AmtParts.Count = 1 Then
                            AmtRight = 0
                        Else
                            AmtRight = AmtParts(1)
                        End If
                        ' For the left-part sizes (80 and 40) the quantity is added before the
                        ' slash and the right part is kept, so cell 2/1 plus quantity 3 gives 5/1.
                        ' The + binds before &, and Option Strict Off parses the left text as a
                        ' number.
                        If SizeDesc = "80" Or SizeDesc = "40" Then
                            If CDbl(QtyRight) = 0 Then
                                QtyRight = "/0"
                            Else
                                QtyRight = "/" & QtyRight

                            End If
                            datatbl.Rows(RowIndx).Item("Size2") = QtyParts(0) + Quantity & QtyRight
                            ' The amount cell takes the current Amt on the left and keeps its
                            ' right side, for example 250/300.
                            If CDbl(AmtRight) = 0 Then
                                AmtRight = "/0"
                            Else
                                AmtRight = "/" & AmtRight
                            End If
                            datatbl.Rows(RowIndx + 1).Item("Size2") = Amt & AmtRight
                        ElseIf SizeDesc = "110" Or SizeDesc = "30" Then
                            If QtyParts(0) = "" Then
                                QtyParts(0) = "0" & "/"
                            Else
                                QtyParts(0) = QtyParts(0) & "/"
                            End If
                            datatbl.Rows(RowIndx).Item("Size2") = QtyParts(0) & CDbl(QtyRight) + Quantity
                            If AmtParts(0) = "" Then
                                AmtParts(0) = "0" & "/"
                            Else
                                AmtParts(0) = AmtParts(0) & "/"
                            End If
                            ' The right side of the amount cell becomes the current Amt, and its
                            ' left side is kept.
                            datatbl.Rows(RowIndx + 1).Item("Size2") = AmtParts(0) & Amt
                        Else
                            ' Size M writes a plain number: the old cell's left part is summed
                            ' with the quantity, and its right part is not carried over.
                            datatbl.Rows(RowIndx).Item("Size2") = QtyParts(0) + Quantity
                            datatbl.Rows(RowIndx + 1).Item("Size2") = Amt
                        End If

                    ElseIf SizeDesc = "42" Or SizeDesc = "32" Or SizeDesc = "85" Or SizeDesc = "L" Then
                        ' Size3 follows the Size2 pattern, with 42 and 85 on the left and 32 and L
                        ' on the right; this group has no plain-number size.
                        QtyCell = IIf(Not datatbl.Rows(RowIndx).Item("Size3") Is DBNull.Value, datatbl.Rows(RowIndx).Item("Size3"), 0)
                        QtyParts = QtyCell.Split("/")
                        AmtRight = IIf(Not datatbl.Rows(RowIndx + 1).Item("Size3") Is DBNull.Value, datatbl.Rows(RowIndx + 1).Item("Size3"), 0)

                        AmtParts = AmtRight.Split("/")
                        If QtyParts.Count = 1 Then
                            QtyRight = 0
                        Else
                            QtyRight = QtyParts(1)
                        End If
                        If AmtParts.Count = 1 Then
                            AmtRight = 0
                        Else
                            AmtRight = AmtParts(1)
                        End If

                        If SizeDesc = "42" Or SizeDesc = "85" Then
                            If CDbl(QtyRight) = 0 Then
                                QtyRight = "/0"
                            Else
                                QtyRight = "/" & QtyRight
                            End If
                            datatbl.Rows(RowIndx).Item("Size3") = QtyParts(0) + Quantity & QtyRight
                            If CDbl(AmtRight) = 0 Then
                                AmtRight = "/0"
                            Else
                                AmtRight = "/" & AmtRight
                            End If
                            datatbl.Rows(RowIndx + 1).Item("Size3") = Amt & AmtRight

                        Else
                            If QtyParts(0) = "" Then
                                QtyParts(0) = "0" & "/"
                            Else
                                QtyParts(0) = QtyParts(0) & "/"
                            End If
                            datatbl.Rows(RowIndx).Item("Size3") = QtyParts(0) & CDbl(QtyRight) + Quantity
                            If AmtParts(0) = "" Then
                                AmtParts(0) = "0" & "/"
                            Else
                                AmtParts(0) = AmtParts(0) & "/"
                            End If
                            datatbl.Rows(RowIndx + 1).Item("Size3") = AmtParts(0) & Amt

                        End If

                    ElseIf SizeDesc = "44" Or SizeDesc = "34" Or SizeDesc = "90" Or SizeDesc = "XL" Then
                        ' Size4 takes 44 and 90 on the left and 34 and XL on the right.
                        QtyCell = IIf(Not datatbl.Rows(RowIndx).Item("Size4") Is DBNull.Value, datatbl.Rows(RowIndx).Item("Size4"), 0)

                        QtyParts = QtyCell.Split("/")
                        AmtRight = IIf(Not datatbl.Rows(RowIndx + 1).Item("Size4") Is DBNull.Value, datatbl.Rows(RowIndx + 1).Item("Size4"), 0)

                        AmtParts = AmtRight.Split("/")

                        If QtyParts.Count = 1 Then
                            QtyRight = 0
                        Else
                            QtyRight = QtyParts(1)
                        End If
                        If AmtParts.Count = 1 Then
                            AmtRight = 0
                        Else
                            AmtRight = AmtParts(1)
                        End If
                        If SizeDesc = "44" Or SizeDesc = "90" Then
                            If CDbl(QtyRight) = 0 Then
                                QtyRight = "/0"
                            Else
                                QtyRight = "/" & QtyRight

                            End If
                            datatbl.Rows(RowIndx).Item("Size4") = QtyParts(0) + Quantity & QtyRight
                            If CDbl(AmtRight) = 0 Then
                                AmtRight = "/0"
                            Else
                                AmtRight = "/" & AmtRight
                            End If
                            datatbl.Rows(RowIndx + 1).Item("Size4") = Amt & AmtRight
                        Else
                            If QtyParts(0) = "" Then
                                QtyParts(0) = "0" & "/"
                            Else
                                QtyParts(0) = QtyParts(0) & "/"
                            End If
                            datatbl.Rows(RowIndx).Item("Size4") = QtyParts(0) & CDbl(QtyRight) + Quantity
                            If AmtParts(0) = "" Then
                                AmtParts(0) = "0" & "/"
                            Else
                                AmtParts(0) = AmtParts(0) & "/"
                            End If
                            datatbl.Rows(RowIndx + 1).Item("Size4") = AmtParts(0) & Amt
                        End If

                    ElseIf SizeDesc = "46" Or SizeDesc = "36" Or SizeDesc = "95" Or SizeDesc = "XXL" Then
                        ' Size5 takes 46 and 95 on the left and 36 and XXL on the right.
                        QtyCell = IIf(Not datatbl.Rows(RowIndx).Item("Size5") Is DBNull.Value, datatbl.Rows(RowIndx).Item("Size5"), 0)

                        QtyParts = QtyCell.Split("/")
                        AmtRight = IIf(Not datatbl.Rows(RowIndx + 1).Item("Size5") Is DBNull.Value, datatbl.Rows(RowIndx + 1).Item("Size5"), 0)

                        AmtParts = AmtRight.Split("/")
                        If QtyParts.Count = 1 Then
                            QtyRight = 0
                        Else
                            QtyRight = QtyParts(1)
                        End If
                        If AmtParts.Count = 1 Then
                            AmtRight = 0
                        Else
                            AmtRight = AmtParts(1)
                        End If
                        If SizeDesc = "46" Or SizeDesc = "95" Then
                            If CDbl(QtyRight) = 0 Then
                                QtyRight = "/0"
                            Else
                                QtyRight = "/" & QtyRight

                            End If
                            datatbl.Rows(RowIndx).Item("Size5") = QtyParts(0) + Quantity & QtyRight
                            If CDbl(AmtRight) = 0 Then
                                AmtRight = "/0"
                            Else
                                AmtRight = "/" & AmtRight
                            End If
                            datatbl.Rows(RowIndx + 1).Item("Size5") = Amt & AmtRight
                        Else
                            If QtyParts(0) = "" Then
                                QtyParts(0) = "0" & "/"
                            Else
                                QtyParts(0) = QtyParts(0) & "/"
                            End If
                            datatbl.Rows(RowIndx).Item("Size5") = QtyParts(0) & CDbl(QtyRight) + Quantity
                            If AmtParts(0) = "" Then
                                AmtParts(0) = "0" & "/"
                            Else
                                AmtParts(0) = AmtParts(0) & "/"
                            End If
                            datatbl.Rows(RowIndx + 1).Item("Size5") = AmtParts(0) & Amt
                        End If

                    ElseIf SizeDesc = "38" Or SizeDesc = "100" Then
                        ' Size6 holds one size group, so quantities are summed as plain numbers
                        ' without a slash, and the amount cell takes the latest Amt.
                        datatbl.Rows(RowIndx).Item("Size6") = IIf(Not datatbl.Rows(RowIndx).Item("Size6") Is DBNull.Value, datatbl.Rows(RowIndx).Item("Size6"), 0) + Quantity
                        datatbl.Rows(RowIndx + 1).Item("Size6") = Amt
                    Else
                        ' Any unlisted size lands in Size1: 75 and 39 fill the left part, 105 and
                        ' 28 the right part, and every other code writes a plain number.
                        QtyCell = IIf(Not datatbl.Rows(RowIndx).Item("Size1") Is DBNull.Value, datatbl.Rows(RowIndx).Item("Size1"), 0)
                        QtyParts = QtyCell.Split("/")
                        AmtRight = IIf(Not datatbl.Rows(RowIndx + 1).Item("Size1") Is DBNull.Value, datatbl.Rows(RowIndx + 1).Item("Size1"), 0)
                        AmtParts = AmtRight.Split("/")

                        If QtyParts.Count = 1 Then
                            QtyRight = 0
                        Else
                            QtyRight = QtyParts(1)
                        End If
                        If AmtParts.Count = 1 Then
                            AmtRight = 0
                        Else
                            AmtRight = AmtParts(1)
                        End If
                        If SizeDesc = "75" Or SizeDesc = "39" Then
                            If CDbl(QtyRight) = 0 Then
                                QtyRight = "/0"
                            Else
                                QtyRight = "/" & QtyRight
                            End If
                            datatbl.Rows(RowIndx).Item("Size1") = QtyParts(0) + Quantity & QtyRight
                            If CDbl(AmtRight) = 0 Then
                                AmtRight = "/0"
                            Else
                                AmtRight = "/" & AmtRight
                            End If
                            datatbl.Rows(RowIndx + 1).Item("Size1") = Amt & AmtRight
                        ElseIf SizeDesc = "105" Or SizeDesc = "28" Then
                            If QtyParts(0) = "" Then
                                QtyParts(0) = "0" & "/"
                            Else
                                QtyParts(0) = QtyParts(0) & "/"
                            End If
                            datatbl.Rows(RowIndx).Item("Size1") = QtyParts(0) & CDbl(QtyRight) + Quantity
                            If AmtParts(0) = "" Then
                                AmtParts(0) = "0" & "/"
                            Else
                                AmtParts(0) = AmtParts(0) & "/"
                            End If
                            datatbl.Rows(RowIndx + 1).Item("Size1") = AmtParts(0) & Amt
                        Else
                            datatbl.Rows(RowIndx).Item("Size1") = QtyParts(0) + Quantity
                            datatbl.Rows(RowIndx + 1).Item("Size1") = Amt
                        End If

                    End If
                    ' The group totals grow with every matched line, whatever its size: quantity
                    ' on the quantity row and Amt times Quantity on the amount row, so 500 plus
                    ' 250 x 1 gives 750.
                    datatbl.Rows(RowIndx).Item("TotalQuantity") = datatbl.Rows(RowIndx).Item("TotalQuantity") + Quantity
                    datatbl.Rows(RowIndx + 1).Item("TotalAmount") = Format(datatbl.Rows(RowIndx + 1).Item("TotalAmount") + (Amt * Quantity), PricePrecision)


                Else
                    ' First line for this product and style, so a new pair is made: the quantity
                    ' row carries the identifying columns and serial number, and the amount row
                    ' carries only the size amounts and TotalAmount.
                    dr = datatbl.NewRow()
                    dr1 = datatbl.NewRow()
                    dr.Item("SlNo") = intCount.ToString()
                    dr.Item("ChapterNumber") = productrow("ChapterNumber")
                    dr.Item("ProductName") = productrow("ProductName")
                    dr.Item("AlternateProductCodes") = productrow("AlternateProductCodes")
                    dr.Item("Style") = productrow("GarmentTypeDesc")

                    If SizeDesc = "40" Or SizeDesc = "30" Or SizeDesc = "80" Or SizeDesc = "M" Or SizeDesc = "110" Then
                        If SizeDesc = "80" Or SizeDesc = "40" Then
                            ' A left-part size starts its cells as quantity/0 and amount/0, such
                            ' as 2/0 and 250/0, so later lines of the right-part size can add
                            ' after the slash.
                            dr.Item("Size2") = Quantity & "/0"
                            dr1.Item("Size2") = Amt & "/0"
                        ElseIf SizeDesc = "110" Or SizeDesc = "30" Then
                            ' A right-part size starts with 0 on the left, such as 0/2 and 0/250.
                            dr.Item("Size2") = "0" & "/" & Quantity
                            dr1.Item("Size2") = "0" & "/" & Amt
                        Else
                            dr.Item("Size2") = Quantity
                            dr1.Item("Size2") = Amt
                        End If

                    ElseIf SizeDesc = "42" Or SizeDesc = "32" Or SizeDesc = "85" Or SizeDesc = "L" Then
                        If SizeDesc = "42" Or SizeDesc = "85" Then
                            dr.Item("Size3") = Quantity & "/0"
                            dr1.Item("Size3") = Amt & "/0"
                        ElseIf SizeDesc = "32" Or SizeDesc = "L" Then
                            dr.Item("Size3") = "0" & "/" & Quantity
                            dr1.Item("Size3") = "0" & "/" & Amt
                        End If

                    ElseIf SizeDesc = "44" Or SizeDesc = "34" Or SizeDesc = "90" Or SizeDesc = "XL" Then
                        If SizeDesc = "44" Or SizeDesc = "90" Then
                            dr.Item("Size4") = Quantity & "/0"
                            dr1.Item("Size4") = Amt & "/0"
                        Else
                            dr.Item("Size4") = "0" & "/" & Quantity
                            dr1.Item("Size4") = "0" & "/" & Amt
                        End If

                    ElseIf SizeDesc = "46" Or SizeDesc = "36" Or SizeDesc = "95" Or SizeDesc = "XXL" Then
                        If SizeDesc = "46" Or SizeDesc = "95" Then
                            dr.Item("Size5") = Quantity & "/0"
                            dr1.Item("Size5") = Amt & "/0"
                        Else
                            dr.Item("Size5") = "0" & "/" & Quantity
                            dr1.Item("Size5") = "0" & "/" & Amt
                        End If

                    ElseIf SizeDesc = "38" Or SizeDesc = "100" Then
                        ' DataRow matches column names case-insensitively, so size6 and size1
                        ' reach Size6 and Size1.
                        dr.Item("size6") = Quantity
                        dr1.Item("Size6") = Amt

                    Else
                        If SizeDesc = "75" Or SizeDesc = "39" Then
                            dr.Item("size1") = Quantity & "/0"
                            dr1.Item("Size1") = Amt & "/0"
                        ElseIf SizeDesc = "105" Or SizeDesc = "28" Then
                            dr.Item("size1") = "0" & "/" & Quantity
                            dr1.Item("Size1") = "0" & "/" & Amt
                        Else
                            dr.Item("size1") = Quantity
                            dr1.Item("Size1") = Amt
                        End If

                    End If
                    ' Starting totals for the pair: the quantity, and Amt times Quantity formatted
                    ' to the price precision.
                    dr.Item("TotalQuantity") = Quantity
                    dr1.Item("TotalAmount") = Format(Amt * Quantity, PricePrecision)
                    ' Adding the quantity row before its amount row is what makes RowIndx + 1
                    ' point at the amount row on later matches.
                    datatbl.Rows.Add(dr)
                    datatbl.Rows.Add(dr1)

                    ' Serial numbers count product groups, not table rows, so the second group
                    ' gets 2 although its quantity row is at index 2.
                    intCount = intCount + 1
                End If
            Next

            ' Pads the table with blank rows up to 16: with 6 rows, i runs from 6 to 15 and adds
            ' 10, while a table of 16 or more rows gets none.
            For i = datatbl.Rows.Count To 15
                Dim dr1 As DataRow
                dr1 = datatbl.NewRow()
                datatbl.Rows.Add(dr1)
            Next
            ' Each report cell is bound to its column by name, so renaming a column above means
            ' changing the matching binding here.
            RWSBillPrint.DataSource = datatbl
            RWSBillPrint.cellSlNo.DataBindings.Add("Text", datatbl, "SlNo")
            RWSBillPrint.CellChaptorNo.DataBindings.Add("Text", datatbl, "ChapterNumber")
            RWSBillPrint.cellProductName.DataBindings.Add("Text", datatbl, "AlternateProductCodes")
            RWSBillPrint.cellStyle.DataBindings.Add("Text", datatbl, "Style")
            RWSBillPrint.cellAttr1.DataBindings.Add("Text", datatbl, "Size1")
            RWSBillPrint.cellAttr2.DataBindings.Add("Text", datatbl, "Size2")
            RWSBillPrint.cellAttr3.DataBindings.Add("Text", datatbl, "Size3")
            RWSBillPrint.cellAttr4.DataBindings.Add("Text", datatbl, "Size4")
            RWSBillPrint.cellAttr5.DataBindings.Add("Text", datatbl, "Size5")
            RWSBillPrint.cellAttr6.DataBindings.Add("Text", datatbl, "Size6")
            RWSBillPrint.cellQuantity.DataBindings.Add("Text", datatbl, "TotalQuantity")
            RWSBillPrint.cellAmount.DataBindings.Add("Text", datatbl, "TotalAmount")

            ' The filled report is returned, and the Finally block still runs and closes the
            ' connection.
            Return RWSBillPrint


        Catch ex As Exception

            ' Keeps the original message and passes the original exception as the inner exception,
            ' so callers get one exception type with the cause attached.
            ErrorMessage = ex.Message
            Throw New ApplicationException(ErrorMessage, ex)

        Finally

            ' Runs after both success and failure, so the connection is not left open after the
            ' call.
            If Con.State <> ConnectionState.Closed Then
                Con.Close()
            End If
        End Try
    End Function

End Class
