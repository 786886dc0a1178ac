<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/MasterPageLayout.Master" Inherits="GALVENO.Archive.ArchiveConfigPage" Title="Settings" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<asp:Content ContentPlaceHolderID="Head" runat="server">
    <style>
        .cfg-section { border-top: 1px solid #ccc; margin-top: 12px; }
        .cfg-row { margin: 4px 0; }
        .cfg-row label, .cfg-row span { margin-right: 6px; }
    </style>
</asp:Content>
<asp:Content ContentPlaceHolderID="Content" runat="server">
    <p><asp:Label ID="lblInfo" runat="server" /></p>
    <asp:Panel ID="pnlNoMaster" runat="server">
        <div class="cfg-row">
            <telerik:RadLabel ID="RadLabel1" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="RadLabel2" runat="server" />
        </div>
    </asp:Panel>
    <asp:Panel ID="pnlConfigureFirst" runat="server">
        <div class="cfg-row">
            <telerik:RadLabel ID="RadLabel3" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="RadLabel4" runat="server" />
        </div>
    </asp:Panel>
    <div class="cfg-actions">
        <telerik:RadButton ID="btSave" runat="server" Text="Save" OnClick="btSave_Click" />
        <telerik:RadLabel ID="lblInputRequired" runat="server" />
    </div>
    <p><telerik:RadLabel ID="lblGobalInfo" runat="server" /></p>
    <%-- The Exchange section: for the portal's master users only (Page_Load hides it for others). --%>
    <asp:Panel ID="pnlExchange" runat="server">
        <h3><telerik:RadLabel ID="pnlHeaderExchange" runat="server" /></h3>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblConfigureExchange" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbNoOwnExchange" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbNoOwnAD" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblExchangeHeader" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblExchangeServer" runat="server" />
            <telerik:RadTextBox ID="tbExchangeServer" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbUseVirtualServer" runat="server" />
            <telerik:RadTextBox ID="tbVirtualServer" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblInfoVirtualServer" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbMultiServer" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblExchangeVersions" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadButton ID="rbExchange2003" runat="server" ButtonType="ToggleButton" ToggleType="Radio" GroupName="ExchangeVersion" AutoPostBack="false" />
            <telerik:RadTextBox ID="tbEx2k3ext" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbFBA2003" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbUseSSL2003" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadButton ID="rbExchange2007" runat="server" ButtonType="ToggleButton" ToggleType="Radio" GroupName="ExchangeVersion" AutoPostBack="false" />
            <telerik:RadTextBox ID="tbEx2k7ext" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbFBA2007" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbUseSSL2007" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadButton ID="rbExchange2010" runat="server" ButtonType="ToggleButton" ToggleType="Radio" GroupName="ExchangeVersion" AutoPostBack="false" />
            <telerik:RadTextBox ID="tbEx2k10ext" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbFBA2010" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadCheckBox ID="cbUseSSL2010" runat="server" />
        </div>
        <div class="cfg-row"><telerik:RadLabel ID="lblFBA" runat="server" /></div>
        <div class="cfg-row"><telerik:RadLabel ID="lblSSL" runat="server" /></div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblUser" runat="server" />
            <telerik:RadTextBox ID="tbUser" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblPassword" runat="server" />
            <telerik:RadTextBox ID="tbPassword" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblDomain" runat="server" />
            <telerik:RadTextBox ID="tbDomain" runat="server" />
        </div>
        <h3><telerik:RadLabel ID="gbServiceMailbox" runat="server" /></h3>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblEWSMail" runat="server" />
            <telerik:RadTextBox ID="tbEWSMail" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblinfoEWSMail" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblEWSServerURL" runat="server" />
            <telerik:RadTextBox ID="tbEWSServerUrl" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblInfoEWSServerUrl" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblEWSSettingsUrl" runat="server" />
            <telerik:RadTextBox ID="tbEWSSettingsUrl" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblInfoEWSSettingsURL" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblDefaultStoragePath" runat="server" />
            <telerik:RadTextBox ID="tbDefaultStoragePath" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lblDefaultClosedStoragePath" runat="server" />
            <telerik:RadTextBox ID="tbDefaultClosedStoragePath" runat="server" />
        </div>
        <div class="cfg-row">
            <telerik:RadLabel ID="lbLogsPath" runat="server" />
            <telerik:RadTextBox ID="tbLogsPath" runat="server" />
        </div>
    </asp:Panel>
        <asp:Panel ID="pnlArchive" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeaderArchive" runat="server" /></h3>
            <div class="cfg-row">
                <asp:RadioButtonList ID="rbChooseMode" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblMaxArchiveSize" runat="server" />
                <telerik:RadTextBox ID="tbMaxArchiveSize" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblinfoMaxArchiveSize" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblMaxArchiveSizeLimit" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbImpersonate" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblExchangeTimeout" runat="server" />
                <telerik:RadNumericTextBox ID="numExchangeTimeout" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoExchangeTimeout" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblMaxOpenedStorages" runat="server" />
                <telerik:RadNumericTextBox ID="numMaxOpenedStorages" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoMaxOpenedStorages" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveOnlyFolder" runat="server" />
                <telerik:RadTextBox ID="tbArchiveOnlyFolder" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbIgnoreDeleted" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveRecoverableItems" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbIgnoreIncoming" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbIncomingArchiveSubfolders" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbIgnoreSend" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbSentArchiveSubfolders" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbIgnoreJunk" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbIgnoreDraft" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbIgnorePersonal" runat="server" />
                <telerik:RadTextBox ID="tbIgnorePersonalFolder" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbCreatePersonalFolder" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbMarkPersionalItems" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblPrio" runat="server" />
                <telerik:RadComboBox ID="cbMarkPrio" runat="server">
                    <Items>
                        <telerik:RadComboBoxItem Text="" Value="" />
                        <telerik:RadComboBoxItem Text="Low" Value="LOW" />
                        <telerik:RadComboBoxItem Text="Normal" Value="NORMAL" />
                        <telerik:RadComboBoxItem Text="High" Value="HIGH" />
                    </Items>
                </telerik:RadComboBox>
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblPrivateHeader" runat="server" />
                <telerik:RadNumericTextBox ID="tbPrivateHeader" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveUnread" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveNewerThan" runat="server" />
                <telerik:RadDatePicker ID="ccArchiveNewerRhan" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveOlderThan" runat="server" />
                <telerik:RadDatePicker ID="ccArchiveOlderThan" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbFromLastArchiving" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblArchiveDelay" runat="server" />
                <telerik:RadNumericTextBox ID="NumArchiveDelay" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoArchiveDelay" runat="server" />
            </div>
        </asp:Panel>
        <asp:Panel ID="pnlArchiveExtend" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeaderArchiveExt" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbAddNewMailboxAuto" runat="server" />
                <telerik:RadDatePicker ID="ccAddNewMaiboxNewer" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblGroupADFilter1" runat="server" />
                <telerik:RadTextBox ID="tbGroupADFilter1" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadRadioButton ID="rbAddNewMailboxActive" runat="server" GroupName="AddNewMailbox" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblFilter1" runat="server" />
                <telerik:RadTextBox ID="tbFilter1" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbAllowArchiving" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblGroupADFilter2" runat="server" />
                <telerik:RadTextBox ID="tbGroupADFilter2" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadRadioButton ID="rbAddNewMailboxInactive" runat="server" GroupName="AddNewMailbox" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblFilter2" runat="server" />
                <telerik:RadTextBox ID="tbFilter2" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbAllowRestore" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblGroupADFilter3" runat="server" />
                <telerik:RadTextBox ID="tbGroupADFilter3" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadRadioButton ID="rbAddNewMailboxIgnore" runat="server" GroupName="AddNewMailbox" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblFilter3" runat="server" />
                <telerik:RadTextBox ID="tbFilter3" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbAllowOfflineStorages" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblAccount" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadRadioButton ID="rbDelNever" runat="server" GroupName="DeleteMode" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbCloseAutomatic" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveReports" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadRadioButton ID="rbDelAfterArchive" runat="server" GroupName="DeleteMode" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbMoveAutomatic" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveAppointments" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadRadioButton ID="rbDelOlderThanDays" runat="server" GroupName="DeleteMode" />
                <telerik:RadTextBox ID="tbDelOlderDays" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveContacts" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadRadioButton ID="rbDelOlderThan" runat="server" GroupName="DeleteMode" />
                <telerik:RadDatePicker ID="ccDelOlderThan" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveTasks" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbArchiveJournal" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblDelFailedAfterDays" runat="server" />
                <telerik:RadNumericTextBox ID="udDelFailedAfterDays" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoDelFailedAfterDays" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbOutlookIntegratedActivate" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblOutlookIntegrationFolder" runat="server" />
                <telerik:RadTextBox ID="tbOutlookIntegrationFolder" runat="server" />
            </div>
        </asp:Panel>
        <asp:Panel ID="pnlJournal" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeaderJournal" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbJournalStructured" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblDefaultFilter" runat="server" />
                <telerik:RadTextBox ID="tbDefaultFilter" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblDefaultInbox" runat="server" />
                <telerik:RadTextBox ID="tbDefaultInbox" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblDefaultSentItems" runat="server" />
                <telerik:RadTextBox ID="tbDefaultSentItems" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbJournalDeleteNonMailClass" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbJournalIgnoreInternalMails" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInternalDomains" runat="server" />
                <telerik:RadTextBox ID="tbInternalDomains" runat="server" TextMode="MultiLine" Rows="3" />
            </div>
        </asp:Panel>
        <asp:Panel ID="pnlOffice365" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeaderoffice365" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblCloudServer" runat="server" />
                <telerik:RadTextBox ID="tbCloudServer" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbFBACloud" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbSSLCloud" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoCloudServerOutlook" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoCloudserverGMail" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblCloudLogic" runat="server" />
                <telerik:RadTextBox ID="tbCloudLogic" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoCloudLogicAccount" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoCloudLogicUser" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblCloudUser" runat="server" />
                <telerik:RadTextBox ID="tbCloudUser" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblCloudPassword" runat="server" />
                <telerik:RadTextBox ID="tbCloudPassword" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblTimeoutCloud" runat="server" />
                <telerik:RadNumericTextBox ID="numTimeoutCloud" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfo1TimeoutCloud" runat="server" />
            </div>
        </asp:Panel>
        <asp:Panel ID="pnlRules" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeaderRules" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblRuleInfo1" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblRuleInfo2" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblRuleInfo3" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblRuleInfo4" runat="server" />
            </div>
        </asp:Panel>
        <asp:Panel ID="pnlAdministrator" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeaderAdministrator" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblAdminPass" runat="server" />
                <telerik:RadTextBox ID="txtAdminPass" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbShowChars" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblName" runat="server" />
                <telerik:RadTextBox ID="txtName" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblEMail" runat="server" />
                <telerik:RadTextBox ID="txtEmail" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblMasterPass" runat="server" />
                <telerik:RadTextBox ID="tbMasterPass" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInitialPass" runat="server" />
                <telerik:RadTextBox ID="tbInitialPass" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbResyncFolders" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="chkAllowDelegateOpenStore" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbSimulateDelete" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="chkAllowFullAccessOpenStore" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblCompactDays" runat="server" />
                <telerik:RadNumericTextBox ID="NumCompactDays" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoCompactDays" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="chkAutoSyncAd2Contact" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblLastSync" runat="server" />
                <telerik:RadDatePicker ID="RadDatePicker1" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblIndexDbFormat" runat="server" />
                <telerik:RadComboBox ID="cboIndexDbFormat" runat="server">
                    <Items>
                        <telerik:RadComboBoxItem Text="Access" Value="ACCESS" />
                        <telerik:RadComboBoxItem Text="VistaDB" Value="VISTADB" />
                    </Items>
                </telerik:RadComboBox>
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblExtensionAttribut" runat="server" />
                <telerik:RadTextBox ID="tbextension" runat="server" />
            </div>
            <h3><telerik:RadLabel ID="gbAnotherDomain" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblOtherExchUser" runat="server" />
                <telerik:RadTextBox ID="tbOtherExchUser" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbAutodiscover" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblOtherExchPass" runat="server" />
                <telerik:RadTextBox ID="tbOtherExchPass" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblOtherExchDomain" runat="server" />
                <telerik:RadTextBox ID="tbOtherExchDomain" runat="server" />
            </div>
            <h3><telerik:RadLabel ID="gbOptimalLoad" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadButton ID="rbOpenStorageNormal" runat="server" ButtonType="ToggleButton" ToggleType="Radio" GroupName="OpenStorage" AutoPostBack="false" />
            </div>
            <div class="cfg-row">
                <telerik:RadButton ID="rbOpenStorageAsync" runat="server" ButtonType="ToggleButton" ToggleType="Radio" GroupName="OpenStorage" AutoPostBack="false" />
            </div>
            <div class="cfg-row">
                <telerik:RadButton ID="rbOpenStorageOnDemand" runat="server" ButtonType="ToggleButton" ToggleType="Radio" GroupName="OpenStorage" AutoPostBack="false" />
            </div>
        </asp:Panel>
        <asp:Panel ID="lblParameter" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeaderParameters" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblParamInfo1" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblParamInfo2" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblParamInfo3" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblParamInfo4" runat="server" />
                <telerik:RadTextBox ID="tbClpAdmin" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblParamInfo5" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblParamInfo6" runat="server" />
                <telerik:RadTextBox ID="tbClpUser" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblParamInfo7" runat="server" />
            </div>
        </asp:Panel>
        <asp:Panel ID="lblUsers" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeaderUsers" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblAlias" runat="server" />
                <telerik:RadComboBox ID="cboAlias" runat="server" AllowCustomText="true" />
            </div>
            <div class="cfg-row">
                <telerik:RadListView ID="lstUsers" runat="server" />
            </div>
        </asp:Panel>
        <asp:Panel ID="pnlReport" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeaderReport" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="chkSendLogsbyMail" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbReportOnlyIfErrors" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbAttachLogs" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lbleMailSrv" runat="server" />
                <telerik:RadTextBox ID="tbeMailSrv" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lbleMailSrvPort" runat="server" />
                <telerik:RadTextBox ID="tbeMailSrvPort" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbMailUseSSL" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lbleMailUsr" runat="server" />
                <telerik:RadTextBox ID="tbeMailUsr" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lbleMailPass" runat="server" />
                <telerik:RadTextBox ID="tbeMailPass" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lbleMailFrom" runat="server" />
                <telerik:RadTextBox ID="tbeMailFrom" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoMailFrom" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lbleMailTo" runat="server" />
                <telerik:RadTextBox ID="tbeMailTO" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoeMailTo" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lbleMailSubject" runat="server" />
                <telerik:RadTextBox ID="tbeMailSubject" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblInfoeMailSubject" runat="server" />
            </div>
        </asp:Panel>
        <asp:Panel ID="pnlLogin4eyes" runat="server" CssClass="cfg-section">
            <h3><telerik:RadLabel ID="pnlHeader4Eyes" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbActivate4Eyes" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadListView ID="RadListView1" runat="server" />
            </div>
        </asp:Panel>
        <%-- Licence and portal data: shown, not edited here (the portal and the provider tool set them). --%>
        <asp:Panel ID="pnlRegistration" runat="server" CssClass="cfg-section" Enabled="false">
            <h3><telerik:RadLabel ID="pnlHeaderRegistration" runat="server" /></h3>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblTextBoxName" runat="server" />
                <telerik:RadTextBox ID="TextBoxName" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblTextBoxUsers" runat="server" />
                <telerik:RadTextBox ID="TextBoxUsers" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblDateTimePicker1" runat="server" />
                <telerik:RadDatePicker ID="DateTimePicker1" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblNumericUpDown1" runat="server" />
                <telerik:RadNumericTextBox ID="NumericUpDown1" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblTextBoxSerial" runat="server" />
                <telerik:RadTextBox ID="TextBoxSerial" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbIsProviderLicense" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblProviderLicense" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblCustomerID" runat="server" />
                <telerik:RadTextBox ID="tbCustomerID" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadLabel ID="lblWebCode" runat="server" />
                <telerik:RadTextBox ID="tbWebCode" runat="server" />
            </div>
            <div class="cfg-row">
                <asp:Button ID="btConnectPortal" runat="server" Text="Connect" />
            </div>
            <div class="cfg-row">
                <asp:Button ID="btChangePortal" runat="server" Text="Change" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbIsCIPVerified" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbAllInsideCICloudPortal" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbUseOauth" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadCheckBox ID="cbLicenceFromCICloudPortal" runat="server" />
            </div>
            <div class="cfg-row">
                <telerik:RadButton ID="bcCmdlet" runat="server" ButtonType="ToggleButton" ToggleType="CheckBox" AutoPostBack="false" />
            </div>
        </asp:Panel>
</asp:Content>
