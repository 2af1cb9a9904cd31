/*
 * Unit tests of the news controls' rules that need no web server. They check how ParseText turns
 * text into a script string, how settings outside their range fall back to defaults, and what the
 * designer shows at design time. The designer test builds its designer by hand, because the usual
 * way of making and initializing one is not available on Mono.
 */
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Reflection.Emit;
using System.Runtime.Serialization;
using System.Web.UI.WebControls;
using Xunit;

namespace JalvaRio.Tests
{
  public class RulesTests
  {
    [Fact]
    public void ParseTextMakesAScriptStringOfHtml()
    {
      PageNews news = new PageNews();
      // Each pair of spaces becomes a space and &nbsp;, and each line ends in <br>. For example,
      // "a  b" gives "a &nbsp;b", four spaces give " &nbsp; &nbsp;", and empty text gives no <br>
      // at all.
      Assert.Equal("a &nbsp;b &nbsp; &nbsp;c<br>", news.ParseText("a  b    c", true));
      // With true, tags are kept and quotes get a backslash. With false, as on the last line, tags
      // and quotes are HTML-encoded and the backslash goes before &quot;.
      Assert.Equal("say \\\"<b>hi</b>\\\"<br>", news.ParseText("say \"<b>hi</b>\"", true));
      Assert.Equal("one<br>two<br>", news.ParseText("one\ntwo", true));
      Assert.Equal("", news.ParseText("", true));
      Assert.Equal("\\&quot;&lt;b&gt;hi&lt;/b&gt;\\&quot;<br>", news.ParseText("\"<b>hi</b>\"", false));
    }

    [Fact]
    public void OutOfRangeSettingsFallBackToTheirDefaults()
    {
      // The highest Speed, 30, and the lowest PageDelay, 1, are kept. One step outside gives
      // PageDelay 3000, and Speed 5 for PageNews but 2 for BasicNews.
      PageNews news = new PageNews { Speed = 30, PageDelay = 1 };
      Assert.Equal(30, news.Speed);
      Assert.Equal(1, news.PageDelay);
      news.Speed = 31;
      news.PageDelay = 0;
      Assert.Equal(5, news.Speed);
      Assert.Equal(3000, news.PageDelay);

      BasicNews basic = new BasicNews { Speed = 31 };
      Assert.Equal(2, basic.Speed);

      // A margin of 0 is kept, while -1 falls back to 3 pixels.
      news.TopMargin = Unit.Pixel(0);
      news.LeftMargin = Unit.Pixel(-1);
      news.RightMargin = Unit.Pixel(-1);
      news.BottomMargin = Unit.Pixel(-1);
      Assert.Equal(Unit.Pixel(0), news.TopMargin);
      Assert.Equal(Unit.Pixel(3), news.LeftMargin);
      Assert.Equal(Unit.Pixel(3), news.RightMargin);
      Assert.Equal(Unit.Pixel(3), news.BottomMargin);
    }

    [Fact]
    public void DesignTimePreviewShowsUniqueIdInTheControlsStyle()
    {
      PageNews news = new PageNews { ID = "news1", BackColor = Color.Red, Width = Unit.Pixel(250) };
      // Mono's HtmlControlDesigner constructor and ControlDesigner.Initialize only throw
      // NotImplementedException, so the designer is made without them and gets its component
      // from ComponentDesigner.Initialize, the part of a designer host's Initialize that Mono has.
      MainNewsScrollerDesigner designer =
        (MainNewsScrollerDesigner)FormatterServices.GetUninitializedObject(typeof(MainNewsScrollerDesigner));
      // A call through reflection would dispatch virtually to the override that throws. The
      // emitted OpCodes.Call instead runs ComponentDesigner's own Initialize, and the final true
      // lets the method skip visibility checks on the types it touches.
      DynamicMethod initialize = new DynamicMethod("Initialize", null,
        new[] { typeof(ComponentDesigner), typeof(IComponent) }, typeof(RulesTests).Module, true);
      ILGenerator il = initialize.GetILGenerator();
      il.Emit(OpCodes.Ldarg_0);
      il.Emit(OpCodes.Ldarg_1);
      il.Emit(OpCodes.Call, typeof(ComponentDesigner).GetMethod("Initialize"));
      il.Emit(OpCodes.Ret);
      initialize.Invoke(null, new object[] { designer, news });
      string html = designer.GetDesignTimeHtml();
      // Border and height appear although the test never set them. Line breaks and tabs are
      // stripped before the exact comparison.
      Assert.Equal("<div style=\"background-color:Red;border-width:1px;border-style:Solid;height:100px;width:250px;\">news1</div>",
        html.Replace("\n", "").Replace("\t", ""));
    }
  }
}
