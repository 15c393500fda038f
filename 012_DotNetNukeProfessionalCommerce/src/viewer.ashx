<%@ WebHandler Language="C#" Class="DotNetNuke.Professional.Commerce.viewer" %>
