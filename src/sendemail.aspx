<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="sendemail.aspx.vb" Inherits="selfdestructcreate_sendemail" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<title>Send Self Destruct Message</title>
<asp:Literal ID="litHead" runat="server" />
<telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
<script type="text/javascript">
    function EmailSent() { alert('The email has been sent.'); Close_Window(); }
    function Close_Window() { window.close(); }
</script>
</telerik:RadCodeBlock>
</head>
<body>
<form id="form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadAjaxPanel ID="MainPanel" runat="server">
    <asp:Image ID="Image2" runat="server" AlternateText="" />
    <p><asp:Label ID="Label1" runat="server" Text="Send To:" />
        <telerik:RadComboBox ID="UserCombobox" runat="server" DataSourceID="SqlDataSource1" DataTextField="Name" DataValueField="EmailAddress" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="UserCombobox" ErrorMessage="Choose or type an email address." Text="*" /></p>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:PasswordstateConnectionString %>" ProviderName="<%$ ConnectionStrings:PasswordstateConnectionString.ProviderName %>"
        SelectCommand="SELECT CONCAT(FirstName, ' ', Surname) AS Name, EmailAddress FROM UserAccounts ORDER BY FirstName, Surname" />
    <p><asp:Label ID="Label3" runat="server" Text="Subject:" /> <asp:TextBox ID="EmailSubject" runat="server" Columns="80" /></p>
    <p><asp:Label ID="Label2" runat="server" Text="URL:" /> <asp:TextBox ID="SelfDestructURL" runat="server" />
        <span id="d_clip_button" runat="server" onclick="navigator.clipboard.writeText(document.getElementById('SelfDestructURL').value)">Copy</span></p>
    <telerik:RadEditor ID="RadEditor1" runat="server" />
    <asp:ValidationSummary ID="ValidationSummary1" runat="server" />
    <p><asp:LinkButton ID="SendEmailButton" runat="server" CssClass="stLink" Text="Send Email" />
        <asp:LinkButton ID="CloseButton" runat="server" CssClass="stLink" Text="Close" CausesValidation="false" /></p>
</telerik:RadAjaxPanel>
</form>
</body>
</html>
