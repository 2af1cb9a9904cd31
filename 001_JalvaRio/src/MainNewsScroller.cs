/*
 * Server controls that render a scrolling news box as an outer div, inner news divs and a script
 * block written after the closing div. The abstract base writes the frame div with inline CSS
 * built from its style properties, then calls the subclass for the inner divs and for the script.
 * OnPreRender calls BuildInstanceVariable, which derives the client element, variable and function
 * names from UniqueID; BuildFrame, BuildNewsItem and BuildClientScript all read those names during
 * Render, so they must already exist. PageNews reads items from an XML file and alternates two
 * absolutely positioned divs, while BasicNews moves one message in one div.
 */
using System;
using System.Text;
using System.Xml;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.Design;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Collections;
using System.ComponentModel;
using System.Security.Permissions;

namespace JalvaRio
{
	/// <summary>
	/// Abstract base for both scrollers; it owns the frame markup and the four item margins, and
	/// subclasses supply the names, inner divs and script.
	/// </summary>
	[ToolboxData("<{0}:MainNewsScroller runat=server></{0}:MainNewsScroller>")]
	[Designer("JalvaRio.MainNewsScrollerDesigner")]
	public abstract class MainNewsScroller : WebControl
	{
    #region Constant
		/// <summary>
		/// Default frame size in pixels, plus margin strings that Unit.Parse reads as 3px.
		/// </summary>
		private const int defIntHeight = 100;
		private const int defIntWidth = 300;
		private const string defStrTopMargin = "3";
		private const string defStrLeftMargin = "3";
		private const string defStrRightMargin = "3";
		private const string defStrBottomMargin = "3";
    #endregion

    #region Design time Property
		[Category("Appearance")]
    [DefaultValue("")]
		[Editor("System.Web.UI.Design.ImageUrlEditor, System.Design, Version=1.0.5000.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", typeof(UITypeEditor))]
		[Bindable(true)]
		[Description("The Background Image of News Message Panel")]
		public virtual string BackImageUrl
		{
			get
			{
				// An unset background image reads as an empty string, which BuildFrame and the
				// subclasses use to skip the background-image and background-color rules.
				object url = ViewState["BackImageUrl"];
				return (url == null) ? string.Empty : (string) url;
			}
			set
			{
				ViewState["BackImageUrl"] = value;
			}

		}

		/// <summary>
		/// Margins are plain fields rather than ViewState entries; the constructor sets each one to
		/// 3px.
		/// </summary>
		private Unit untTopMargin;
    [Category("Layout")]
    [DefaultValue(typeof(Unit), defStrTopMargin)]
		[Bindable(true)]
		[Description("News Item Top Margin")]
		public Unit TopMargin
		{
			get
			{
        return untTopMargin;
			}
			set
			{
        // Negative values fall back to the 3px default, and zero is kept; for example
        // Unit.Pixel(-2) is stored as 3px.
        untTopMargin = (value.Value >= 0) ? value : Unit.Parse(defStrTopMargin);
			}
		}

		private Unit untLeftMargin;
    [Category("Layout")]
    [DefaultValue(typeof(Unit), defStrLeftMargin)]
		[Bindable(true)]
		[Description("News Item Left Margin")]
		public Unit LeftMargin
		{
			get
			{
        return untLeftMargin;
			}
			set
			{
        untLeftMargin = (value.Value >= 0) ? value : Unit.Parse(defStrLeftMargin);
			}
		}

		private Unit untRightMargin;
    [Category("Layout")]
    [DefaultValue(typeof(Unit), defStrRightMargin)]
		[Bindable(true)]
		[Description("News Item Right Margin")]
		public Unit RightMargin
		{
			get
			{
        return untRightMargin;
			}
			set
			{
        untRightMargin = (value.Value >= 0) ? value : Unit.Parse(defStrRightMargin);
			}
		}

