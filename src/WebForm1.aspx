<%@ Page Language="C#" AutoEventWireup="false" Inherits="VB.WebForm1" %>
<html><body><form id="Form1" method="post" runat="server"></form></body></html>
