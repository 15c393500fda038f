<%@ WebService Language="C#" Class="LicenseServer.LicenseQueryService, LicenseServer" %>
