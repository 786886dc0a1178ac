<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPageLayout.Master" Inherits="GALVENO.Archive.DefaultPage" Title="Archived mails" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="Head" runat="server">
</asp:Content>

<asp:Content ContentPlaceHolderID="Sidebar" runat="server">
    <telerik:RadSplitter ID="RadSplitter1" runat="server" Orientation="Horizontal" Width="100%">
        <telerik:RadPane ID="RadPane1" runat="server">
            <telerik:RadTreeView ID="RadTreeView1" runat="server" ClientIDMode="Static" CheckBoxes="true">
                <ContextMenus>
                    <telerik:RadTreeViewContextMenu ID="TreeViewContextMenu" runat="server">
                        <Items>
                            <telerik:RadMenuItem Value="ShowFolderOverAllYears" Text="Show this Folder over all years" />
                        </Items>
                    </telerik:RadTreeViewContextMenu>
                </ContextMenus>
            </telerik:RadTreeView>
        </telerik:RadPane>
    </telerik:RadSplitter>
</asp:Content>

<asp:Content ContentPlaceHolderID="Content" runat="server">
    <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" ClientIDMode="Static" />
    <telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server" />

    <telerik:RadToolBar ID="RadToolBar1" runat="server" Width="100%" OnClientButtonClicked="toolbarButtonClicked">
        <Items>
            <telerik:RadToolBarButton CommandName="selectStorage" Text="Select storage" />
            <telerik:RadToolBarButton CommandName="selectAll" Text="Select all" />
            <telerik:RadToolBarButton CommandName="selectNone" Text="Select none" />
            <telerik:RadToolBarButton CommandName="selectInvert" Text="Invert" />
            <telerik:RadToolBarButton IsSeparator="true" />
            <telerik:RadToolBarButton Text="toolbarInfoSection1">
                <ItemTemplate>
                    <asp:Label ID="lblSearch" runat="server" />
                    <asp:Label ID="lblInformation" runat="server" ClientIDMode="Static" />
                </ItemTemplate>
            </telerik:RadToolBarButton>
            <telerik:RadToolBarButton Text="searchTextBoxButton">
                <ItemTemplate>
                    <telerik:RadTextBox ID="RadTbSearchString" runat="server" ClientIDMode="Static" onkeydown="return searchKeyDown(event);" />
                    <input type="button" value="&#128269;" onclick="startSearch();" />
                </ItemTemplate>
            </telerik:RadToolBarButton>
            <telerik:RadToolBarButton CommandName="showFilter" Text="Filter" />
        </Items>
    </telerik:RadToolBar>

    <asp:Button ID="btnSwitchHorizontal" runat="server" Text="▤" ToolTip="Reading pane below" CausesValidation="false" />
    <asp:Button ID="btnSwitchVertical" runat="server" Text="▥" ToolTip="Reading pane right" CausesValidation="false" />
    <asp:HiddenField ID="hdnSearch" runat="server" ClientIDMode="Static" />
    <asp:Button ID="btnSearch" runat="server" ClientIDMode="Static" CausesValidation="false" style="display:none" />
    <telerik:RadProgressManager ID="RadProgressManager" runat="server" OnClientProgressUpdating="searchProgressUpdating" />
    <telerik:RadProgressArea ID="SearchProgressArea" runat="server" />

    <telerik:RadSplitter ID="RadSplitter2" runat="server" Orientation="Horizontal" Width="100%" Height="640px">
        <telerik:RadPane ID="RadPane2" runat="server" Width="100%" Height="50%">
            <telerik:RadGrid ID="RadGrid1" runat="server" ClientIDMode="Static" AllowPaging="true" PageSize="50" AllowFilteringByColumn="true">
                <ClientSettings EnablePostBackOnRowClick="true">
                    <Selecting AllowRowSelect="true" />
                    <ClientEvents OnRowContextMenu="gridRowContextMenu" />
                </ClientSettings>
                <MasterTableView>
                    <Columns>
                        <telerik:GridBoundColumn UniqueName="ID" DataField="ID" HeaderText="ID" Display="false" AllowFiltering="false" />
                        <telerik:GridBoundColumn UniqueName="recieved" DataField="recieved" HeaderText="Received" DataFormatString="{0:d}" />
                        <telerik:GridBoundColumn UniqueName="sender" DataField="sender" HeaderText="Sender" HtmlEncode="true" />
                        <telerik:GridBoundColumn UniqueName="recipient" DataField="recipient" HeaderText="Recipient" HtmlEncode="true" />
                        <telerik:GridBoundColumn UniqueName="subject" DataField="subject" HeaderText="Subject" HtmlEncode="true" />
                        <telerik:GridBoundColumn UniqueName="attachment" DataField="attachment" HeaderText="Attachments" />
                        <telerik:GridBoundColumn UniqueName="storage" DataField="storage" HeaderText="Storage" Display="false" AllowFiltering="false" />
                    </Columns>
                </MasterTableView>
            </telerik:RadGrid>
            <telerik:RadContextMenu ID="RadContextMenu1" runat="server" ClientIDMode="Static">
                <Items>
                    <telerik:RadMenuItem Value="ctmopensave" Text="Open / Save" />
                    <telerik:RadMenuItem Value="ctmrestore" Text="Restore" />
                </Items>
            </telerik:RadContextMenu>
        </telerik:RadPane>
        <telerik:RadSplitBar ID="RadSplitBar1" runat="server" />
        <telerik:RadPane ID="RadPane3" runat="server" Width="100%" Height="50%">
            <asp:Panel ID="DetailsPanel" runat="server">
                <asp:Label ID="lblNoMailSelected" runat="server" />
                <asp:DetailsView ID="DetailsView1" runat="server" AutoGenerateRows="false" GridLines="None" Width="100%">
                    <Fields>
                        <asp:TemplateField ShowHeader="false">
                            <ItemTemplate>
                                <h3><asp:Literal ID="ltSubject" runat="server" Mode="Encode" Text='<%# Eval("subject") %>' /></h3>
                                <div><asp:Label ID="lblfrom" runat="server" /> <asp:Literal ID="ltSender" runat="server" Mode="Encode" Text='<%# Eval("sender") %>' /></div>
                                <div><asp:Label ID="lblsent" runat="server" /> <asp:Literal ID="ltRecieved" runat="server" Mode="Encode" Text='<%# Eval("recieved") %>' /></div>
                                <div><asp:Label ID="lblto" runat="server" /> <asp:Literal ID="ltTo" runat="server" Mode="Encode" Text='<%# Eval("to") %>' /></div>
                                <asp:PlaceHolder ID="phCc" runat="server" Visible='<%# Convert.ToBoolean(Eval("ccshow")) %>'>
                                    <div><asp:Label ID="lblcc" runat="server" /> <asp:Literal ID="ltCc" runat="server" Mode="Encode" Text='<%# Eval("cc") %>' /></div>
                                </asp:PlaceHolder>
                                <asp:PlaceHolder ID="phBcc" runat="server" Visible='<%# Convert.ToBoolean(Eval("bccshow")) %>'>
                                    <div><asp:Label ID="lblbcc" runat="server" /> <asp:Literal ID="ltBcc" runat="server" Mode="Encode" Text='<%# Eval("bcc") %>' /></div>
                                </asp:PlaceHolder>
                                <asp:PlaceHolder ID="phAttachment" runat="server" Visible='<%# Convert.ToBoolean(Eval("attachmentshow")) %>'>
                                    <div><asp:Label ID="lblAttachment" runat="server" /> <asp:Literal ID="ltAttachment" runat="server" Mode="Encode" Text='<%# Eval("attachment") %>' /></div>
                                </asp:PlaceHolder>
                                <div><asp:Label ID="lblPathInfo" runat="server" /> <asp:Literal ID="ltPathInfo" runat="server" Mode="Encode" Text='<%# Eval("pathinfo") %>' /></div>
                                <div><asp:Label ID="lblid" runat="server" /> <asp:Literal ID="ltId" runat="server" Mode="Encode" Text='<%# Eval("ID") %>' /></div>
                                <iframe id="bodyFrame" runat="server" sandbox="" title="Message" style="width:100%;height:420px;border:1px solid #ddd" srcdoc='<%# "<style>.highlight { background: #ff6; }</style>" + Eval("body") %>'></iframe>
                            </ItemTemplate>
                        </asp:TemplateField>
                    </Fields>
                </asp:DetailsView>
            </asp:Panel>
        </telerik:RadPane>
    </telerik:RadSplitter>
