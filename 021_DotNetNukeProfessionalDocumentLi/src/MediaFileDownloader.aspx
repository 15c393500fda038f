<%@ Page Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.DocumentLibrary.MediaFileDownloaderPage" %>
