<%@ Page Language="C#" AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.PelveZo.Request" %>