		private Unit untBottomMargin;
    [Category("Layout")]
    [DefaultValue(typeof(Unit), defStrBottomMargin)]
		[Bindable(true)]
		[Description("News Item Bottom Margin")]
		public Unit BottomMargin
		{
			get
			{
        return untBottomMargin;
			}
			set
			{
        untBottomMargin = (value.Value >= 0) ? value : Unit.Parse(defStrBottomMargin);
			}
		}
    #endregion

    #region Constructor
    /// <summary>
    /// Margins are assigned through their setters, so the non-negative check also applies here.
    /// </summary>
    public MainNewsScroller()
    {
      Height = defIntHeight;
      Width = defIntWidth;
      BorderWidth = Unit.Pixel(1);
      BorderStyle = BorderStyle.Solid;
      TopMargin = Unit.Parse(defStrTopMargin);
      LeftMargin = Unit.Parse(defStrLeftMargin);
      RightMargin = Unit.Parse(defStrRightMargin);
      BottomMargin = Unit.Parse(defStrBottomMargin);

    }
    #endregion

    #region Rendering Methods
    /// <summary>
    /// base.Render writes the begin tag, contents and end tag; the script follows the closing div,
    /// so its getElementById calls find inner divs that are already in the page.
    /// </summary>
    protected override void Render(HtmlTextWriter output)
		{
			base.Render(output);
			output.WriteLine(this.BuildClientScript());
    }

		/// <summary>
		/// Writes "&lt;div", lets BuildFrame add the attributes, then closes the opening tag by
		/// hand.
		/// </summary>
		public override void  RenderBeginTag(HtmlTextWriter writer)
		{
			// Generates <div> for News Scroller frame
			writer.WriteBeginTag("div") ;
			this.BuildFrame(writer);			
			writer.Write(">");	
		}

		/// <summary>
		/// Collects the frame's inline style into the Attributes collection and renders all of it
		/// in one step; BasicNews adds mouse handlers before calling this.
		/// </summary>
		protected virtual void BuildFrame(HtmlTextWriter writer)
		{
			this.Attributes.Add("Id", this.UniqueID);
			this.Attributes.CssStyle["position"] = "relative";
			if (ControlStyle.Height != Unit.Empty)
				this.Attributes.CssStyle["height"] = this.ControlStyle.Height.ToString();
			if (ControlStyle.Width != Unit.Empty)
				this.Attributes.CssStyle["width"]  = this.ControlStyle.Width.ToString();
			if (ControlStyle.BackColor != System.Drawing.Color.Empty)
				this.Attributes.CssStyle["background-color"]  = System.Drawing.ColorTranslator.ToHtml(this.BackColor) ;
			if (ControlStyle.BorderColor != System.Drawing.Color.Empty)
				this.Attributes.CssStyle["border-color"] = System.Drawing.ColorTranslator.ToHtml(this.BorderColor);
			if (ControlStyle.BorderWidth.IsEmpty == false)
				this.Attributes.CssStyle["border-width"] = this.BorderWidth.ToString() ;
			if (this.Font.Bold)
				this.Attributes.CssStyle["font-weight"]="bold" ;
			if (this.Font.Italic)
				this.Attributes.CssStyle["font-style"] = "italic" ;
			if (this.Font.Name.Length > 0)
				this.Attributes.CssStyle["font-family"] = this.Font.Name ;
			// When Names has entries it replaces the single Name set above; for example Names
			// {"Arial","Verdana"} becomes "Arial,Verdana".
			if (this.Font.Names.Length > 0)
			{
				StringBuilder fontList = new StringBuilder() ;
				foreach (string name in this.Font.Names)
					fontList.Append(name + ",") ;
				// Drops the trailing comma left by the loop.
				fontList.Remove(fontList.Length - 1, 1) ;
				this.Attributes.CssStyle["font-family"] = fontList.ToString() ;
			}
			if (this.Font.Size != FontUnit.Empty)
				this.Attributes.CssStyle["font-size"] = this.Font.Size.ToString();
			bool underline = this.Font.Underline ;
			bool overline = this.Font.Overline ;
			bool strikeout = this.Font.Strikeout ;
			string decoration = string.Empty ;
			if (underline)
				decoration = "underline";
			if (overline)
				decoration += " overline";
			if (strikeout)
				decoration += " line-through";
			if (decoration.Length > 0)
				this.Attributes.CssStyle["text-decoration"] = decoration ;
			if (this.ForeColor != Color.Empty)
				this.Attributes.CssStyle["color"] = ColorTranslator.ToHtml(this.ForeColor) ;
			if (this.BackImageUrl.Length>0)
				this.Attributes.CssStyle["background-image"] = "url(" + this.BackImageUrl + ")";
			// border-style is always written, even when the other border values were skipped.
			this.Attributes.CssStyle["border-style"] = (this.ControlStyle.BorderStyle).ToString() ;
			if (CssClass!=String.Empty)
				this.Attributes.Add("class", CssClass);

      // Apply style for scroller frame div
      Style.Add("overflow", "hidden");

			// Render attributes
			this.Attributes.Render(writer);
		}

