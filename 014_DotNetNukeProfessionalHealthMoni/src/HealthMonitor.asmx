<%@ WebService Language="C#" Class="DotNetNuke.Professional.HealthMonitoring.HealthMonitor, DotNetNuke.Professional.HealthMonitoring" %>
