<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPageLayout.Master" Inherits="GALVENO.Archive.InformationPage" Title="Information" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
    <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
    <telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server" />
    <telerik:RadSplitter ID="RadSplitter2" runat="server" Orientation="Horizontal" Width="100%">
        <telerik:RadPane ID="RadPane3" runat="server" Width="100%">
            <telerik:RadToolBar ID="RadToolBar1" runat="server">
                <Items>
                    <telerik:RadToolBarButton CommandName="close" Text="Close" NavigateUrl="~/Default.aspx" />
                </Items>
            </telerik:RadToolBar>
            <h2><asp:Label ID="lblStoragesInfo" runat="server" /></h2>
        </telerik:RadPane>
        <telerik:RadPane ID="RadPane4" runat="server" Width="100%">
            <telerik:RadGrid ID="RadGrid1" runat="server">
                <MasterTableView>
                    <Columns>
                        <telerik:GridBoundColumn UniqueName="Closed" DataField="Closed" HeaderText="Closed" />
                        <telerik:GridBoundColumn UniqueName="Id" DataField="Id" HeaderText="ID" />
                        <telerik:GridBoundColumn UniqueName="UserPreferencesId" DataField="UserPreferencesId" HeaderText="UserpreferencesID" />
                        <telerik:GridBoundColumn UniqueName="Name" DataField="Name" HeaderText="Name" HtmlEncode="true" />
                        <telerik:GridTemplateColumn UniqueName="StorageSize" DataField="StorageSize" HeaderText="Storagesize">
                            <ItemTemplate><%# SetBytesToMB(Eval("StorageSize")) %> MB</ItemTemplate>
                        </telerik:GridTemplateColumn>
                        <telerik:GridTemplateColumn UniqueName="IndexSize" DataField="IndexSize" HeaderText="Indexsize">
                            <ItemTemplate><%# SetBytesToMB(Eval("IndexSize")) %> MB</ItemTemplate>
                        </telerik:GridTemplateColumn>
                        <telerik:GridBoundColumn UniqueName="LastWriteTime" DataField="LastWriteTime" HeaderText="Last writetime" />
                        <telerik:GridBoundColumn UniqueName="Description" DataField="Description" HeaderText="Description" HtmlEncode="true" />
                        <telerik:GridBoundColumn UniqueName="Path" DataField="Path" HeaderText="Path" HtmlEncode="true" />
                    </Columns>
                </MasterTableView>
            </telerik:RadGrid>
        </telerik:RadPane>
    </telerik:RadSplitter>
</asp:Content>
