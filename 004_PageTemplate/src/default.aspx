<%@ Page Language="C#" AutoEventWireup="false" Inherits="PageTemplate._Default" %>
<%@ Register TagPrefix="uc" TagName="KBAlertz" Src="KBAlertz.ascx" %>
<%@ Register TagPrefix="uc" TagName="RecentCodeAdditions" Src="RecentCodeAdditions.ascx" %>
<%@ Register TagPrefix="uc" TagName="NewsItems" Src="NewsItems.ascx" %>
<uc:NewsItems runat="server" URL="http://localhost:8095/news.xml" CacheDuration="1" HeadlineDelay="3000" />
<uc:KBAlertz runat="server" />
<uc:RecentCodeAdditions runat="server" />
