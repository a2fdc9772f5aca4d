Imports System.Drawing
Imports Fennoren.Web.Help
Imports Xunit

' Prints bills of store 1 from the database that scripts/test.sh starts and loads.
Public Class BillPrintTests

    Private Shared Function Print(ByVal number As Integer, Optional ByVal billDate As String = "2017-02-16", Optional ByVal mode As String = "") As RWSBillPrint4MirevioGALVONEX
        Dim bill As New PelroNo With {.StoreCode = 1, .TransactionDate = CDate(billDate), .TransactionSeries = "GRG", .TransactionNumber = number, .Mode = mode}
        Return bill.CreatePrint()
    End Function

    Private Shared Sub Execute(ByVal sql As String, ParamArray ByVal values() As Object)
        Using con = Helper.GetConnection()
            con.Open()
            Using cmd = Helper.CreateCommand(con, Nothing, sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Prints GRG/number, a copy of GRG/163 with the header's columns set as headerChange says
    ' and only the lines that lineFilter keeps, then deletes it.
    Private Shared Function PrintCopyOf163(ByVal number As Integer, ByVal headerChange As String, ByVal lineFilter As String) As RWSBillPrint4MirevioGALVONEX
        Execute("CREATE TEMP TABLE h AS SELECT * FROM ws_bill_header WHERE bill_series = 'GRG' AND bill_number = 163;" &
                "UPDATE h SET bill_number = @p0" & headerChange & "; INSERT INTO ws_bill_header SELECT * FROM h;" &
                "INSERT INTO ws_bill_line SELECT store_code, bill_date, bill_series, @p0, line_number, product_code, size_desc, quantity, amount " &
                "FROM ws_bill_line WHERE bill_series = 'GRG' AND bill_number = 163" & lineFilter, number)
        Try
            Return Print(number)
        Finally
            Execute("DELETE FROM ws_bill_header WHERE bill_series = 'GRG' AND bill_number = @p0", number)
        End Try
    End Function

    Private Shared Function Grid(ByVal report As RWSBillPrint4MirevioGALVONEX) As DataTable
        Return DirectCast(report.DataSource, DataTable)
    End Function

    <Fact>
    Public Sub CreatePrintFillsBill163()
        Dim report = Print(163)

        Assert.Equal("GALVONEX", report.storebrandname.Text)
        Assert.Equal("14 Mill Road" & vbCrLf & "Kumaran Nagar" & vbCrLf & "Tiruppur - 641604" & vbCrLf &
                     "Ph.no : 0421-2201234 Mobile : 9843012345" & vbCrLf & "Email : sales@galvonex.example" & vbCrLf &
                     "TIN No-33761234567,CST-1023456", report.lblCurrentCustDetails1.Text)
        Assert.Equal("M/s. Sree Lakshmi Textiles" & vbCrLf & "22 Big Bazaar Street" & vbCrLf & "Town Hall," & vbCrLf &
                     "Coimbatore - 641001." & vbCrLf & "Phone : 0422-2390011" & vbCrLf & "Mobile : 9442012345" & vbCrLf &
                     "Tin : 33112233445" & vbCrLf, report.lblSupplierAddress.Text)
        Assert.Equal("GRG/163", report.CellInvoiceNumber.Text)
        Assert.Equal("GRG/163", report.lblBillNo.Text)
        Assert.Equal("16/02/2017", report.CellInvoiceDate.Text)
        Assert.Equal("INVOICE", report.cellInvoiceCaption.Text)
        Assert.Equal("EXTRA COPY", report.CellBillType.Text)
        Assert.Equal("KPN Parcel Service", report.CellTransport.Text)
        Assert.Equal("17/02/2017", report.CellDate.Text)
        Assert.Equal("Murugan", report.CellAgent.Text)
        Assert.Equal("6493.50", report.CellMRPValue.Text)
        Assert.Equal("Less Disc(10)", report.lblDiscountAmt.Text)
        Assert.Equal("649.35", report.CellDiscountAmt.Text)
        Assert.Equal("5844.15", report.CellSubTotal1.Text)
        Assert.Equal("Add TNVAT/CST (VAT 5%)", report.lblTNCSTAmt.Text)
        Assert.Equal("6136.36", report.CellSubTotal3.Text)
        Assert.Equal("-0.36", report.CellRoundOff.Text)
        Assert.Equal("14", report.cellTotalQty.Text)
        Assert.Equal("6136.00", report.cellTotalAmount.Text)
        Assert.Equal("Rupees Six Thousand One Hundred Thirty Six Only", report.lblAmtInWords.Text)
        Assert.Equal("Goods once sold will not be taken back", report.XrAdditionalInfo.Text)
        Assert.Equal("/shopaid/logo/MirevioSonsGarments/GALVONEXLogo4WS.jpg", report.XrPictureBox2.ImageUrl)
        Assert.True(report.ForeColor.IsEmpty)

        Dim rows = Grid(report).Rows
        Assert.Equal({"1", "6205", "GX-101", "Shirt", "3/2", "5"}, {rows(0)("SlNo"), rows(0)("ChapterNumber"), rows(0)("AlternateProductCodes"), rows(0)("Style"), rows(0)("Size2"), rows(0)("TotalQuantity").ToString()})
        Assert.Equal({"499.5/450", "2398.50"}, {rows(1)("Size2"), rows(1)("TotalAmount").ToString()})
        Assert.Equal({"2", "GX-202", "5", "299", "1495.00"}, {rows(2)("SlNo"), rows(2)("AlternateProductCodes"), rows(2)("Size2"), rows(3)("Size2"), rows(3)("TotalAmount").ToString()})
        Assert.Equal({"3", "GX-303", "4", "650"}, {rows(4)("SlNo"), rows(4)("AlternateProductCodes"), rows(4)("Size6"), rows(5)("Size6")})
        Assert.Equal("TotalAmount", report.cellAmount.DataBindings(0).DataMember)
    End Sub

    <Fact>
    Public Sub CreatePrintFillsTheOtherSampleBill()
        Dim report = Print(170, "2017-03-02")

        Assert.Equal("M/s. Ravi Readymades" & vbCrLf & "5 Market Lane," & vbCrLf & "Gandhi Road," & vbCrLf &
                     "Tiruchirappalli - 620008." & vbCrLf & "Mobile : 9790054321" & vbCrLf, report.lblSupplierAddress.Text)
        Assert.Equal("GRG/170", report.CellInvoiceNumber.Text)
        Assert.Equal({"2/3", "540/480", "2520.00"}, {Grid(report).Rows(0)("Size3"), Grid(report).Rows(1)("Size3"), Grid(report).Rows(1)("TotalAmount").ToString()})
        Assert.Equal("2646.00", report.cellTotalAmount.Text)
    End Sub

    <Fact>
    Public Sub ABillThatIsNotThereThrows()
        Assert.Throws(Of ApplicationException)(Function() Print(999))
        Assert.Throws(Of ApplicationException)(Function() Print(163, "2017-02-17"))
    End Sub

    <Fact>
    Public Sub PairedSizesShareOneColumn()
        Dim leftOnly = Grid(PrintCopyOf163(901, "", " AND size_desc = '40'")).Rows
        Assert.Equal({"3/0", "499.5/0"}, {leftOnly(0)("Size2"), leftOnly(1)("Size2")})
        Dim rightOnly = Grid(PrintCopyOf163(902, "", " AND size_desc = '30'")).Rows
        Assert.Equal({"0/2", "0/450"}, {rightOnly(0)("Size2"), rightOnly(1)("Size2")})
        Dim both = Grid(Print(163)).Rows
        Assert.Equal({"3/2", "499.5/450"}, {both(0)("Size2"), both(1)("Size2")})
    End Sub

    <Fact>
    Public Sub TheGridIsPaddedTo16Rows()
        Dim rows = Grid(Print(163)).Rows
        Assert.Equal(16, rows.Count)
        Assert.All(Enumerable.Range(6, 10), Sub(i) Assert.True(rows(i).IsNull("SlNo") AndAlso rows(i).IsNull("Size2")))
    End Sub

    <Fact>
    Public Sub TheSubtotalTakesWhicheverOfMRPAndDiscountIsSet()
        Dim mrpOnly = PrintCopyOf163(903, ", discount_amount = NULL", "")
        Assert.Equal("6493.50", mrpOnly.CellSubTotal1.Text)
        Assert.Equal("6785.71", mrpOnly.CellSubTotal3.Text)
        Dim discountOnly = PrintCopyOf163(904, ", ttl_mrp_value = NULL", "")
        Assert.Equal("649.35", discountOnly.CellSubTotal1.Text)
        Assert.Equal("941.56", discountOnly.CellSubTotal3.Text)
    End Sub

    <Fact>
    Public Sub TransIDChoosesTheCaption()
        Assert.Equal("INVOICE", Print(163).cellInvoiceCaption.Text)
        Assert.Equal("SALES RETURN", Print(170, "2017-03-02").cellInvoiceCaption.Text)
    End Sub

    <Fact>
    Public Sub ACancelledBillIsRedWithTheWatermarkOfOptions118And119()
        Dim cancelled = Print(170, "2017-03-02")
        Assert.Equal(Color.Red, cancelled.ForeColor)
        Assert.Equal("CANCELLED", cancelled.Watermark.Text)

        Execute("UPDATE store_option SET option_value = '0' WHERE store_code = 1 AND option_number = 118")
        Try
            Dim withoutWatermark = Print(170, "2017-03-02")
            Assert.Equal(Color.Red, withoutWatermark.ForeColor)
            Assert.Null(withoutWatermark.Watermark.Text)
        Finally
            Execute("UPDATE store_option SET option_value = '1' WHERE store_code = 1 AND option_number = 118")
        End Try
    End Sub

    <Fact>
    Public Sub ModeReplacesTheBillType()
        Assert.Equal("ORIGINAL", Print(163, mode:="ORIGINAL").CellBillType.Text)
        Assert.Equal("EXTRA COPY", Print(163).CellBillType.Text)
    End Sub

    <Fact>
    Public Sub AmountInWordsReadsCroresAndLakhs()
        Assert.Equal("Rupees One Crore Twenty Three Lakh Forty Five Thousand Six Hundred Seventy Eight Only", Helper.AmountInWords(12345678))
        Assert.Equal("Rupees Ten Lakh Fifteen Only", Helper.AmountInWords(1000015))
    End Sub

End Class
