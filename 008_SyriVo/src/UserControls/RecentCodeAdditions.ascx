<%@ Control Language="C#" AutoEventWireup="false" Inherits="SyriVo.UserControls.RecentCodeAdditions" %>
<asp:Repeater id="lstArticles" runat="server">
  <ItemTemplate><p><a href='<%# Eval("url") %>'><%# Eval("title") %></a>: <%# StripCharacters((string)Eval("description")) %></p></ItemTemplate>
</asp:Repeater>
