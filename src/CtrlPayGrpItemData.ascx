<%@ Control AutoEventWireup="false" Inherits="AppCtrlGrpItem.CtrlPayGrpItemData" %>
<asp:GridView ID="GridView1" runat="server" AutoGenerateColumns="false" ShowHeader="false">
  <Columns>
    <asp:TemplateField>
      <ItemTemplate>
        <asp:Label ID="LBdgAtkName" runat="server" Text='<%# Eval("atkName") %>' ToolTip='<%# Eval("atkCode") %>' />
        <asp:DataList ID="DataList1" runat="server" OnItemCreated="DataList1_ItemCreated" OnItemDataBound="DataList1_ItemDataBound">
          <ItemTemplate>
            <asp:Label ID="LBdlName" runat="server" Text='<%# Eval("atmName") %>' ToolTip='<%# Eval("atmCode") %>' />
            <asp:DataList ID="DataList2" runat="server" OnItemCreated="DataList2_ItemCreated" OnItemDataBound="DataList2_ItemDataBound">
              <ItemTemplate>
                <asp:CheckBox ID="CheckBox1" runat="server" />
                <asp:Label ID="LBdl2Name" runat="server" Text='<%# Eval("atdNo") %>' ToolTip='<%# Eval("atdNo") %>' />
                <asp:Literal ID="Literal1" runat="server" Text='<%# Eval("atdNameHtml") %>' />
              </ItemTemplate>
            </asp:DataList>
          </ItemTemplate>
        </asp:DataList>
      </ItemTemplate>
    </asp:TemplateField>
  </Columns>
</asp:GridView>
<asp:Button ID="BtnLoadItem" runat="server" Text="Reload items" />
