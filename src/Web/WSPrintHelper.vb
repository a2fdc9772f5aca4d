Imports System.Data.Common
Imports System.Globalization
Imports System.Xml
Imports Fennoren.Web.Help

Namespace Global.Fennoren.Web.Util4WSPrint

    ''' <summary>
    ''' Reads a wholesale bill as XML. The parameters BillDate, BSeries, BNumber and SCode select
    ''' the bill; where no bill matches, the result is a message without the XML.
    ''' </summary>
    Public Class WSPrintHelper

        Private Const BillWhere As String = " WHERE h.bill_date = CAST(@p0 AS date) AND h.bill_series = @p1 AND h.bill_number = @p2 AND h.store_code = @p3"

        ''' <summary>
        ''' The bill's header as &lt;BillInfo&gt;&lt;Bill{Mode} .../&gt;&lt;/BillInfo&gt;: Mode "Header" gives
        ''' the tax values, Mode "HeaderTotal" the customer, transport and totals.
        ''' </summary>
        Public Shared Function GetWSHeader4PrintNew(ByVal con As DbConnection, ByVal params As Hashtable, ByVal name As String) As String
            Dim columns As String
            If params("Mode") = "Header" Then
                columns = "h.accessable_value AS ""AccessableValue"", h.cenvat AS ""CenVAT"""
            Else
                columns = "h.customer_code AS ""CustomerCode"", h.transaction_validity AS ""TransactionValidity"", " &
                    "to_char(h.bill_date, 'DD/MM/YYYY') AS ""BillDate"", h.trans_id AS ""TransID"", h.transport AS ""Transport"", " &
                    "h.lr_number AS ""LRNumber"", to_char(h.lr_date, 'DD/MM/YYYY') AS ""LRDate"", h.area_name AS ""AreaName"", " &
                    "h.doc_by AS ""DocBy"", h.bank AS ""Bank"", h.agent_name AS ""AgentName"", h.ttl_mrp_value AS ""TtlMRPValue"", " &
                    "h.discount_percentage AS ""DiscountPercentage"", h.discount_amount AS ""DiscountAmount"", " &
                    "h.tax_description AS ""TaxDescription"", h.ttl_tngst_amount AS ""TtlTNGSTAmount"", h.grand_total AS ""GrandTotal"", " &
                    "h.ttl_quantity AS ""TtlQuantity"", h.remarks AS ""Remarks"""
            End If
            Return ReadBillXml(con, "SELECT " & columns & " FROM ws_bill_header h" & BillWhere, params, "BillInfo", "Bill" & params("Mode"), name)
        End Function

        ''' <summary>
        ''' The bill's lines as &lt;BillDetails&gt;&lt;Product .../&gt;...&lt;/BillDetails&gt;, in line order.
        ''' </summary>
        Public Shared Function GetWSalesDetail4Print(ByVal con As DbConnection, ByVal params As Hashtable) As String
            Return ReadBillXml(con, "SELECT l.size_desc AS ""SizeDesc"", l.quantity AS ""Quantity"", l.amount AS ""Amount"", " &
                "p.alternate_product_codes AS ""AlternateProductCodes"", p.garment_type_desc AS ""GarmentTypeDesc"", " &
                "p.chapter_number AS ""ChapterNumber"", p.product_name AS ""ProductName"" " &
                "FROM ws_bill_line l JOIN ws_bill_header h USING (store_code, bill_date, bill_series, bill_number) " &
                "JOIN product p ON p.product_code = l.product_code" & BillWhere & " ORDER BY l.line_number",
                params, "BillDetails", "Product", "BillDetails")
        End Function

        ' Each row of the query becomes one element, each column one attribute (empty for NULL).
        Private Shared Function ReadBillXml(ByVal con As DbConnection, ByVal sql As String, ByVal params As Hashtable, ByVal rootName As String, ByVal rowName As String, ByVal name As String) As String
            Dim xml As New StringBuilder
            Dim rowCount As Integer = 0
            Using cmd As DbCommand = Helper.CreateCommand(con, Nothing, sql, params("BillDate"), params("BSeries"), params("BNumber"), params("SCode")),
                  reader As DbDataReader = cmd.ExecuteReader(),
                  writer As XmlWriter = XmlWriter.Create(xml, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                writer.WriteStartElement(rootName)
                While reader.Read()
                    writer.WriteStartElement(rowName)
                    For i As Integer = 0 To reader.FieldCount - 1
                        writer.WriteAttributeString(reader.GetName(i), Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture))
                    Next
                    writer.WriteEndElement()
                    rowCount += 1
                End While
                writer.WriteEndElement()
            End Using
            If rowCount = 0 Then Return "No " & name & " found for bill " & params("BSeries") & "/" & params("BNumber")
            Return xml.ToString()
        End Function

    End Class

End Namespace
