<%@ Page Language="C#" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="kbalertz" Src="UserControls/kbalertz.ascx" %>
<%@ Register TagPrefix="uc" TagName="RecentCodeAdditions" Src="UserControls/RecentCodeAdditions.ascx" %>
<%@ Register TagPrefix="uc" TagName="NewsItems" Src="Web/NewsItems.ascx" %>
<html><head><title>SyriVo</title></head><body>
<uc:NewsItems runat="server" URL="http://localhost:8095/news.xml" CacheDuration="1" HeadlineDelay="3000" />
<uc:kbalertz runat="server" />
<uc:RecentCodeAdditions runat="server" />
</body></html>
