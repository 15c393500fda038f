<%@ WebHandler Language="C#" Class="PayPalStandIn.WebScr" %>
