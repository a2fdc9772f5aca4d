<%@ Page Language="C#" AutoEventWireup="false" Inherits="Fennoren.Bill.Transaction.WebForm1" %>
<%@ Register Assembly="DevExpress.XtraReports" Namespace="DevExpress.XtraReports.Web" TagPrefix="dxxr" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Wholesale bill</title>
</head>
<body>
    <form id="form1" runat="server">
        <dxxr:ReportToolbar ID="ReportToolbar1" runat="server" />
        <dxxr:ReportViewer ID="rptViewer" runat="server" />
        <div id="lblResult" runat="server"></div>
    </form>
</body>
</html>