    /// <summary>
    /// Any child controls render first, then the subclass's news divs.
    /// </summary>
    protected override void RenderContents(HtmlTextWriter writer)
		{
			base.RenderContents (writer);
			this.BuildNewsItem(writer);
		}

		public override void  RenderEndTag(HtmlTextWriter writer)
		{
			writer.WriteEndTag ("div") ;
    }
    #endregion

    #region Overriden Methods
    /// <summary>
    /// The client-side names depend on UniqueID, so they are built here before rendering.
    /// </summary>
    protected override void OnPreRender(EventArgs e)
    {
      base.OnPreRender(e);
      this.BuildInstanceVariable();
    }
    #endregion

    #region Protected/Public Methods
    /// <summary>
    /// Subclasses set the UniqueID-based names here; it runs from OnPreRender, before any rendering
    /// method reads them.
    /// </summary>
    protected abstract void BuildInstanceVariable();

	protected abstract void BuildNewsItem(HtmlTextWriter writer);

	protected abstract string BuildClientScript();

    /// <summary>
    /// Turns plain text into HTML that can sit in a double-quoted JavaScript string; with allow
    /// true, tags pass through unchanged.
    /// </summary>
    public virtual string ParseText(string text,  bool allow)
    {
      StringBuilder sb = new StringBuilder(text);
      // Only every second space of a run becomes &nbsp;. Example: four spaces give " &nbsp;
      // &nbsp;", so HTML does not collapse the run.
      sb.Replace("  "," &nbsp;");
      // Double quotes are backslash-escaped so the text can sit inside a double-quoted script
      // string. When allow is false, the &quot; step that follows finds no bare quote, so the
      // backslash is kept and each quote comes out as \&quot;.
      sb.Replace("\"","\\\"");
      if (!allow)
      {
        sb.Replace("<", "&lt;");
        sb.Replace(">", "&gt;");
        sb.Replace("\"", "&quot;");
      }

      // Each input line is written with "<br>" after it, so line breaks become HTML breaks and no
      // raw newline reaches the script string; empty text returns an empty string.
      StringReader tr = new StringReader(sb.ToString());
      StringWriter tw = new StringWriter();
      while (tr.Peek() > -1)
      {
        String displayRow = tr.ReadLine();
        tw.Write(displayRow + "<br>");
      }
      return (tw.GetStringBuilder().ToString());
    }
    #endregion
      }

	/// <summary>
	/// Shows the news items from an XML file one page at a time: one div scrolls up out of the
	/// frame while the next follows one frame height below it, and each page pauses at the top.
	/// </summary>
	public class PageNews: MainNewsScroller
	{
    #region Constant
		private const int defintPageDelay=3000;
		private const int defIntSpeed=5;
		private const string strNewsPfx="ns";
		private const string strNewsMsgPfx="nma_";
		private const string strCounterPfx="cnt_";
		private const string strDivPfx="div";
		private const string strvDivPfx="vdiv";
		private const string strMovFPfx="mov";
		private const string strLoadFPfx="loadScroll";
		private const string strNoFile="Cannot open the specified News Collection file or News Collection File is not defined. Please specify \"NewsFile\" property.";
		private const string strNoNews="No news found in specified news collection file.";
    #endregion

