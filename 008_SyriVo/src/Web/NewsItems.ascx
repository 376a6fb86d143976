<%@ Control Language="C#" AutoEventWireup="false" Inherits="SyriVo.Web.NewsItems" %>
<a id="headline"></a>
<script type="text/javascript">
var news = [<asp:PlaceHolder id="phArrayContents" runat="server" />], next = 0;
function showHeadline() {
  if (news.length == 0) return;
  var link = document.getElementById("headline");
  link.href = news[next];
  link.innerHTML = news[next + 1];
  next = (next + 2) % news.length;
  setTimeout(showHeadline, <asp:PlaceHolder id="phHeadlineDelay" runat="server" />);
}
showHeadline();
</script>
