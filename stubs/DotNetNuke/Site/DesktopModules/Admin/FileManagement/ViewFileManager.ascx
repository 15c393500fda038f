<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Modules.Admin.FileManagement.ViewFileManager" %>
<asp:Label ID="lblMessage" runat="server" CssClass="fileMessage" EnableViewState="false" />
<fieldset>
    <legend>Folder mapping</legend>
    <asp:DropDownList ID="ddlMapping" runat="server" AutoPostBack="true" DataTextField="MappingName" DataValueField="FolderMappingID" />
    <div><label>Access Key ID</label> <asp:TextBox ID="txtAccessKeyId" runat="server" /></div>
    <div><label>Secret Access Key</label> <asp:TextBox ID="txtSecretAccessKey" runat="server" /></div>
    <div><label>Bucket</label> <asp:TextBox ID="txtBucket" runat="server" /></div>
    <div><label>Protocol</label> <asp:TextBox ID="txtProtocol" runat="server" /></div>
    <div><label>Service URL</label> <asp:TextBox ID="txtServiceUrl" runat="server" /></div>
    <asp:LinkButton ID="cmdSaveSettings" runat="server" Text="Save Settings" />
</fieldset>
<h3>Folder <asp:Label ID="lblFolder" runat="server" /></h3>
<asp:Repeater ID="rptFolders" runat="server">
    <ItemTemplate><div class="folder"><a href="<%# FolderUrl((DotNetNuke.Services.FileSystem.IFolderInfo) Container.DataItem) %>"><%# Server.HtmlEncode(((DotNetNuke.Services.FileSystem.IFolderInfo) Container.DataItem).FolderPath) %></a></div></ItemTemplate>
</asp:Repeater>
<table class="files">
<asp:Repeater ID="rptFiles" runat="server">
    <ItemTemplate>
        <tr class="file">
            <td class="name"><%# Server.HtmlEncode((string) Eval("FileName")) %></td>
            <td class="size"><%# Eval("Size") %></td>
            <td class="modified"><%# Eval("LastModificationTime", "{0:u}") %></td>
            <td><a class="url" href="<%# Eval("Url") %>">Download</a> <a class="stream" href="<%# Eval("StreamUrl") %>">Read</a></td>
            <td><asp:TextBox ID="txtNewName" runat="server" /> <asp:LinkButton ID="cmdRename" runat="server" Text="Rename" CommandName="Rename" CommandArgument='<%# Eval("FileName") %>' />
                <asp:LinkButton ID="cmdDelete" runat="server" Text="Delete" CommandName="Delete" CommandArgument='<%# Eval("FileName") %>' /></td>
        </tr>
    </ItemTemplate>
</asp:Repeater>
</table>
<div><label>New Folder</label> <asp:TextBox ID="txtNewFolder" runat="server" /> <asp:LinkButton ID="cmdAddFolder" runat="server" Text="Add Folder" /></div>
<div><label>Upload</label> <asp:FileUpload ID="fileUpload" runat="server" /> <asp:LinkButton ID="cmdUpload" runat="server" Text="Upload" /></div>
<div><label>Rename Folder</label> <asp:TextBox ID="txtFolderName" runat="server" /> <asp:LinkButton ID="cmdRenameFolder" runat="server" Text="Rename Folder" />
    <asp:LinkButton ID="cmdDeleteFolder" runat="server" Text="Delete Folder" /></div>
<div><label>File Exists?</label> <asp:TextBox ID="txtCheckFile" runat="server" /> <asp:LinkButton ID="cmdCheckFile" runat="server" Text="Check" /></div>