    #region Private Member Variables
    /// <summary>
    /// Filled by BuildNewsItem during RenderContents and read by BuildClientScript afterwards in
    /// Render, so the script always sees the loaded list.
    /// </summary>
    private ArrayList newsMessages;
		private string strNewsArray;
		private string strCounter;
		private string strMovFunc;
		private string strLoadScrollFunc;
		private string strNewsFile;
    #endregion

    #region Design-time Property

    [DefaultValue(defintPageDelay)]
    [Category("News Scroller")]
    [Description("Number of miliseconds the news page will be stop for viewing when it reaches of top of the news frame")]
    public int PageDelay
    {
      get
      {
        object pgDelay = ViewState["PageDelay"];
        return (pgDelay==null) ? defintPageDelay : (int) pgDelay;
      }
      set
      {
        // Values of zero or below store the 3000 ms default.
        ViewState["PageDelay"] = (value > 0) ? value : defintPageDelay;
      }
    }

    [DefaultValue(defIntSpeed)]
    [Category("News Scroller")]
    [Description("Speed of the news page scroll up")]
    public virtual int Speed
    {
      get
      {
        object scrlSpeed = ViewState["Speed"];
        return (scrlSpeed==null) ? defIntSpeed : (int) scrlSpeed;
      }
      set
      {
        // Only 1 to 30 pixels per step are kept; any other value stores 5.
        ViewState["Speed"] = (value <= 30 && value > 0) ? value : defIntSpeed;
      }
    }

		// Specify URL only relative to the one directory
		[Category("News Scroller")]
		[Editor("System.Web.UI.Design.XmlUrlEditor, System.Design, Version=1.0.5000.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", typeof(System.Drawing.Design.UITypeEditor))]
    [DefaultValue("")]
    [Bindable(true)]
    [Description("XML file that contains collection of news item")]
		public string NewsFile
		{
			get
			{
				// A null path reads as empty, and BuildNewsItem then skips MapPathSecure.
				return (strNewsFile != null) ? strNewsFile : string.Empty ;
			}
			set
			{
				strNewsFile = value;
			}
		}
    #endregion

    #region Variables
    /// <summary>
    /// Index 0 and 1 hold the names for the two alternating pages.
    /// </summary>
    private string[] strNewsPage = new string[2];
    private string[] strDiv = new string[2];
    private string[] strVDiv = new string[2];
    #endregion

    #region Overriden Methods
    /// <summary>
    /// Every name gets UniqueID appended, so several scrollers on one page do not share script
    /// globals.
    /// </summary>
    protected override void BuildInstanceVariable()
    {
      strNewsPage[0]= strNewsPfx + "1_" + this.UniqueID;
      strNewsPage[1]= strNewsPfx + "2_" + this.UniqueID;
      strNewsArray =  strNewsMsgPfx + this.UniqueID;
      strCounter = strCounterPfx + this.UniqueID;
      strDiv[0] = strDivPfx + "1_" +  this.UniqueID;
      strDiv[1] = strDivPfx + "2_" + this.UniqueID;
      strVDiv[0] = strvDivPfx + "1_" +  this.UniqueID;
      strVDiv[1] = strvDivPfx + "2_" + this.UniqueID;
      strMovFunc = strMovFPfx  + this.UniqueID;
      strLoadScrollFunc = strLoadFPfx + this.UniqueID;
    }