</asp:Content>

<asp:Content ContentPlaceHolderID="Script" runat="server">
    <telerik:RadScriptBlock ID="RadScriptBlock1" runat="server">
        <script type="text/javascript">
            function toolbarButtonClicked(sender, args) {
                var command = args.get_item().get_commandName();
                var boxes = document.querySelectorAll('#RadTreeView1 input[type=checkbox]');
                var i;
                if (command == 'selectAll' || command == 'selectNone') {
                    for (i = 0; i < boxes.length; i++) boxes[i].checked = (command == 'selectAll');
                } else if (command == 'selectInvert') {
                    for (i = 0; i < boxes.length; i++) boxes[i].checked = !boxes[i].checked;
                } else if (command == 'showFilter') {
                    var view = $find('RadGrid1').get_masterTableView();
                    if (view.get_isFilterItemVisible()) view.hideFilterItem(); else view.showFilterItem();
                }
            }
            // A search (an empty text resets it) is a full postback through btnSearch, so the progress area can follow it.
            function startSearch() {
                document.getElementById('hdnSearch').value = document.getElementById('RadTbSearchString').value;
                document.getElementById('btnSearch').click();
            }
            function searchKeyDown(e) {
                if (e.keyCode == 13) { startSearch(); return false; }
                return true;
            }
            function searchProgressUpdating(sender, args) {
                var data = args.get_progressData();
                if (!data || !data.PrimaryValue) return;
                try {
                    var progress = JSON.parse(data.PrimaryValue);
                    document.getElementById('lblInformation').textContent = ' ' + progress.message;
                } catch (ex) { }
            }
            // The menu acts on the mail shown; a right click on another row shows that mail first.
            function gridRowContextMenu(sender, args) {
                var item = args.get_gridDataItem();
                if (item.get_selected()) $find('RadContextMenu1').show(args.get_domEvent());
                else item.get_element().click();
            }
        </script>
    </telerik:RadScriptBlock>
</asp:Content>
