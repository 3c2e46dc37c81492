<%@ Page Language="C#" MasterPageFile="~/Template/Master.master" Inherits="CustomerPage" %>
<asp:Content ContentPlaceHolderID="Main" runat="server">
    <p>Customer <asp:Label ID="lblCustomer" runat="server" /></p>
</asp:Content>