    protected override void BuildNewsItem(HtmlTextWriter writer)
    {
      // Retrieve News Messages from XML file
      // MapPathSecure is run on NewsFile when one is set. When the file cannot be opened, LoadFile
      // returns the strNoFile message as the only news item and does not throw.
      string newsFilePath = (this.NewsFile.Length > 0) ? this.MapPathSecure(this.NewsFile) : this.NewsFile;
      newsMessages = LoadFile(newsFilePath);

      // Retrieve Layout/Style Setup
      string stylBackColor =
        (this.BackColor == Color.Empty || this.BackImageUrl.Length > 0) ? string.Empty : "background-color: " + ColorTranslator.ToHtml(this.BackColor) ;

      // Both page divs get the inner size; top is set equal to the height, so each page starts
      // below the visible area. With defaults (300x100, 3px margins) each div is 294px wide, 94px
      // high and starts at top 94px; the (int) casts drop fractions and ignore the unit type.
      for (int i=0; i <=1 ;i++)
        writer.WriteLine("<div id='{0}' style=\"left:0px; width:{1};top:{2};height:{2};position:absolute;border-style:none;{3};margin-top:{4};margin-left:{5};margin-right:{6};margin-bottom:{7}\"></div>",
          strNewsPage[i],
          Unit.Pixel((int)this.ControlStyle.Width.Value - (int)this.LeftMargin.Value - (int)this.RightMargin.Value),
          Unit.Pixel((int)this.ControlStyle.Height.Value - (int)this.TopMargin.Value - (int)this.BottomMargin.Value),
          stylBackColor,
          TopMargin,LeftMargin,RightMargin,BottomMargin);
    }

    /// <summary>
    /// Emits the item array, a counter, a loader that fills both pages and starts the mover, and
    /// the mover itself, then calls the loader at once.
    /// </summary>
    protected override string BuildClientScript()
    {
      // Layout each items into array
      StringBuilder strBldr = new StringBuilder();
      strBldr.Append("\n<script language=\"javascript\" type=\"text/javascript\">\n");
      strBldr.Append("<!--\n");
      strBldr.AppendFormat("{0}=new Array();\n", strNewsArray);
      int itemIndex=0;
      foreach( string str in newsMessages )
      {
        // Items have already gone through ParseText, so their quotes are escaped and line breaks
        // are "<br>".
        strBldr.AppendFormat("{0}[{2}]=\"{1}\";\n",strNewsArray, str, itemIndex.ToString());
        itemIndex++;
      }

      // The counter holds the index of the item shown in the second page.
      strBldr.AppendFormat("{0}=0;\n", strCounter);

      // Client Script Object
      strBldr.Append( "function " + strLoadScrollFunc + "(){\n");
      strBldr.AppendFormat("var {0}=document.getElementById(\"{2}\");var {1}=document.getElementById(\"{3}\");\n",
        strDiv[0], strDiv[1], strNewsPage[0], strNewsPage[1]);

      strBldr.AppendFormat("{0}.innerHTML={1}[0];\n",strDiv[0], strNewsArray );
      // With a single item both pages show item 0 and the counter stays 0; otherwise the second
      // page gets item 1.
      strBldr.AppendFormat("if ({0}.length==1)",strNewsArray);
      strBldr.Append("{");
      strBldr.AppendFormat("{0}.innerHTML={1}[0];{2}=0;",strDiv[1], strNewsArray, strCounter);
      strBldr.Append("}\n");
      strBldr.Append("else");
      strBldr.Append("{");
      strBldr.AppendFormat("{0}.innerHTML={1}[1];{2}=1;",strDiv[1], strNewsArray, strCounter);
      strBldr.Append("}\n");

      // The loader passes the element variables themselves; the mover's eval of an element returns
      // that same element.
      strBldr.AppendFormat("{2}({0},{1});", strDiv[0], strDiv[1], strMovFunc);
      strBldr.Append("}\n");


      // The mover takes the leading page d1 and the trailing page d2 and keeps d2 exactly one
      // frame height below d1 on every call.
      strBldr.AppendFormat("function {0}(d1,d2)", strMovFunc);
      strBldr.Append("{");
      // These assignments have no var, so they create globals; the setTimeout strings below refer
      // to them by name.
      strBldr.AppendFormat("{0}=eval(d1);{1}=eval(d2);\n",strVDiv[0], strVDiv[1]);
      strBldr.AppendFormat("{0}.style.top=parseInt({1}.style.top)+{2}+\"px\";\n",strVDiv[1], strVDiv[0], this.ControlStyle.Height.Value);

      // A top in (0, Speed] snaps to 0 and waits PageDelay; with Speed 5 and start 94, the tops go
      // 94, 89, … 9, 4, then snap to 0.
      strBldr.AppendFormat("if (parseInt({0}.style.top)>0 && parseInt({0}.style.top)<={1})\n",strVDiv[0], Speed);
      strBldr.Append("{");
      strBldr.AppendFormat("{0}.style.top=\"0px\";setTimeout(\"{1}({0},{2})\",{3});", strVDiv[0], strMovFunc, strVDiv[1], PageDelay);
      strBldr.Append("}\n");
      // While some of the leading page is still above its own height, the page moves up by Speed
      // and the mover runs again after 30 ms.
      strBldr.AppendFormat("else if (parseInt({0}.style.top)>({0}.offsetHeight)*-1)",strVDiv[0]);
      strBldr.Append("{");
      strBldr.AppendFormat("setTimeout(\"{0}({1},{2})\",30);{1}.style.top=parseInt({1}.style.top)-{3}+\"px\";",strMovFunc, strVDiv[0], strVDiv[1], Speed);
      strBldr.Append("}\n");
      // Once the leading page has left the frame, it moves below to top Height, the trailing page
      // sits at 0, the counter advances and wraps after the last index, the freed page gets the
      // next item, and after PageDelay the mover runs with the two roles swapped.
      strBldr.AppendFormat("else if (parseInt({0}.style.top)<=({0}.offsetHeight)*-1)",strVDiv[0]);
      strBldr.Append("{\n");
      strBldr.AppendFormat("{0}.style.top={1}+\"px\";\n", strVDiv[0], this.ControlStyle.Height.Value);
      strBldr.AppendFormat("{0}.style.top=\"0px\";",strVDiv[1]);
      strBldr.AppendFormat("if ({0}=={1}.length-1) {0}=0; else {0}++;{2}.innerHTML={1}[{0}];setTimeout(\"{4}({3},{2})\",{5});", strCounter,strNewsArray,strVDiv[0],strVDiv[1], strMovFunc, PageDelay);
      strBldr.Append("}\n}");
      // The loader is called inline because the script follows the divs in the markup.
      strBldr.AppendFormat("{0}();", strLoadScrollFunc);
      strBldr.Append("//-->\n</script>");
      return strBldr.ToString();
    }
    #endregion

