<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.DocumentLibrary.EditCategory" %>
<%@ Register TagPrefix="Anthem" Namespace="DotNetNuke.Professional.Anthem" Assembly="DotNetNuke.Professional.Anthem" %>
<div id="divEditCategory" runat="server" class="dlPane" style="display:none">
<Anthem:Panel ID="pnlDL" runat="server">
  <div class="Head"><asp:Label ID="lblTitle" runat="server" /></div>
  <fieldset><legend><asp:Literal ID="CategoryGeneralSettings" runat="server" /></legend>
    <div class="dlRow"><asp:Label ID="CategoryName" runat="server" CssClass="SubHead" /> <asp:Label ID="CategoryNameHelp" runat="server" CssClass="Help" /> <asp:TextBox ID="txtCategoryName" runat="server" /></div>
    <div class="dlRow"><asp:Label ID="CategoryParent" runat="server" CssClass="SubHead" /> <asp:Label ID="CategoryParentHelp" runat="server" CssClass="Help" />
      <asp:DropDownList ID="cboCategoryParent" runat="server" DataTextField="CategoryName" DataValueField="CategoryId" /></div>
  </fieldset>
  <fieldset><legend><asp:Literal ID="CategoryDirectViewSettings" runat="server" /></legend>
    <div class="dlRow"><asp:Label ID="CategoryDirectView" runat="server" CssClass="SubHead" /> <asp:Label ID="CategoryDirectViewHelp" runat="server" CssClass="Help" /> <asp:CheckBox ID="chxCategoryDirectView" runat="server" /></div>
    <div class="dlRow"><asp:Label ID="CategoryDirectKey" runat="server" CssClass="SubHead" /> <asp:Label ID="CategoryDirectKeyHelp" runat="server" CssClass="Help" /> <asp:TextBox ID="txtCategoryDirectKey" runat="server" /></div>
    <div class="dlRow"><asp:Label ID="CategoryDirectUrl" runat="server" CssClass="SubHead" /> <asp:Label ID="CategoryDirectUrlHelp" runat="server" CssClass="Help" /> <asp:TextBox ID="txtCategoryDirectUrl" runat="server" ReadOnly="true" /></div>
  </fieldset>
  <asp:Panel ID="pnSecuritySettings" runat="server">
  <fieldset><legend><asp:Literal ID="CategorySecuritySettings" runat="server" /></legend>
    <div class="dlRow"><asp:Label ID="SecurityInherit" runat="server" CssClass="SubHead" /> <asp:Label ID="SecurityInheritHelp" runat="server" CssClass="Help" /> <asp:CheckBox ID="chxSecurityInherit" runat="server" /></div>
    <asp:Panel ID="pnlSecurity" runat="server">
      <asp:Repeater ID="repSecurity" runat="server" OnItemDataBound="repSecurity_ItemDataBound">
        <HeaderTemplate><table class="dlSecurity"><tr><th><asp:Label ID="lblRole" runat="server" /></th><th><asp:Label ID="lblView" runat="server" /></th><th><asp:Label ID="lblAdd" runat="server" /></th><th><asp:Label ID="lblEdit" runat="server" /></th><th><asp:Label ID="lblDelete" runat="server" /></th><th><asp:Label ID="lblChangeSecurity" runat="server" /></th></tr></HeaderTemplate>
        <ItemTemplate><tr>
          <td><input type="hidden" id="hidDORVATORRoleName" runat="server" value='<%# Eval("DORVATORRoleName") %>' /><%# Eval("DORVATORRoleName") %></td>
          <td><asp:CheckBox ID="chxView" runat="server" Checked='<%# Eval("View") %>' /></td>
          <td><asp:CheckBox ID="chxAdd" runat="server" Checked='<%# Eval("Add") %>' /></td>
          <td><asp:CheckBox ID="chxEdit" runat="server" Checked='<%# Eval("Edit") %>' /></td>
          <td><asp:CheckBox ID="chxDelete" runat="server" Checked='<%# Eval("Delete") %>' /></td>
          <td><asp:CheckBox ID="chxChangeSecurity" runat="server" Checked='<%# Eval("ChangeSecurity") %>' /></td>
        </tr></ItemTemplate>
        <FooterTemplate></table></FooterTemplate>
      </asp:Repeater>
    </asp:Panel>
  </fieldset>
  </asp:Panel>
  <div class="dlCommands">
    <Anthem:LinkButton ID="cmdUpdate" runat="server" CssClass="CommandButton" OnClick="cmdUpdate_Click" />
    <Anthem:LinkButton ID="cmdCancel" runat="server" CssClass="CommandButton" OnClick="cmdCancel_Click" />
    <Anthem:LinkButton ID="cmdDelete" runat="server" CssClass="CommandButton" OnClick="cmdDelete_Click" />
  </div>
</Anthem:Panel>
</div>
