<%@ WebHandler Language="C#" Class="DotNetNuke.Professional.Commerce.Handlers.adminhelper" %>
