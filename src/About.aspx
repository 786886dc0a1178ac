<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPageLayout.Master" Inherits="GALVENO.Archive.About" Title="About" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
    <telerik:RadToolBar ID="RadToolBar1" runat="server">
        <Items>
            <telerik:RadToolBarButton CommandName="close" Text="Close" NavigateUrl="~/Default.aspx" />
        </Items>
    </telerik:RadToolBar>
    <h2><asp:Literal ID="ltActionHeader" runat="server" Text="About" /></h2>
    <p><asp:Image ID="Image1" runat="server" ImageUrl="~/images/home_data16.png" AlternateText="" /></p>
    <p><asp:Label ID="lblVersion" runat="server" /></p>
    <p><asp:Label ID="lblCopyR" runat="server" /></p>
    <p><asp:Label ID="lblCopyRight" runat="server" /></p>
    <p><asp:HyperLink ID="hlBack" runat="server" NavigateUrl="~/Default.aspx" Text="Back" /></p>
</asp:Content>
