<%@ Application Language="C#" Inherits="vbWebMailClient.Global" %>