    #region Protected/Public Methods
    /// <summary>
    /// Returns at least one string: the items, the open-failure message, or the no-news message.
    /// </summary>
    protected virtual ArrayList LoadFile(string fileName)
    {
      ArrayList newsList = new ArrayList();
      Stream fileStream=null;
      // Open the news xml file
      try
      {
        fileStream = new FileStream( fileName,FileMode.Open,FileAccess.Read,FileShare.Read);
      }
      catch(Exception)
      {
        // Any open failure, including an empty path, becomes one message item; since the list is
        // then not empty, the no-news message is not added.
        newsList.Add( ProcessNews(strNoFile) );
      }
      if (fileStream!=null)
      {
        try
        {
          // Parsing XML
          XmlTextReader xmlR = new XmlTextReader(fileStream);
          // With no resolver, external DTDs and entities are not fetched.
          xmlR.XmlResolver = null;
          XmlDocument xmlD = new XmlDocument();
          xmlD.Load(xmlR);

          // Check for each node for certain patterns
          if (xmlD.DocumentElement != null 
              && xmlD.DocumentElement.LocalName == "NewsCollection" )
          {
            // Only direct News children of a NewsCollection root are read; any other root yields
            // no items.
            XmlNode nwsChild = xmlD.DocumentElement.FirstChild;
            while (nwsChild != null)
            {
              if (nwsChild.LocalName.Equals("News"))
              {
                // Get child node <News> </News>
                // retrieve their inner text into our array object
                XmlNode childCnt = nwsChild.FirstChild;
                while (childCnt != null)
                {
                  // Each direct text node of a News element is one item, so child elements are
                  // skipped and text split around an element gives separate items.
                  if (childCnt.NodeType == XmlNodeType.Text)
                  {
                    newsList.Add( ProcessNews(childCnt.InnerText) );
                  }
                  childCnt = childCnt.NextSibling;
                }
              }
              nwsChild = nwsChild.NextSibling;
            }
          }
        }
        catch (Exception ex)
        {
          // Every parse failure becomes an HttpException with the parse exception as its inner
          // exception.
          throw new HttpException("NewsScroller_parse_error", ex);
        }
        finally
        {
          if (fileStream != null)
            fileStream.Close();
        }
      }
      // Show no news if the collection is empty
      if (newsList.Count==0)
      {
        // Covers a readable file with no usable News text.
        newsList.Add( ProcessNews(strNoNews) ) ;
      }
      return newsList;
    }

