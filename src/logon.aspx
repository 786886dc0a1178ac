<%@ Page Language="C#" AutoEventWireup="false" Inherits="GALVENO.Archive.LogonPage" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Sign in</title>
    <style>
        body { font-family: sans-serif; font-size: 14px; }
        .login-box { width: 340px; margin: 60px auto; padding: 16px; border: 1px solid #bbb; }
        .login-box input[type=text], .login-box input[type=password] { width: 100%; box-sizing: border-box; margin: 4px 0; }
        .RadContextMenu { background: #fff; border: 1px solid #888; padding: 2px; }
        .RadContextMenu ul { list-style: none; margin: 0; padding: 0; }
        .RadContextMenu a { display: block; padding: 2px 8px; }
        .rmSprite a:before { content: "\2713  "; }
        .copyright { font-size: 11px; color: #666; }
    </style>
</head>
<body>
    <form id="form1" runat="server" defaultbutton="btnLogin">
        <telerik:RadAjaxLoadingPanel ID="RadAjaxLoadingPanel1" runat="server" />
        <telerik:RadAjaxPanel ID="RadAjaxPanel1" runat="server" CssClass="login-box">
            <h2><asp:Literal ID="lblHeader" runat="server" /></h2>
            <asp:ValidationSummary runat="server" />

            <asp:Panel ID="pnlDefault" runat="server">
                <asp:Panel ID="pnlEmail" runat="server">
                    <telerik:RadTextBox ID="txtEmail" runat="server" />
                    <asp:RegularExpressionValidator ID="EmailFieldValidator" runat="server" ControlToValidate="txtEmail" Display="Dynamic"
                        ValidationExpression="^[^@\s]+@[^@\s]+\.[^@\s]+$" ErrorMessage="Please enter a valid email address." />
                </asp:Panel>
                <telerik:RadTextBox ID="txtUser" runat="server" />
                <telerik:RadTextBox ID="txtPass" runat="server" TextMode="Password" />
                <asp:RequiredFieldValidator ID="PasswordRequiredFieldValidator" runat="server" ControlToValidate="txtPass" Display="Dynamic"
                    ErrorMessage="Please enter the password." />

                <asp:Panel ID="pnlRememberMe" runat="server">
                    <telerik:RadCheckBox ID="chkRememberMe" runat="server" OnCheckedChanged="ChkRememberMe_CheckedChanged" />
                </asp:Panel>

                <asp:Panel ID="pnlLoginOptions" runat="server">
                    <telerik:RadButton ID="btnLoginOptions" runat="server" Text="⋯" CausesValidation="false" UseSubmitBehavior="false" OnClientClick="$find('ctxmLoginOptions').show(event); return false;" />
                    <telerik:RadContextMenu ID="ctxmLoginOptions" runat="server" ClientIDMode="Static">
                        <Items>
                            <telerik:RadMenuItem Text="Show email address" NavigateUrl="?showemail=true" />
                        </Items>
                    </telerik:RadContextMenu>
                </asp:Panel>

                <telerik:RadButton ID="btnLogin" runat="server" />
            </asp:Panel>

            <%-- After the sign-in form, so Enter in a text box submits btnLogin, the first submit button. --%>
            <asp:Panel ID="pnlMicrosoftLogon" runat="server">
                <p><telerik:RadLabel ID="lblOr" runat="server" /></p>
                <telerik:RadButton ID="btnMicrosoftAccount" runat="server" CausesValidation="false" />
            </asp:Panel>

            <p class="copyright"><asp:Literal ID="lblCopyright" runat="server" /></p>
        </telerik:RadAjaxPanel>
    </form>
</body>
</html>
