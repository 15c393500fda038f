<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.SearchCrawler.SearchResults.SearchResults" %>
<div class="searchResults">
    <asp:Label ID="lblHeaderSummary" runat="server" CssClass="scrSummary" />
    <asp:Label ID="lblErrorMessage" runat="server" CssClass="scrError" Visible="false" />
    <asp:Label ID="lblMessage" runat="server" CssClass="scrMessage" Visible="false" />
    <asp:Repeater ID="rptResults" runat="server" DataSource='<%# Results %>'>
        <HeaderTemplate><ol class="scrResults"></HeaderTemplate>
        <ItemTemplate>
            <li class="scrResult">
                <a class="scrTitle" href='<%# Eval("path") %>' target='<%# Eval("target") %>'><%# Eval("title") %></a>
                <span class="scrRelevance"><%# Eval("relevance") %></span>
                <asp:Image ID="imgThumbnail" runat="server" ImageUrl='<%# Eval("thumbnail") %>' Visible='<%# Eval("thumbnail").ToString() != "" %>' />
                <div class="scrSample"><%# Eval("sample") %></div>
                <div class="scrPath"><%# Eval("path") %></div>
            </li>
        </ItemTemplate>
        <FooterTemplate></ol></FooterTemplate>
    </asp:Repeater>
    <asp:Label ID="lblResultsNavigation" runat="server" />
    <asp:Repeater ID="rptResultsNavigation" runat="server" DataSource='<%# Paging %>'>
        <HeaderTemplate><div class="scrPaging"></HeaderTemplate>
        <ItemTemplate><%# Eval("html") %> </ItemTemplate>
        <FooterTemplate></div></FooterTemplate>
    </asp:Repeater>
</div>
