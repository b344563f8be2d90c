<%@ Page Language="C#" AutoEventWireup="false" Inherits="WelraRia.Example.DefaultPage" %>
<%-- The markup holds no code: its code-behind, DefaultPage, is Visual Basic in Default.aspx.vb. Mono has no
     Visual Basic page compiler (vbnc), so the class that ASP.NET generates from this markup is C#. --%>
<!DOCTYPE html>
<html>
<head><title>WelraRia example: image upload</title></head>
<body>
  <form id="form1" runat="server" enctype="multipart/form-data">
    <p><input type="file" id="fileUpload" runat="server" />
       <asp:Button ID="btnUpload" runat="server" Text="Upload" /></p>
    <asp:Literal ID="litError" runat="server" />
    <asp:Panel ID="pnlImage" runat="server" Visible="false">
      <asp:Image ID="imgThumb" runat="server" />
      <asp:Label ID="lblWidth" runat="server" />
    </asp:Panel>
    <p>Log: <asp:DropDownList ID="drpLogs" runat="server" /></p>
  </form>
</body>
</html>
