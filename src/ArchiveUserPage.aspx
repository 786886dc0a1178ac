<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPageLayout.Master" Inherits="GALVENO.Archive.ArchiveUserPage" Title="Archive mailbox" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
    <h2>Archive mailbox</h2>
    <p>
        <telerik:RadButton ID="btOpen" runat="server" Text="Start archiving" />
        <telerik:RadButton ID="btStop" runat="server" Text="Stop" />
    </p>
</asp:Content>
