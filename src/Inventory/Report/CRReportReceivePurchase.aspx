<%@ Page AutoEventWireup="false" Inherits="Inventory_Report_CRReportReceivePurchase" %>
<%@ Register Assembly="CrystalDecisions" Namespace="CrystalDecisions.Web" TagPrefix="CR" %>
<!DOCTYPE html>
<html>
<head><title>Receive Purchase</title></head>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrReport" runat="server" />
    </form>
</body>
</html>
