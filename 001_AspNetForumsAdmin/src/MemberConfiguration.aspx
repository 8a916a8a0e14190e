<%@ Page Language="C#" AutoEventWireup="false" Inherits="AspNetForums.Admin.MemberConfiguration" %>
<%@ Register TagPrefix="forums" Namespace="AspNetForums.Controls" Assembly="AspNetForums" %>
<html>
<head><title>Member settings</title></head>
<body>
<form runat="server">
  <h1>Member settings</h1>
  <p>Site domain <forums:DomainDropDownList id="ddlDomain" runat="server" /> <asp:Button id="btnSelectDomain" runat="server" /></p>
  <h2>Signatures</h2>
  <p>Allow signatures<asp:RadioButtonList id="optAllowSignatures" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="True">Yes</asp:ListItem><asp:ListItem Value="False">No</asp:ListItem></asp:RadioButtonList></p>
  <p>Show signatures<asp:RadioButtonList id="optEnableSignatures" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="True">Yes</asp:ListItem><asp:ListItem Value="False">No</asp:ListItem></asp:RadioButtonList></p>
  <p>Maximum signature length <asp:TextBox id="txtSignatureMaxLength" runat="server" /></p>
  <h2>Registration</h2>
  <p>Allow new users to register<asp:RadioButtonList id="optAllowNewUserRegistration" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="True">Yes</asp:ListItem><asp:ListItem Value="False">No</asp:ListItem></asp:RadioButtonList></p>
  <p>Account activation<asp:RadioButtonList id="optAccountActivation" runat="server" RepeatDirection="Horizontal"><asp:ListItem>Automatic</asp:ListItem><asp:ListItem>Email</asp:ListItem><asp:ListItem>AdminApproval</asp:ListItem></asp:RadioButtonList></p>
  <p>Password recovery<asp:RadioButtonList id="optPasswordRecovery" runat="server" RepeatDirection="Horizontal"><asp:ListItem>Reset</asp:ListItem><asp:ListItem>Email</asp:ListItem><asp:ListItem>Disabled</asp:ListItem></asp:RadioButtonList></p>
  <p>Password format<asp:DropDownList id="ddlPasswordFormat" runat="server"><asp:ListItem>ClearText</asp:ListItem><asp:ListItem>MD5Hash</asp:ListItem><asp:ListItem>Sha1Hash</asp:ListItem></asp:DropDownList></p>
  <p>Allow username change<asp:RadioButtonList id="optEnableUsernameChange" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="True">Yes</asp:ListItem><asp:ListItem Value="False">No</asp:ListItem></asp:RadioButtonList></p>
  <p>Allow login<asp:RadioButtonList id="optAllowLogin" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="True">Yes</asp:ListItem><asp:ListItem Value="False">No</asp:ListItem></asp:RadioButtonList></p>
  <p>New user moderation level <forums:ModerationLevelDropDownList id="ddlNewUserModerationLevel" runat="server" /></p>
  <p>Allow gender<asp:RadioButtonList id="optAllowGender" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="True">Yes</asp:ListItem><asp:ListItem Value="False">No</asp:ListItem></asp:RadioButtonList></p>
  <p>Posts for a custom title <asp:TextBox id="customtitles" runat="server" /></p>
  <h2>Avatars</h2>
  <p>Enable avatars<asp:RadioButtonList id="optEnableAvatars" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="True">Yes</asp:ListItem><asp:ListItem Value="False">No</asp:ListItem></asp:RadioButtonList></p>
  <p>Enable remote avatars<asp:RadioButtonList id="optEnableRemoteAvatars" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="True">Yes</asp:ListItem><asp:ListItem Value="False">No</asp:ListItem></asp:RadioButtonList></p>
  <p>Height <asp:TextBox id="txtAvatarHeight" runat="server" /> Width <asp:TextBox id="txtAvatarWidth" runat="server" /></p>
  <p>Uploaded avatars kept in <forums:AvatorDropDownList id="AvatorDropDownList1" runat="server" /></p>
  <p><asp:Button id="btnSave" runat="server" /> <asp:Button id="btnReset" runat="server" /></p>
</form>
</body>
</html>