    /// <summary>
    /// Trims the item, then escapes it while keeping HTML.
    /// </summary>
    private string ProcessNews(string strNews)
    {
      return ParseText(strNews.Trim(), true);
    }
    #endregion
  }

	/// <summary>
	/// Moves a single message up through the frame without pausing; hovering sets the client speed
	/// variable to 0 to stop it, and leaving restores it.
	/// </summary>
	public class BasicNews : MainNewsScroller
	{
    #region Constant
		private const string strSpeedVarPrefix = "spd_";
		private const string strNewsVarPrefix = "ns_";
    private const string strScrollUpPrefix = "su_";
		private const int defIntSpeed = 2;
    /// <summary>
    /// Default message; it is assigned in the constructor and rendered as HTML because ParseText is
    /// called with allow true.
    /// </summary>
    private const string defStrNewsMsg = "ZenleLio<p>Basic News Scroller</p>";
    #endregion

    #region Design-time Property

    #region Variables
    /// <summary>
    /// Names set by BuildInstanceVariable; strScrollName already ends in "()".
    /// </summary>
    private string strSpeed;
    private string strScrollName;
    private string strNewsPage;
    #endregion

    [Category("News Scroller")]
    [DefaultValue(defStrNewsMsg)]
    public virtual string NewsMessage
    {
      get
      {
        object nwsMsg = ViewState["NewsMsg"];
        return (nwsMsg==null ) ? string.Empty : (string)nwsMsg ;
      }
      set
      {
        // The message is stored as given; ParseText is applied when the script is built.
        ViewState["NewsMsg"] = value;
      }
    }
    [Category("News Scroller")]

    [DefaultValue(defIntSpeed)]
    public virtual int Speed
    {
      get
      {
        object scrlSpeed = ViewState["Speed"];
        return (scrlSpeed==null) ? defIntSpeed : (int) scrlSpeed;
      }
      set
      {
        // Only 1 to 30 pixels per step are kept; any other value stores 2.
        ViewState["Speed"] = (value > 0 && value <= 30 ) ? value : defIntSpeed;
      }
    }
    #endregion

    #region Rendering Method 
    /// <summary>
    /// The handlers are added before base.BuildFrame renders Attributes, so they appear on the
    /// frame div.
    /// </summary>
    protected override void BuildFrame(HtmlTextWriter writer)
    {
      this.Attributes.Add("onmouseover", strSpeed + "=0");
      this.Attributes.Add("onmouseout", strSpeed + "=" + Speed.ToString());
      base.BuildFrame (writer);
    }

		protected override void BuildNewsItem(HtmlTextWriter writer)
		{
			string stylBackColor = (this.BackColor == Color.Empty || this.BackImageUrl.Length > 0) ? string.Empty : "BACKGROUND-COLOR: " + ColorTranslator.ToHtml(this.BackColor) ;
			// The single div is relatively positioned and spans the full control width, and the
			// script moves it vertically.
			writer.WriteLine("<div id='{0}' style=\"LEFT:0px; WIDTH:{1};POSITION: relative;{2};border-style:none;margin-top:{3};margin-left:{4};margin-right:{5};margin-bottom:{6}\"></div>",
				strNewsPage, this.ControlStyle.Width, stylBackColor, this.TopMargin, this.LeftMargin, this.RightMargin,this.BottomMargin) ;
		}

