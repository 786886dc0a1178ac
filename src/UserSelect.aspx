<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPageLayout.Master" Inherits="GALVENO.Archive.UserSelectPage" Title="Select users" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
    <p><asp:Label ID="lblInfo" runat="server" /></p>
    <telerik:RadGrid ID="geData" runat="server">
        <MasterTableView>
            <Columns>
                <telerik:GridBoundColumn UniqueName="Login" DataField="Login" HeaderText="Login" HtmlEncode="true" />
                <telerik:GridBoundColumn UniqueName="DisplayName" DataField="DisplayName" HeaderText="Name" HtmlEncode="true" />
                <telerik:GridBoundColumn UniqueName="Mail" DataField="Mail" HeaderText="Email address" HtmlEncode="true" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
</asp:Content>
