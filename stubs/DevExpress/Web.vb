' Stand-in for DevExpress XtraReports: the web viewer and toolbar. The viewer renders its report
' as plain HTML, the bands in the order that a page prints them.
Imports System.Drawing
Imports DevExpress.XtraReports.UI

Namespace DevExpress.XtraReports.Web

    Public Class ReportToolbar
        Inherits WebControl

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        End Sub
    End Class

    Public Class ReportViewer
        Inherits WebControl

        Public Property Report As XtraReport

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            If Report Is Nothing Then Return
            writer.Write("<div id=""{0}""", ClientID)
            If Not Report.ForeColor.IsEmpty Then writer.Write(" style=""color:{0}""", ColorTranslator.ToHtml(Report.ForeColor))
            writer.Write(">")
            If Not String.IsNullOrEmpty(Report.Watermark.Text) Then
                writer.Write("<div class=""watermark"">{0}</div>", HttpUtility.HtmlEncode(Report.Watermark.Text))
            End If
            RenderBands(Of ReportHeaderBand)(writer, Nothing)
            RenderBands(Of PageHeaderBand)(writer, Nothing)
            If Report.DataSource IsNot Nothing Then
                For Each row As DataRow In DirectCast(Report.DataSource, DataTable).Rows
                    RenderBands(Of DetailBand)(writer, row)
                Next
            End If
            RenderBands(Of ReportFooterBand)(writer, Nothing)
            writer.Write("</div>")
        End Sub

        Private Sub RenderBands(Of T As Band)(ByVal writer As HtmlTextWriter, ByVal row As DataRow)
            For Each band In Report.Bands.OfType(Of T)()
                writer.Write("<div class=""{0}"">", band.GetType().Name)
                RenderReportControls(writer, band, row)
                writer.Write("</div>")
            Next
        End Sub

        Private Sub RenderReportControls(ByVal writer As HtmlTextWriter, ByVal control As XRControl, ByVal row As DataRow)
            For Each child In control.Controls
                RenderReportControl(writer, child, row)
            Next
        End Sub

        ' A table prints as a table; a control that holds others prints those instead of its own
        ' text; a picture box prints its image.
        Private Sub RenderReportControl(ByVal writer As HtmlTextWriter, ByVal control As XRControl, ByVal row As DataRow)
            If TypeOf control Is XRTable Then
                writer.Write("<table>")
                For Each tableRow In DirectCast(control, XRTable).Rows
                    writer.Write("<tr>")
                    For Each cell In tableRow.Cells
                        writer.Write("<td>")
                        RenderReportControl(writer, cell, row)
                        writer.Write("</td>")
                    Next
                    writer.Write("</tr>")
                Next
                writer.Write("</table>")
            ElseIf TypeOf control Is XRPictureBox Then
                writer.Write("<img src=""{0}"" />", HttpUtility.HtmlAttributeEncode(DirectCast(control, XRPictureBox).ImageUrl))
            ElseIf control.Controls.Count > 0 Then
                RenderReportControls(writer, control, row)
            Else
                writer.Write("<div>{0}</div>", HttpUtility.HtmlEncode(BoundText(control, row)).Replace(vbCrLf, "<br />").Replace(vbLf, "<br />"))
            End If
        End Sub

        Private Shared Function BoundText(ByVal control As XRControl, ByVal row As DataRow) As String
            Dim binding = control.DataBindings.FirstOrDefault(Function(b) b.PropertyName = "Text")
            If row Is Nothing OrElse binding Is Nothing Then Return If(control.Text, "")
            Return Convert.ToString(row(binding.DataMember))
        End Function
    End Class

End Namespace
