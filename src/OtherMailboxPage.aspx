<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPageLayout.Master" Inherits="GALVENO.Archive.OtherMailboxPage" Title="Other mailbox" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="Content" runat="server">
    <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" ClientIDMode="Static" />
    <telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server" />
    <telerik:RadSplitter ID="RadSplitter1" runat="server" Orientation="Horizontal" Width="100%">
        <telerik:RadPane ID="RadPane1" runat="server" Width="100%">
            <telerik:RadToolBar ID="RadToolBar1" runat="server" OnClientButtonClicked="otherMailboxToolbarClicked">
                <Items>
                    <telerik:RadToolBarButton CommandName="applyom" Text="Apply" />
                    <telerik:RadToolBarButton CommandName="cancelom" Text="Cancel" />
                </Items>
            </telerik:RadToolBar>
            <p><asp:Label ID="lblOMInfo" runat="server" /></p>
        </telerik:RadPane>
        <telerik:RadPane ID="RadPane2" runat="server" Width="100%">
            <telerik:RadGrid ID="RadGrid1" runat="server" ClientIDMode="Static">
                <ClientSettings>
                    <Selecting AllowRowSelect="true" />
                    <ClientEvents OnRowContextMenu="otherMailboxRowMenu" />
                </ClientSettings>
                <MasterTableView ClientDataKeyNames="email_Adress">
                    <Columns>
                        <telerik:GridBoundColumn UniqueName="Name" DataField="Name" HeaderText="Name" HtmlEncode="true" />
                        <telerik:GridBoundColumn UniqueName="email_Adress" DataField="email_Adress" HeaderText="Email Adress" HtmlEncode="true" />
                    </Columns>
                </MasterTableView>
            </telerik:RadGrid>
            <telerik:RadContextMenu ID="RadContextMenu1" runat="server" ClientIDMode="Static">
                <Items>
                    <telerik:RadMenuItem Value="applyom" Text="Apply" NavigateUrl="javascript:otherMailboxCommand('applyom');" />
                    <telerik:RadMenuItem Value="cancelom" Text="Cancel" NavigateUrl="javascript:otherMailboxCommand('cancelom');" />
                </Items>
            </telerik:RadContextMenu>
        </telerik:RadPane>
    </telerik:RadSplitter>
</asp:Content>

<asp:Content ContentPlaceHolderID="Script" runat="server">
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script type="text/javascript">
            // Apply sends the selected row's mailbox ("rowcount" 0), Cancel goes back ("rowcount" 1);
            // the page reads the number unquoted.
            function otherMailboxCommand(command) {
                var items = $find('RadGrid1').get_masterTableView().get_selectedItems();
                var mail = items.length > 0 ? items[0].getDataKeyValue('email_Adress') : 'null';
                var argument = JSON.stringify({ email_address: mail, rowcount: command == 'applyom' ? 0 : 1 });
                $find('RadAjaxManager1').ajaxRequest(argument);
            }
            function otherMailboxToolbarClicked(sender, args) {
                otherMailboxCommand(args.get_item().get_commandName());
            }
            function otherMailboxRowMenu(sender, args) {
                args.get_gridDataItem().set_selected(true);
                $find('RadContextMenu1').show(args.get_domEvent());
            }
        </script>
    </telerik:RadCodeBlock>
</asp:Content>
