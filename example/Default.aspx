<%@ Page Inherits="Example.DefaultPage" %>
<!DOCTYPE html>
<html>
<head><title>CommonFiles example</title></head>
<body>
<form runat="server">
  <h1>Acme Traders</h1>
  <p>Financial year <asp:DropDownList ID="FinancialYear" runat="server" AutoPostBack="true" OnSelectedIndexChanged="FinancialYear_Changed" />
     Account <asp:DropDownList ID="Account" runat="server" />
     Month <asp:DropDownList ID="Month" runat="server" />
     Country <asp:DropDownList ID="Country" runat="server" /></p>
  <p>Amount <asp:TextBox ID="Amount" runat="server" />
     <asp:Button ID="ShowWords" runat="server" Text="In words" OnClick="ShowWords_Click" />
     <asp:Label ID="Words" runat="server" /></p>
  <p>Invoice number <asp:Label ID="InvoiceNo" runat="server" />
     <asp:Button ID="NewInvoice" runat="server" Text="New invoice number" OnClick="NewInvoice_Click" /></p>
  <h2>Mail</h2>
  <p>From <asp:TextBox ID="FromBox" runat="server" /> To <asp:TextBox ID="ToBox" runat="server" />
     Subject <asp:TextBox ID="SubjectBox" runat="server" /></p>
  <p><asp:TextBox ID="BodyBox" runat="server" TextMode="MultiLine" /></p>
  <p><asp:Button ID="Send" runat="server" Text="Send" OnClick="Send_Click" />
     <asp:Label ID="MailResult" runat="server" /></p>
</form>
</body>
</html>
