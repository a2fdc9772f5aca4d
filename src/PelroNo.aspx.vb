' Builds a PelroNo report on page load and gives its printed result to the report viewer; if any
' step throws, the viewer and toolbar are hidden and a formatted HTML error message is written to
' the response instead.
Imports Fennoren.Web.Help

Public Class WebForm1
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected WithEvents ReportToolbar1 As Global.DevExpress.XtraReports.Web.ReportToolbar

    Protected WithEvents rptViewer As Global.DevExpress.XtraReports.Web.ReportViewer

    Protected WithEvents lblResult As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Every request sets the same transaction values before printing, so the page always
            ' shows one fixed transaction.
            Dim rpt As New PelroNo
            rpt.TransactionDate = CDate("2017-02-16 00:00:00.000")
            rpt.TransactionNumber = 163
            rpt.TransactionSeries = "GRG"
            rpt.StoreCode = 1
            rptViewer.Report = rpt.CreatePrint()
        Catch ex As Exception
            ' Hiding both controls leaves only the written error text visible, rather than an
            ' empty viewer and toolbar.
            rptViewer.Visible = False
            ReportToolbar1.Visible = False
            Response.Write(Helper.FormatErrorMessage(ex, ErrorMsgFormat.HTML))
        End Try

    End Sub
End Class
