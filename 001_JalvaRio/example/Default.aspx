<%@ Page Language="C#" %>
<%@ Register Assembly="JalvaRio" Namespace="JalvaRio" TagPrefix="jr" %>
<html>
<head><title>JalvaRio news scrollers</title></head>
<body>
  <form id="form1" runat="server">
    <h3>PageNews</h3>
    <jr:PageNews ID="pageNews" runat="server" NewsFile="news.xml" Width="300" Height="100"
      BackColor="#FFFFE0" BorderColor="Navy" Font-Names="Verdana" Font-Size="10pt"
      Speed="3" PageDelay="2000" TopMargin="5" LeftMargin="8" RightMargin="8" BottomMargin="5" />
    <h3>BasicNews</h3>
    <jr:BasicNews ID="basicNews" runat="server" Width="300" Height="80" BackColor="#E0F0FF"
      Speed="1" LeftMargin="6" NewsMessage="First line of the message.
Second line of the message." />
  </form>
</body>
</html>
