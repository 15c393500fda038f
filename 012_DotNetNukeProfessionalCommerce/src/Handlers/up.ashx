<%@ WebHandler Language="C#" Class="DotNetNuke.Professional.Commerce.Handlers.up" %>
