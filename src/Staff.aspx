<%@ Page Language="C#" MasterPageFile="~/Template/Master.master" Inherits="StaffPage" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <p>Actions done: <asp:Label ID="lblActions" runat="server" /></p>
    <div id="OpsRow" class="Div_OpsRow" runat="server">
        <asp:Button ID="btnAction" runat="server" CssClass="btnAction" Text="Act" OnClick="btnAction_Click" />
    </div>
</asp:Content>
