<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Professional.MyModules.ViewMyModules" %>
<%@ Register TagPrefix="dnn" Assembly="DotNetNuke" Namespace="DotNetNuke.Web.UI.WebControls" %>
<dnn:DorvatorGrid ID="grdMyModules" runat="server" />
