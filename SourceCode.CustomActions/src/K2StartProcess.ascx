<%@ Control Language="c#" AutoEventWireup="false" Codebehind="K2StartProcess.ascx.cs" Inherits="SourceCode.CustomActions.K2StartProcess" %>
<table>
	<tr><td colspan="2"><asp:Label id="lblPageDescription" runat="server" /></td></tr>
	<tr><td colspan="2"><asp:CustomValidator id="cvErrors" runat="server" /></td></tr>
	<tr><td colspan="2"><asp:Label id="lblProcessDetails" runat="server" /></td></tr>
	<tr><td colspan="2"><asp:Label id="lblProcessDetailsInstructions" runat="server" /></td></tr>
	<tr>
		<td><asp:Label id="lblK2Server" runat="server" /></td>
		<td><asp:TextBox id="txtK2Server" runat="server" /> <asp:Button id="btnConnect" runat="server" /></td>
	</tr>
	<tr>
		<td><asp:Label id="lblProcesses" runat="server" /></td>
		<td><asp:DropDownList id="ddlProcesses" runat="server" /></td>
	</tr>
	<tr><td colspan="2"><asp:Label id="lblAdditionalSettings" runat="server" /></td></tr>
	<tr><td colspan="2"><asp:Label id="lblAdditionalSettingsInstructions" runat="server" /></td></tr>
	<tr>
		<td><asp:Label id="lblNotes" runat="server" /></td>
		<td><asp:TextBox id="txtUserNote" runat="server" TextMode="MultiLine" Rows="4" Columns="40" /></td>
	</tr>
	<tr>
		<td colspan="2"><asp:Button id="btnBack" runat="server" /> <asp:Button id="btnOK" runat="server" /> <asp:Button id="btnCancel" runat="server" /></td>
	</tr>
</table>
