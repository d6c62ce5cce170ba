<%@ Page Language="C#" AutoEventWireup="false" Inherits="Pages.ShopDefault" %>
