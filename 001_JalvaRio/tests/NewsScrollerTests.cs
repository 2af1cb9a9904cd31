/*
 * Integration tests that fetch pages from the copy of the example site that SiteHost serves and
 * look for the script and markup the news controls write into them. xUnit makes one SiteHost for
 * all tests of the class, so the site starts only once. Files a test writes into SiteDir, such as
 * empty.xml and bad.xml, stay there for the tests that follow. File.aspx, which SiteHost adds,
 * loads whatever news file its query string names.
 */
using System.IO;
using System.Net;
using System.Web.UI.WebControls;
using Xunit;

namespace JalvaRio.Tests
{
  public class NewsScrollerTests : IClassFixture<SiteHost>
  {
    private readonly SiteHost site;

    public NewsScrollerTests(SiteHost site)
    {
      this.site = site;
    }

    [Fact]
    public void PageNewsScriptsEachNewsItemAndSizesThePagesToTheFrameLessMargins()
    {
      string html = site.Get("Default.aspx");
      Assert.Contains("nma_pageNews[0]=\"The news scroller shows one item a page", html);
      // Each item becomes one entry of a script array named after the control's ID, with its line
      // ends turned into <br>; the third item is index 2.
      Assert.Contains("nma_pageNews[2]=\"After the last item the scroller starts again with the first one.<br>\";", html);
      // Width 300 less margins 8 and 8, height 100 less margins 5 and 5.
      Assert.Contains("<div id='ns1_pageNews' style=\"left:0px; width:284px;top:90px;height:90px;", html);
      Assert.Contains("<div id='ns2_pageNews'", html);
      Assert.Contains("loadScrollpageNews();", html);
    }

    [Fact]
    public void PageNewsShowsItsMessageForAMissingOrEmptyFile()
    {
      // File.aspx names its control news, so the array here is nma_news. A file that does not
      // exist still gives a page, with the message as its only item.
      Assert.Contains("nma_news[0]=\"Cannot open the specified News Collection file", site.Get("File.aspx?file=missing.xml"));
      File.WriteAllText(Path.Combine(site.SiteDir, "empty.xml"), "<NewsCollection></NewsCollection>");
      Assert.Contains("nma_news[0]=\"No news found in specified news collection file.<br>\";", site.Get("File.aspx?file=empty.xml"));
    }

    [Fact]
    public void PageNewsRaisesHttpExceptionOnMalformedXml()
    {
      File.WriteAllText(Path.Combine(site.SiteDir, "bad.xml"), "<NewsCollection><News>open");
      // A server error reaches the test as a WebException from WebClient, whose Response still
      // holds the status code and the error page.
      WebException error = Assert.Throws<WebException>(() => site.Get("File.aspx?file=bad.xml"));
      HttpWebResponse response = (HttpWebResponse)error.Response;
      Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode);
      using (StreamReader reader = new StreamReader(response.GetResponseStream()))
      {
        string body = reader.ReadToEnd();
        Assert.Contains("System.Web.HttpException", body);
        Assert.Contains("NewsScroller_parse_error", body);
      }
    }

    [Fact]
    public void BasicNewsWritesItsMessageAndStopsUnderTheMouse()
    {
      string html = site.Get("Default.aspx");
      Assert.Contains("onmouseover=\"spd_basicNews=0\" onmouseout=\"spd_basicNews=1\"", html);
      Assert.Contains("innerHTML=\"First line of the message.<br>Second line of the message.<br>\";", html);
      Assert.Contains("su_basicNews();", html);
      // The top keeps its unit, so the message scrolls in standards mode too.
      Assert.Contains("-parseInt(spd_basicNews)+\"px\";", html);

      BasicNews basic = new BasicNews { NewsMessage = "say \"hi\"" };
      // Writing the property's own value back must return the text unchanged, quotes included.
      basic.NewsMessage = basic.NewsMessage;
      Assert.Equal("say \"hi\"", basic.NewsMessage);
    }

    [Fact]
    public void FrameTakesTheControlsStyle()
    {
      string html = site.Get("Default.aspx");
      // The comparison is exact, so the order of the style entries matters as much as their
      // values.
      Assert.Contains("<div Id=\"pageNews\" style=\"position:relative;height:100px;width:300px;background-color:LightYellow;border-color:Navy;border-width:1px;font-family:Verdana;font-size:10pt;border-style:Solid;overflow:hidden;\">", html);
    }
  }
}
