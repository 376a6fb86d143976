<%@ Control Language="C#" AutoEventWireup="false" Inherits="PageTemplate.KBAlertz" %>
<asp:DataList id="lstKBAlerts" runat="server">
  <ItemTemplate><a href='<%# Eval("Link") %>'><%# Eval("Title") %></a></ItemTemplate>
</asp:DataList>
