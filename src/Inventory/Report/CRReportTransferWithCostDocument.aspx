<%@ Page Language="C#" AutoEventWireup="false" Inherits="Inventory_Report_CRReportTransferWithCostDocument" %>
<%@ Register Assembly="CrystalDecisions.Web" Namespace="CrystalDecisions.Web" TagPrefix="CR" %>
<html>
<body>
    <form id="form1" runat="server">
        <CR:CrystalReportViewer ID="CrReport" runat="server" />
    </form>
</body>
</html>