		protected override string BuildClientScript()
		{
			StringBuilder strBldr = new StringBuilder();
			strBldr.Append("\n<script language=\"javascript\" type=\"text/javascript\">\n");         
			strBldr.Append("<!--\n");
			// The global speed variable is what the mouse handlers change, so hovering stops the
			// move without ending the timer loop.
			strBldr.AppendFormat("{0}={1};",strSpeed, Speed);
			// The message starts at top Height, for example "100px", just below the visible frame.
			strBldr.AppendFormat("document.getElementById(\"{0}\").style.top=\"{1}\";\n", strNewsPage, Height.ToString());
			strBldr.AppendFormat("document.getElementById(\"{0}\").innerHTML=\"{1}\";\n", 
				strNewsPage, ParseText(this.NewsMessage, true));
			// Because the name includes "()", this line calls the function, and the declaration
			// below uses the same text as its header; function hoisting lets the call come first.
			strBldr.Append(strScrollName + ";\n");
			strBldr.AppendFormat("function {0}\n", strScrollName);
			strBldr.Append("{\n");
			strBldr.AppendFormat("document.getElementById(\"{0}\").style.top=parseInt(document.getElementById(\"{0}\").style.top)-parseInt({1})+\"px\";\n",
				strNewsPage, strSpeed);
			// Every 25 ms the div moves up by the current speed until its top reaches minus its
			// height; for example at speed 2 with height 100, the top goes 100, 98, 96 and so on.
			strBldr.AppendFormat("if (parseInt(document.getElementById(\"{0}\").style.top)> -1*(parseInt(document.getElementById(\"{0}\").offsetHeight)))\n", strNewsPage);
			strBldr.AppendFormat("setTimeout(\"{0}\",25);\n", strScrollName);
			strBldr.Append("else\n");
			strBldr.Append("{\n");
			// After the message has fully left, the top resets to Height and the loop starts again
			// at once.
			strBldr.AppendFormat("document.getElementById(\"{0}\").style.top=\"{1}\";", strNewsPage, Height.ToString());
			strBldr.Append(strScrollName + ";\n");
			strBldr.Append("}\n}\n");
			strBldr.Append("//-->\n</script>");
			return strBldr.ToString();
		}
    #endregion

    #region Constructor
    public BasicNews()
    {
      this.NewsMessage = defStrNewsMsg;
    }
    #endregion

    #region Overriden Methods
    /// <summary>
    /// The speed variable, function and div names each get UniqueID appended, keeping separate
    /// instances apart.
    /// </summary>
    protected override void BuildInstanceVariable()
    {
      strSpeed = strSpeedVarPrefix + this.UniqueID;
      strScrollName = strScrollUpPrefix + this.UniqueID + "()";
      strNewsPage = strNewsVarPrefix + this.UniqueID;
    }
    #endregion
  }

	public class MainNewsScrollerDesigner: ControlDesigner
	{
		#region Constructor
		public MainNewsScrollerDesigner() : base()
		{ }
		#endregion

		#region Rendering Method
		/// <summary>
		/// At design time it shows a panel with the control's style and its UniqueID as text
		/// instead of running any scroll script.
		/// </summary>
		public override string GetDesignTimeHtml()
		{
			StringWriter writer = new StringWriter() ;
			HtmlTextWriter wr = new HtmlTextWriter(writer) ;

			MainNewsScroller nwsScroller = (MainNewsScroller) Component ;
			Panel panel = new Panel() ;
			// MergeStyle copies only style values that the new panel has not set, so the panel
			// takes the scroller's size, colors and border.
			panel.MergeStyle(nwsScroller.ControlStyle) ;
			panel.Controls.Add(new LiteralControl(nwsScroller.UniqueID)) ;
			panel.RenderControl(wr) ;			
			
			return writer.ToString() ;
		}		
		#endregion
	}
}
