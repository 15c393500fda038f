<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.SearchCrawler.SearchSpider.SearchSpiderSettings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.Web.UI.WebControls" Assembly="DotNetNuke" %>
<%@ Register TagPrefix="telerik" Namespace="Telerik.Web.UI" Assembly="Telerik.Web.UI" %>
<%@ Register TagPrefix="dnn" TagName="Label" Src="~/controls/LabelControl.ascx" %>
<div class="searchCrawlerAdmin">
    <asp:ValidationSummary ID="valSummary" runat="server" />
    <fieldset>
        <legend>Indexed URLs</legend>
        <asp:PlaceHolder ID="phPathContent" runat="server">
            <dnn:DorvatorGrid ID="dgUrls" runat="server">
                <MasterTableView DataKeyNames="UrlId">
                    <Columns>
                        <telerik:GridTemplateColumn UniqueName="imgEdit"><ItemTemplate><asp:ImageButton ID="cmdEdit" runat="server" CommandName="EditItem" ImageUrl="~/images/edit.gif" CausesValidation="false" /></ItemTemplate></telerik:GridTemplateColumn>
                        <telerik:GridTemplateColumn UniqueName="imgDelete"><ItemTemplate><asp:ImageButton ID="cmdDelete" runat="server" CommandName="DeleteItem" ImageUrl="~/images/delete.gif" CausesValidation="false" /></ItemTemplate></telerik:GridTemplateColumn>
                        <telerik:GridBoundColumn DataField="Url" HeaderText="Url" UniqueName="Url" />
                        <telerik:GridBoundColumn DataField="UrlActive" HeaderText="Active" UniqueName="UrlActive" />
                        <telerik:GridTemplateColumn UniqueName="DORVATORImp" HeaderText="Impersonation"><ItemTemplate><asp:CheckBox ID="chkImp" runat="server" Enabled="false" /></ItemTemplate></telerik:GridTemplateColumn>
                        <telerik:GridBoundColumn DataField="UrlDORVATORRole" HeaderText="Role" UniqueName="UrlDORVATORRole" />
                        <telerik:GridBoundColumn DataField="UrlSitemap" HeaderText="Sitemap" UniqueName="UrlSitemap" />
                    </Columns>
                </MasterTableView>
            </dnn:DorvatorGrid>
            <asp:LinkButton ID="cmdUrlAdd" runat="server" Text="Add URL" CausesValidation="false" />
        </asp:PlaceHolder>
        <div id="divEditPathContent" runat="server">
            <div><dnn:Label ID="plUrl" runat="server" ControlName="txtUrl" Text="URL:" />
                <asp:TextBox ID="txtUrl" runat="server" Columns="60" />
                <asp:RequiredFieldValidator ID="valUrl" runat="server" ControlToValidate="txtUrl" Display="Dynamic" ValidationGroup="url" ErrorMessage="Please enter a valid URL." /></div>
            <div><dnn:Label ID="plSitemapUrl" runat="server" ControlName="txtSitemapUrl" Text="Sitemap URL:" />
                <asp:TextBox ID="txtSitemapUrl" runat="server" Columns="60" />
                <asp:CustomValidator ID="valSitemapUrl" runat="server" Display="Dynamic" ValidationGroup="url" /></div>
            <div><dnn:Label ID="plUrlActive" runat="server" ControlName="chxUrlActive" Text="Active:" />
                <asp:CheckBox ID="chxUrlActive" runat="server" Checked="true" /></div>
            <div><dnn:Label ID="plDORVATORRoles" runat="server" ControlName="rblDORVATORRoles" Text="Crawl as role:" />
                <asp:RadioButtonList ID="rblDORVATORRoles" runat="server" /></div>
            <div id="divWinAuth" runat="server">
                <div><dnn:Label ID="plWindowsAuthentication" runat="server" ControlName="chxWindowsAuthentication" Text="Windows authentication:" />
                    <asp:CheckBox ID="chxWindowsAuthentication" runat="server" /></div>
                <div><dnn:Label ID="plWindowsDomain" runat="server" ControlName="txtWindowsDomain" Text="Domain:" />
                    <asp:TextBox ID="txtWindowsDomain" runat="server" /></div>
                <div><dnn:Label ID="plWindowsUser" runat="server" ControlName="txtWindowsUser" Text="User:" />
                    <asp:TextBox ID="txtWindowsUser" runat="server" /></div>
                <div><dnn:Label ID="plWindowsPassword" runat="server" ControlName="txtWindowsPassword" Text="Password:" />
                    <asp:TextBox ID="txtWindowsPassword" runat="server" TextMode="Password" /></div>
            </div>
            <asp:LinkButton ID="cmdUpdateUrlConfig" runat="server" Text="Save URL" ValidationGroup="url" />
            <asp:LinkButton ID="cmdCancelUrlConfig" runat="server" Text="Cancel" CausesValidation="false" />
        </div>
    </fieldset>
    <fieldset>
        <legend>Indexed directories</legend>
        <div id="divDirectoryRoot" runat="server"><dnn:Label ID="plDirectoryRootUrl" runat="server" ControlName="ddlDirectoryRootUrl" Text="Root URL:" />
            <asp:DropDownList ID="ddlDirectoryRootUrl" runat="server" /></div>
        <div><dnn:Label ID="plDirectoryAdd" runat="server" ControlName="ddlDirectoryAdd" Text="Directory:" />
            <asp:DropDownList ID="ddlDirectoryAdd" runat="server" />
            <asp:LinkButton ID="cmdDirectoryAdd" runat="server" Text="Add directory" ValidationGroup="dir" />
            <asp:RequiredFieldValidator ID="valDirectory" runat="server" ControlToValidate="ddlDirectoryAdd" Display="Dynamic" ValidationGroup="dir" ErrorMessage="Please choose a directory." /></div>
        <div><dnn:Label ID="plIndexedDirectories" runat="server" ControlName="lstDirectory" Text="Indexed directories:" />
            <asp:ListBox ID="lstDirectory" runat="server" Rows="5" />
            <asp:LinkButton ID="cmdDirectoryDelete" runat="server" Text="Remove directory" CausesValidation="false" /></div>
    </fieldset>
    <fieldset>
        <legend>File types</legend>
        <div><dnn:Label ID="plSearchSpiderOfficeDocuments" runat="server" ControlName="chkList" Text="Office documents:" />
            <asp:CheckBoxList ID="chkList" runat="server" /></div>
        <div><dnn:Label ID="plSearchSpiderPdf" runat="server" ControlName="chxPdf" Text="PDF documents:" />
            <asp:CheckBox ID="chxPdf" runat="server" />
            <div id="divPdfMsg" runat="server"><asp:Label ID="lbPdfMsg" runat="server" Text="PDF indexing needs bin/PDFBox-0.7.3.dll." /></div></div>
        <div><asp:TextBox ID="txtExcludedDocumentsAdd" runat="server" />
            <asp:LinkButton ID="cmdExcludedDocumentsAdd" runat="server" Text="Exclude extension" ValidationGroup="ext" />
            <asp:RequiredFieldValidator ID="valExcludedDocs" runat="server" ControlToValidate="txtExcludedDocumentsAdd" Display="Dynamic" ValidationGroup="ext" ErrorMessage="Please enter an extension." />
            <asp:ListBox ID="lstExcludedDocumentsList" runat="server" Rows="5" />
            <asp:LinkButton ID="cmdExcludedDocumentsDelete" runat="server" Text="Remove extension" CausesValidation="false" />
            <div id="divInvalidFormat" runat="server" visible="false"><asp:Label ID="ExcludedDocumentsInvalidFormat" runat="server" /></div></div>
    </fieldset>
    <fieldset id="fsDocumentLibrary" runat="server" visible="false">
        <legend>Document Library</legend>
        <dnn:Label ID="plEnableDL" runat="server" ControlName="chkEnableDL" Text="Index the Document Library:" />
        <asp:CheckBox ID="chkEnableDL" runat="server" />
    </fieldset>
    <fieldset>
        <legend>Index</legend>
        <div><dnn:Label ID="plSearchSpiderIndexPath" runat="server" ControlName="txtSearchSpiderIndexPath" Text="Index path:" />
            <asp:TextBox ID="txtSearchSpiderIndexPath" runat="server" Columns="60" />
            <asp:RequiredFieldValidator ID="valSearchIndexPath" runat="server" ControlToValidate="txtSearchSpiderIndexPath" Display="Dynamic" ErrorMessage="Please enter the index path." /></div>
        <div><dnn:Label ID="plSearchSpiderThreads" runat="server" ControlName="txtSearchSpiderThreads" Text="Threads:" />
            <asp:TextBox ID="txtSearchSpiderThreads" runat="server" Columns="3" /></div>
        <div><dnn:Label ID="plEncodingMode" runat="server" ControlName="ddlEncodingMode" Text="Encoding:" />
            <asp:DropDownList ID="ddlEncodingMode" runat="server" /></div>
        <div><dnn:Label ID="plAutoAddAlias" runat="server" ControlName="chkAutoAddAlias" Text="Add portal aliases:" />
            <asp:CheckBox ID="chkAutoAddAlias" runat="server" /></div>
    </fieldset>
    <fieldset>
        <legend>Duplicate URL patterns</legend>
        <div id="fsDupeAdd" runat="server">
            <dnn:DorvatorGrid ID="dgDuplicates" runat="server">
                <MasterTableView DataKeyNames="Descr">
                    <Columns>
                        <telerik:GridTemplateColumn UniqueName="imgEdit"><ItemTemplate><asp:ImageButton ID="cmdEdit" runat="server" CommandName="EditItem" ImageUrl="~/images/edit.gif" CausesValidation="false" /></ItemTemplate></telerik:GridTemplateColumn>
                        <telerik:GridTemplateColumn UniqueName="imgDelete"><ItemTemplate><asp:ImageButton ID="cmdDelete" runat="server" CommandName="DeleteItem" ImageUrl="~/images/delete.gif" CausesValidation="false" /></ItemTemplate></telerik:GridTemplateColumn>
                        <telerik:GridBoundColumn DataField="Descr" HeaderText="Description" UniqueName="Descr" />
                        <telerik:GridBoundColumn DataField="DuplicatePattern_Text" HeaderText="Pattern" UniqueName="DuplicatePattern_Text" />
                    </Columns>
                </MasterTableView>
            </dnn:DorvatorGrid>
            <asp:LinkButton ID="cmdDupAdd" runat="server" Text="Add pattern" CausesValidation="false" />
        </div>
        <div id="fsDupeConfig" runat="server">
            <div><dnn:Label ID="plDupDescr" runat="server" ControlName="txtDupDescr" Text="Description:" />
                <input type="hidden" id="hidDupDescr" runat="server" />
                <asp:TextBox ID="txtDupDescr" runat="server" />
                <asp:RequiredFieldValidator ID="valDupeDesc" runat="server" ControlToValidate="txtDupDescr" Display="Dynamic" ValidationGroup="dup" ErrorMessage="Please enter a description." /></div>
            <div><dnn:Label ID="plDupRegex" runat="server" ControlName="txtDupRegex" Text="Regular expression:" />
                <asp:TextBox ID="txtDupRegex" runat="server" Columns="60" />
                <asp:RequiredFieldValidator ID="valDupeRegex" runat="server" ControlToValidate="txtDupRegex" Display="Dynamic" ValidationGroup="dup" ErrorMessage="Please enter a pattern." />
                <asp:CustomValidator ID="valDup" runat="server" Display="Dynamic" ValidationGroup="dup" /></div>
            <ul>
                <li id="liSaveDupe" runat="server"><asp:LinkButton ID="cmdSaveDupConfig" runat="server" Text="Save pattern" ValidationGroup="dup" /></li>
                <li id="liUpdateDupe" runat="server"><asp:LinkButton ID="cmdUpdateDupConfig" runat="server" Text="Update pattern" ValidationGroup="dup" /></li>
                <li><asp:LinkButton ID="cmdCancelDupConfig" runat="server" Text="Cancel" CausesValidation="false" /></li>
            </ul>
        </div>
    </fieldset>
    <ul id="ulActions" runat="server">
        <li><asp:LinkButton ID="cmdUpdate" runat="server" Text="Update" /></li>
    </ul>
</div>
