<%@ Page AutoEventWireup="false" Inherits="ExtendedWebComboBoxExample._Default" %>
<%@ Register Assembly="ExtendedWebComboBox" Namespace="ExtendedWebComboBox" TagPrefix="ewc" %>
<html>
<head><title>MultiColumnComboBox</title></head>
<body>
  <form id="form1" runat="server">
    <p>Customer (type a code, or press the arrow):</p>
    <ewc:MultiColumnComboBox ID="mcCustomers" runat="server" AutoPostBack="true" ValidatorEnabled="true"
      TextBoxWidth="150px" ComboBoxListWidth="320px" ComboBoxListHeight="120px" VerticalScrolling="true">
      <Columns>
        <ewc:Column HeaderText="Name" DataField="Name" ColumnWidth="140px" />
        <ewc:Column HeaderText="Code" DataField="Code" KeyColumn="true" />
        <ewc:Column HeaderText="City" DataField="City" />
      </Columns>
      <ControlsToHide>
        <ewc:HiddenControl ControlId="ddlCountry" />
      </ControlsToHide>
    </ewc:MultiColumnComboBox>
    <p>Country (hidden while the list is open):
      <asp:DropDownList ID="ddlCountry" runat="server">
        <asp:ListItem>United Kingdom</asp:ListItem>
        <asp:ListItem>France</asp:ListItem>
      </asp:DropDownList>
    </p>
    <asp:Button ID="btnSubmit" runat="server" Text="Submit" />
    <asp:ValidationSummary ID="vsErrors" runat="server" />
    <p><asp:Label ID="lblSelection" runat="server" /></p>
  </form>
</body>
</html>
