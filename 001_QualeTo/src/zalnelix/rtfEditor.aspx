<%@ Page AutoEventWireup="false" Inherits="zalnelix.rtfEditor" %>
<%@ Register Assembly="TXTextControl.Web" Namespace="TXTextControl.Web" TagPrefix="tx" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>RTF editor</title></head>
<body>
  <form id="form1" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server">
      <ContentTemplate>
        <tx:TextControl ID="TextControl1" runat="server" />
        <asp:Button ID="Button1" runat="server" Text="Save" OnClick="Button1_Click" />
      </ContentTemplate>
    </asp:UpdatePanel>
  </form>
</body>
</html>
