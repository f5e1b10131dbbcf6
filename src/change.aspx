<%@ Page Language="C#" AutoEventWireup="false" Inherits="ADPassChange.change" %>
<title>Change password</title>
<form runat="server">
<p><label>User name <asp:TextBox ID="txtusername" ReadOnly="true" runat="server" /></label></p>
<p><label>Current password <asp:TextBox ID="txtcurpass" TextMode="Password" runat="server" /></label></p>
<p><label>New password <asp:TextBox ID="txtnewpass" TextMode="Password" runat="server" /></label></p>
<p><label>Confirm new password <asp:TextBox ID="txtconpass" TextMode="Password" runat="server" /></label>
<asp:CompareValidator ControlToValidate="txtconpass" ControlToCompare="txtnewpass" ErrorMessage="The passwords differ." runat="server" /></p>
<asp:Button ID="Button1" Text="Change password" runat="server" />
</form>
