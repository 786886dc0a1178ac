<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPageLayout.Master" Inherits="GALVENO.Archive.UserListPage" Title="Users" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
    <p><asp:Label ID="lblInfo" runat="server" /></p>
    <telerik:RadGrid ID="geData" runat="server">
        <MasterTableView>
            <Columns>
                <telerik:GridBoundColumn UniqueName="sAMAccountName" DataField="sAMAccountName" HeaderText="Login" HtmlEncode="true" />
                <telerik:GridBoundColumn UniqueName="OurDisplayname" DataField="OurDisplayname" HeaderText="Name" HtmlEncode="true" />
                <telerik:GridBoundColumn UniqueName="EmailAddress" DataField="EmailAddress" HeaderText="Email address" HtmlEncode="true" />
                <telerik:GridBoundColumn UniqueName="UserType" DataField="UserType" HeaderText="Type" />
            </Columns>
        </MasterTableView>
    </telerik:RadGrid>
</asp:Content>
