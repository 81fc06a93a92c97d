<%@ Page AutoEventWireup="false" Inherits="AppCtrlGrpItem._Default" %>
<%@ Register Src="CtrlGrpItemData.ascx" TagPrefix="uc" TagName="CtrlGrpItemData" %>
<%@ Register Src="CtrlPayGrpItemData.ascx" TagPrefix="uc" TagName="CtrlPayGrpItemData" %>
<!DOCTYPE html>
<html>
<head><title>Items of a record and of a payment</title></head>
<body>
<form id="form1" runat="server">
  <p>Year <asp:TextBox ID="TxtAcmYear" runat="server" Text="2026" />
    No <asp:TextBox ID="TxtAcmNo" runat="server" Text="1" />
    No 1 <asp:TextBox ID="TxtAcmNo1" runat="server" Text="1" />
    Kind code (empty: all) <asp:TextBox ID="TxtAtkCode" runat="server" /></p>
  <h3>Record items</h3>
  <uc:CtrlGrpItemData ID="CtrlGrpItemData1" runat="server" />
  <p><asp:Button ID="BtnGAdd" runat="server" Text="Add" CommandName="Add" CommandArgument="G" OnCommand="Btn_Command" />
    <asp:Button ID="BtnGEdit" runat="server" Text="Edit" CommandName="Edit" CommandArgument="G" OnCommand="Btn_Command" />
    <asp:Button ID="BtnGSave" runat="server" Text="Save" CommandName="Save" CommandArgument="G" OnCommand="Btn_Command" />
    <asp:Button ID="BtnGCancel" runat="server" Text="Cancel" CommandName="Cancel" CommandArgument="G" OnCommand="Btn_Command" />
    <asp:Button ID="BtnGDelete" runat="server" Text="Delete" CommandName="Delete" CommandArgument="G" OnCommand="Btn_Command" />
    <asp:Button ID="BtnGRestore" runat="server" Text="Restore" CommandName="Restore" CommandArgument="G" OnCommand="Btn_Command" /></p>
  <p>Pay year <asp:TextBox ID="TxtAcpPayYear" runat="server" Text="2026" />
    Pay no <asp:TextBox ID="TxtAcpPayNo" runat="server" Text="1" />
    Pay no 1 <asp:TextBox ID="TxtAcpPayNo1" runat="server" Text="1" /></p>
  <h3>Payment items</h3>
  <uc:CtrlPayGrpItemData ID="CtrlPayGrpItemData1" runat="server" />
  <p><asp:Button ID="BtnPAdd" runat="server" Text="Add" CommandName="Add" CommandArgument="P" OnCommand="Btn_Command" />
    <asp:Button ID="BtnPEdit" runat="server" Text="Edit" CommandName="Edit" CommandArgument="P" OnCommand="Btn_Command" />
    <asp:Button ID="BtnPSave" runat="server" Text="Save" CommandName="Save" CommandArgument="P" OnCommand="Btn_Command" />
    <asp:Button ID="BtnPCancel" runat="server" Text="Cancel" CommandName="Cancel" CommandArgument="P" OnCommand="Btn_Command" />
    <asp:Button ID="BtnPDelete" runat="server" Text="Delete" CommandName="Delete" CommandArgument="P" OnCommand="Btn_Command" />
    <asp:Button ID="BtnPRestore" runat="server" Text="Restore" CommandName="Restore" CommandArgument="P" OnCommand="Btn_Command" /></p>
</form>
</body>
</html>
