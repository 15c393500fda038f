<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.SearchCrawler.SearchResults.SearchResultsSettings" %>
<%@ Register TagPrefix="dnn" TagName="Label" Src="~/controls/LabelControl.ascx" %>
<div class="searchResultsSettings">
    <div><dnn:Label ID="plShowOnSearch" runat="server" ControlName="chkShowOnSearch" Text="Show only on search:" />
        <asp:CheckBox ID="chkShowOnSearch" runat="server" /></div>
    <div><dnn:Label ID="plSearchByRole" runat="server" ControlName="chxSearchByRole" Text="Search by role:" />
        <asp:CheckBox ID="chxSearchByRole" runat="server" /></div>
    <div><dnn:Label ID="plSearchScope" runat="server" ControlName="lsbSearchScope" Text="Search scope:" />
        <asp:ListBox ID="lsbSearchScope" runat="server" SelectionMode="Multiple" Rows="6" />
        <asp:CustomValidator ID="valSearchScope" runat="server" Display="Dynamic" OnServerValidate="valSearchScope_ServerValidate" ErrorMessage="Please choose at least one scope." /></div>
    <div><dnn:Label ID="plResultsPerPage" runat="server" ControlName="txtResultsPerPage" Text="Results per page:" />
        <asp:TextBox ID="txtResultsPerPage" runat="server" Columns="4" /></div>
    <div><dnn:Label ID="plTitleLength" runat="server" ControlName="txtTitleLength" Text="Title length:" />
        <asp:TextBox ID="txtTitleLength" runat="server" Columns="4" /></div>
    <div><dnn:Label ID="plTitleLinkTarget" runat="server" ControlName="ddlTitleLinkTarget" Text="Link target:" />
        <asp:DropDownList ID="ddlTitleLinkTarget" runat="server" /></div>
    <div><dnn:Label ID="plDescriptionFragments" runat="server" ControlName="txtDescriptionFragments" Text="Fragments:" />
        <asp:TextBox ID="txtDescriptionFragments" runat="server" Columns="4" /></div>
    <div><dnn:Label ID="plDescriptionHide" runat="server" ControlName="chkDescriptionHide" Text="Hide fragments:" />
        <asp:CheckBox ID="chkDescriptionHide" runat="server" /></div>
</div>
