<%@ Control Language="C#" AutoEventWireup="false" Inherits="SyriVo.UserControls.kbalertz" %>
<asp:DataList id="lstKBAlerts" runat="server">
  <ItemTemplate><a href='<%# Eval("Link") %>'><%# Eval("Title") %></a></ItemTemplate>
</asp:DataList>
