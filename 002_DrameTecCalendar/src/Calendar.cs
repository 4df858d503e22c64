/*
 * Renders a scrolling client-side calendar as HTML plus one script constructor call, and carries
 * the user's chosen date back through a hidden form field. Nearly every setting lives in ViewState
 * under its own property name and falls back to a fixed default when absent. The special-date
 * collection is different: SaveViewState serialises it to an XML string under "CalendarItems", and
 * LoadViewState rebuilds it from that string. In each request OnPreRender registers the hidden
 * field "h_" plus ClientID and asks for post data. On the next postback LoadPostData compares the
 * posted text with the stored "SelectedDate" string, and either a data change or an auto postback
 * raises DateChanged at most once. Render turns the properties into JavaScript literals, using
 * "null" for unset values, and passes them by position, so their order must match the script's
 * constructor.
 */
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Web;
using System.Web.UI;
using System.Xml;
using System.Text;
using System.Collections;
using DrameTec.Calendar.Designer;

namespace DrameTec.Calendar
{
	/// <summary>
	/// Calendar<br />
	/// <b>Pro ASP.NET</b><br />
	/// Server control wrapper for the client side calendar.
	/// </summary>
	[Designer(typeof(DrameTec.Calendar.Designer.CalendarDesigner))]
	//This purpose of this attribute is to tell the designer that there are subtags within the control tag that should be
    //persisted as inner properties and not subcontrols.
	[ParseChildren(true, "SpecialDates"), PersistChildren(false)]
	public class Calendar  : System.Web.UI.Control, IPostBackEventHandler, IPostBackDataHandler
	{
		#region AddSpecialDate functions
		/// <summary>
		/// Adds a special date, specifying year, month, and day.
		/// </summary>
		/// <param name="Year">Year.</param>
		/// <param name="Month">Month.</param>
		/// <param name="Day">Day.</param>
		public void AddSpecialDate(int Year, int Month, int Day)
		{
			// The new date is not written to ViewState here. SaveSpecialDates serialises the whole
			// collection during SaveViewState, and that is when it is persisted.
			SpecialDates.Add(new SpecialDate(Year, Month, Day));
		}

		/// <summary>
		/// Adds a special date, specifying a DateTime object.
		/// </summary>
		/// <param name="data">DateTime object.</param>
		public void AddSpecialDate(DateTime data)
		{
			// Only the year, month and day are passed on, so any time of day on the DateTime is
			// dropped and the tooltip stays unset.
			AddSpecialDate(data.Year, data.Month, data.Day);
		}
		#endregion

		#region SaveViewState
		/// <summary>
		/// Serialises every special date as a specialdate element, with year, month, day and
		/// tooltip attributes, under a calendar root. It stores the XML text in ViewState and
		/// replaces whatever was there. An empty collection still stores a childless root, which
		/// LoadSpecialDates treats as nothing to restore.
		/// </summary>
		private void SaveSpecialDates()
		{
			XmlDocument doc = new XmlDocument();

			// The root is created with an empty namespace, so the element is unqualified. It is
			// appended to the document only after all children are attached.
			XmlNode mRoot = doc.CreateNode(XmlNodeType.Element, "calendar", "");

			foreach (SpecialDate specialDate in SpecialDates)
			{
				XmlElement el;

				el = doc.CreateElement("specialdate");
				el.SetAttribute("year", specialDate.Year.ToString());
				el.SetAttribute("month", specialDate.Month.ToString());
				el.SetAttribute("day", specialDate.Day.ToString());
				// The tooltip is stored raw. OuterXml escapes it inside the attribute, and Render
				// later JavaScript-encodes it separately.
				el.SetAttribute("tooltip", specialDate.ToolTip);

				mRoot.AppendChild(el);
			}
			doc.AppendChild(mRoot);

			// This runs on every save, so the ViewState entry always mirrors the collection as it
			// stood when SaveViewState ran.
			ViewState["CalendarItems"] = doc.OuterXml;
		}
		#endregion

		#region LoadViewState
		/// <summary>
		/// Rebuilds SpecialDates from the XML written by SaveSpecialDates. It does nothing when no
		/// XML was saved, or when the collection already holds entries, for example ones parsed
		/// from the control's inner markup. In that case the saved dates are not appended on top of
		/// the existing ones.
		/// </summary>
		private void LoadSpecialDates()
		{
			if (ViewState["CalendarItems"] == null ||
				SpecialDates.Count > 0)
				return;


			XmlDocument doc = new XmlDocument();
			// Setting the resolver to null keeps LoadXml from fetching any external resource the
			// markup might reference.
			doc.XmlResolver = null;
			doc.LoadXml((string)ViewState["CalendarItems"]);

			// DocumentElement is the calendar root written by SaveSpecialDates. A root with no
			// children restores nothing.
			if (doc.DocumentElement.HasChildNodes)
			{
				XmlNodeList XMLNodes = doc.DocumentElement.ChildNodes;
				// Children are read by position, and each is expected to carry all four attributes
				// that SaveSpecialDates writes. A missing attribute makes GetNamedItem return
				// null, and reading its Value then throws.
				for(int i = 0; i < XMLNodes.Count; i++)
				{
					// The item is built property by property so that the saved tooltip is restored
					// along with the date, which AddSpecialDate cannot do.
					SpecialDate item = new SpecialDate();

					item.Year = Int32.Parse(XMLNodes[i].Attributes.GetNamedItem("year").Value);
					item.Month = Int32.Parse(XMLNodes[i].Attributes.GetNamedItem("month").Value);
					item.Day = Int32.Parse(XMLNodes[i].Attributes.GetNamedItem("day").Value);
					item.ToolTip = XMLNodes[i].Attributes.GetNamedItem("tooltip").Value;

					SpecialDates.Add(item);
				}
			}
		}
		#endregion

		#region DateChanged
		/// <summary>
		/// DateChanged event.
		/// </summary>
		public event DateChangedEventHandler DateChanged
		{
			// Handlers are kept in the control's EventHandlerList, keyed by EventDateChanged,
			// rather than in a delegate field on the class.
			add { Events.AddHandler(EventDateChanged, value); }
			remove { Events.RemoveHandler(EventDateChanged, value); }
		}

		/// <summary>
		/// Object for DateChanged event.
		/// </summary>
		public static readonly object EventDateChanged = new object();

		/// <summary>
		/// Raises the DateChanged event.
		/// </summary>
		protected virtual void OnDateChanged(EventArgs e)
		{
			// Fetches the combined delegate stored under the key. The cast holds because the add
			// accessor only ever stores DateChangedEventHandler values under it.
			DateChangedEventHandler handler = (DateChangedEventHandler) Events[EventDateChanged];
			if (handler != null) handler(this, e);
		}
		#endregion

		#region EventHandling

		/// <summary>
		/// Called when the page posts back with this control as its target, which Render arranges
		/// through GetPostBackClientEvent when AutoPostBack is on. The argument is ignored. The
		/// flag stops a second DateChanged when RaisePostDataChangedEvent has already raised it in
		/// the same request, and vice versa.
		/// </summary>
		public void RaisePostBackEvent(string eventArgument)
		{
			if (!bInDateChanged) 
			{
				OnDateChanged(EventArgs.Empty);
				bInDateChanged = true;
			}
		}

		/// <summary>
		/// Returning true marks any event bubbled up from a child control as handled, so it stops
		/// here and never reaches this control's parent.
		/// </summary>
		protected override bool OnBubbleEvent(object source, EventArgs args)
		{
			return true;
		}

		/// <summary>
		/// The page calls this only after LoadPostData returned true, that is when the hidden field
		/// carried a new date string or the clear value "0".
		/// </summary>
		public void RaisePostDataChangedEvent()
		{
			if (!bInDateChanged) 
			{
				OnDateChanged(EventArgs.Empty);
				bInDateChanged = true;
			}
		}
		/// <summary>
		/// Shared guard for both raising paths. It starts false on each control instance and is
		/// never reset, so DateChanged fires at most once per instance.
		/// </summary>
		bool bInDateChanged = false;
                    
		/// <summary>
		/// Reads the hidden field registered in OnPreRender and reports whether the selection
		/// changed; returning true makes the page call RaisePostDataChangedEvent later. For
		/// example, if the stored and posted strings hold the same year.month.day.flag text, it
		/// returns false. A different non-empty text is stored and it returns true.
		/// </summary>
		public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
		{
			string presentedDate = string.Empty;
			if(ViewState["SelectedDate"] != null)
				presentedDate = (string)ViewState["SelectedDate"];

			// The key must match the field name registered in OnPreRender. A request that lacks
			// the field entirely returns false below.
			string postedDate = postCollection["h_" + this.ClientID];
			//-- Return false if no postbacks
			if (postedDate == null)
				return false;

			// The value "0" clears the selection and always reports a change, even when nothing
			// was selected before, so DateChanged fires on every clear.
			switch(postedDate)
			{
				case "0":
					ViewState["SelectedDate"] = null;
					return true;
				default:
					break;
			}

			// An empty value, which is what the field is registered with, means no new choice was
			// posted, so the previous selection is kept.
			if (postedDate.Length == 0)
				return false;

			// This is a plain string comparison, not a date comparison, so the same date written
			// in a different text form counts as a change.
			if (postedDate.Equals(presentedDate))
				return false;

			// The posted text is stored as it came. SelectedDate and Render later split it on dots
			// and parse its parts, so it has to be in year.month.day.flag form.
			ViewState["SelectedDate"] = postedDate;

			return true;
		}
		#endregion
		#region ViewState managment
		/// <summary>
		/// The base state is restored first so that the "CalendarItems" entry exists before
		/// LoadSpecialDates reads it.
		/// </summary>
		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState (savedState);

			this.LoadSpecialDates();
		}

		/// <summary>
		/// SaveSpecialDates must write into ViewState before the base call snapshots it. In the
		/// reverse order, the saved state would hold whatever XML was there before this save.
		/// </summary>
		protected override object SaveViewState()
		{
			this.SaveSpecialDates();

			return base.SaveViewState();
		}
		#endregion

		#region Properties
		/// <summary>
		/// CSS class for whole calendar.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for whole calendar.") ]
		[Bindable(true)]
		public string CSSCalendar
		{
			get
			{
				// Like the other string properties here, an unset key yields the empty string.
				// Render takes that to mean no class attribute for the calendar div.
				if(ViewState["CSSCalendar"] != null)
					return (string)ViewState["CSSCalendar"];
				else
					return "";
			}
			set
			{
				ViewState["CSSCalendar"] = value;
			}	
		}

		/// <summary>
		/// CSS class for title.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for title.") ]
		[Bindable(true)]
		public string CSSTitle
		{
			get
			{                 
				// Written into the title div as a ready-made class attribute, unlike the month and
				// day classes, which go to the script as string literals.
				if(ViewState["CSSTitle"] != null)                                 
					return (string)ViewState["CSSTitle"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSTitle"] = value;
			}	
		}

		/// <summary>
		/// CSS class for left arrow.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for left arrow.") ]
		[Bindable(true)]
		public string CSSArrowLeft
		{
			get
			{                 
				// Applied to the left-arrow div, whose click calls the client object's aa method
				// with argument 1.
				if(ViewState["CSSArrowLeft"] != null)                                 
					return (string)ViewState["CSSArrowLeft"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSArrowLeft"] = value;
			}		
		}

		/// <summary>
		/// CSS class for right arrow.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for right arrow.") ]
		[Bindable(true)]
		public string CSSArrowRight
		{
			get
			{                 
				// Applied to the right-arrow div, whose click calls aa with argument 0.
				if(ViewState["CSSArrowRight"] != null)                                 
					return (string)ViewState["CSSArrowRight"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSArrowRight"] = value;
			}		
		}

		/// <summary>
		/// CSS class name for each month container.<br />		
		/// Month container is a frame around the month.				
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class name for each month container.") ]
		[Bindable(true)]
		public string CSSMonthContainer
		{
			get
			{                 
				// Passed to the client constructor as a quoted class name, or null when empty. It
				// is ignored whenever StyleFolder is set.
				if(ViewState["CSSMonthContainer"] != null)                                 
					return (string)ViewState["CSSMonthContainer"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSMonthContainer"] = value;
			}		
		}
		
		/// <summary>
		/// CSS class name for each month.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class name for each month.") ]
		[Bindable(true)]
		public string CSSMonth
		{
			get
			{                 
				// Handed to the script like the other month and day classes. Render does not apply
				// it to any server-written element.
				if(ViewState["CSSMonth"] != null)                                 
					return (string)ViewState["CSSMonth"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSMonth"] = value;
			}	
		}

		/// <summary>
		/// CSS class for each month title.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for each month title.") ]
		[Bindable(true)]
		public string CSSMonthTitle
		{
			get
			{                 
				if(ViewState["CSSMonthTitle"] != null)                                 
					return (string)ViewState["CSSMonthTitle"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSMonthTitle"] = value;
			}	
		}

		/// <summary>
		/// CSS class for each day name.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for each day name.") ]
		[Bindable(true)]
		public string CSSDayName
		{
			get
			{                 
				if(ViewState["CSSDayName"] != null)                                 
					return (string)ViewState["CSSDayName"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSDayName"] = value;
			}	
		}

		/// <summary>
		/// CSS class for each day.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for each day.") ]
		[Bindable(true)]
		public string CSSDay
		{
			get
			{                 
				// An empty value becomes a JavaScript null argument rather than an empty string.
				if(ViewState["CSSDay"] != null)                                 
					return (string)ViewState["CSSDay"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSDay"] = value;
			}
			
		}

		/// <summary>
		/// CSS class for today.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for today.") ]
		[Bindable(true)]
		public string CSSDayToday
		{
			get
			{                 
				if(ViewState["CSSDayToday"] != null)                                 
					return (string)ViewState["CSSDayToday"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSDayToday"] = value;
			}
		}

		/// <summary>
		/// CSS class for each disabled day.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for each disabled day.") ]
		[Bindable(true)]
		public string CSSDayDisabled
		{
			get
			{                 
				if(ViewState["CSSDayDisabled"] != null)                                 
					return (string)ViewState["CSSDayDisabled"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSDayDisabled"] = value;
			}	
		}

		/// <summary>
		/// CSS class for selected day.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for selected day.") ]
		[Bindable(true)]
		public string CSSDaySelected
		{
			get
			{                 
				if(ViewState["CSSDaySelected"] != null)                                 
					return (string)ViewState["CSSDaySelected"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSDaySelected"] = value;
			}	
		}

		/// <summary>
		/// CSS class for each special day.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("CSS class for each special day.") ]
		[Bindable(true)]
		public string CSSDaySpecial
		{
			get
			{                 
				// This class is for the dates listed in SpecialDates, which Render passes to the
				// script together with their tooltips.
				if(ViewState["CSSDaySpecial"] != null)                                 
					return (string)ViewState["CSSDaySpecial"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSDaySpecial"] = value;
			}	
		}

		/// <summary>
		/// Path to folder with style for calendar.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("Path to folder with style for calendar.") ]
		[Bindable(true)]
		public string StyleFolder
		{
			get
			{                 
				// A non-empty folder overrides every CSS class property and CSSPath in Render,
				// substituting fixed class names and the folder's style.css.
				if(ViewState["StyleFolder"] != null)                                 
					return (string)ViewState["StyleFolder"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["StyleFolder"] = value;
			}	
		}

		/// <summary>
		/// Path to CSS file.
		/// </summary>
		[Browsable(true), Category("Appearance - CSS"), DefaultValue(""), DescriptionAttribute("Path to CSS file.") ]
		[Bindable(true)]
		public string CSSPath
		{
			get
			{                 
				// When non-empty, Render writes a stylesheet link with this value as its href,
				// unless StyleFolder replaces it.
				if(ViewState["CSSPath"] != null)                                 
					return (string)ViewState["CSSPath"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSPath"] = value;
			}

		}

		/// <summary>
		/// Text to display in the title.
		/// </summary>
		[Browsable(true), Category("Appearance - settings"), DefaultValue(""), DescriptionAttribute("Text to display in the title.") ]
		[Bindable(true)]
		public string TitleText
		{
			get
			{                 
				// With no stored text, the default is the server's DateTime.Today, not DateToday.
				// It uses the long date form in double mode and the short form otherwise, both
				// formatted with the current culture.
				if(ViewState["TitleText"] != null)                                 
					return (string)ViewState["TitleText"];                 
				else                   
					if (DoubleCalendarMode) {
						return System.DateTime.Today.ToLongDateString();
					}
					else {
						return System.DateTime.Today.ToShortDateString();
					}
			}
			set
			{                       
				ViewState["TitleText"] = value;                   

			}
		}

		/// <summary>
		/// If true, year selector is shown.
		/// </summary>
		[Browsable(true), Category("Appearance - settings"), DefaultValue(false), DescriptionAttribute("If true, year selector is shown.") ]
		[Bindable(true)]
		public bool ShowYearSelector
		{  
			get
			{                 
				// Flags written as "!= null &&" read false until set, while those written as "==
				// null ||" read true until set.
				return (ViewState["ShowYearSelector"] != null && (bool)ViewState["ShowYearSelector"]);
			}
			set
			{                       
				ViewState["ShowYearSelector"] = value;      
			}
		}

		/// <summary>
		/// Width of a single month container.
		/// </summary>
		[Browsable(true), Category("Appearance - settings"), DefaultValue(168), DescriptionAttribute("Width of a single month container.") ]
		[Bindable(true)]
		public int WidthOfMonthContainer
		{  
			get
			{                 
				// The value is stored boxed. An unset value falls back to 168, matching
				// DefaultValue, and Render passes it to the script as the month container width.
				object i = ViewState["WidthOfMonthContainer"];
				if(i != null)
					return (int) i;
				else
					return 168;
			}
			set
			{                       
				ViewState["WidthOfMonthContainer"] = value;      
			}
		}

		/// <summary>
		/// Scroll left text.
		/// </summary>
		[Browsable(true), Category("Appearance - settings"), DefaultValue("&lt;&lt;"), DescriptionAttribute("Scroll left text.") ]
		[Bindable(true)]
		public string TextArrowLeft
		{  
			get
			{                 
				// The defaults are HTML entity text, written unencoded into the arrow divs, so the
				// browser shows two angle brackets.
				if(ViewState["TextArrowLeft"] != null)                                 
					return (string)ViewState["TextArrowLeft"];  
				else
					return "&lt;&lt;";
			}
			set
			{                       
				ViewState["TextArrowLeft"] = value;      
			}
		}

		/// <summary>
		/// Scroll right text.
		/// </summary>
		[Browsable(true), Category("Appearance - settings"), DefaultValue("&gt;&gt;"), DescriptionAttribute("Scroll right text.") ]
		[Bindable(true)]
		public string TextArrowRight
		{  
			get
			{                 
				if(ViewState["TextArrowRight"] != null)                                 
					return (string)ViewState["TextArrowRight"];                 
				else                   
					return "&gt;&gt;";     
			}
			set
			{                       
				ViewState["TextArrowRight"] = value;      
			}
		}

		/// <summary>
		/// If false, title will not be shown.
		/// </summary>
		[Browsable(true), Category("Appearance - settings"), DefaultValue(true), DescriptionAttribute("If false, title will not be shown.") ]
		[Bindable(true)]
		public bool TitleVisible
		{  
			get
			{                 
				// Reads true unless explicitly set to false. Together with TitleTop, it decides
				// whether Render writes the title above, below or not at all.
				return (ViewState["TitleVisible"] == null || (bool)ViewState["TitleVisible"]);
			}
			set
			{                       
				ViewState["TitleVisible"] = value;      
			}
		}

		/// <summary>
		/// If true, title will be displayed on top.
		/// </summary>
		[Browsable(true), Category("Appearance - settings"), DefaultValue(true), DescriptionAttribute("If true, title will be displayed on top.") ]
		[Bindable(true)]
		public bool TitleTop
		{  
			get
			{                 
				// This only matters while TitleVisible is true; setting it to false moves the
				// title row below the month strip.
				return (ViewState["TitleTop"] == null || (bool)ViewState["TitleTop"]);                                    
			}
			set
			{                       
				ViewState["TitleTop"] = value;      
			}
		}

		/// <summary>
		/// If true, display two calendars.
		/// </summary>
		[Browsable(true), Category("Appearance - settings"), DefaultValue(true), DescriptionAttribute("If true, display two calendars.") ]
		[Bindable(true)]
		public bool DoubleCalendarMode
		{  
			get
			{                 
				// Defaults to true. Besides going to the script, it switches TitleText's default
				// format and decides whether the title text appears beside the year selector.
				return (ViewState["DoubleCalendarMode"] == null || (bool)ViewState["DoubleCalendarMode"]);                  
			}
			set
			{                       
				ViewState["DoubleCalendarMode"] = value;      
			}
		}

		/// <summary>
		/// If true, previous and next month days are also shown in every calendar.
		/// </summary>
		[Browsable(true), Category("Appearance - settings"), DefaultValue(true), DescriptionAttribute("If true, previous and next month days are also shown in every calendar.") ]
		[Bindable(true)]
		public bool ShowOtherMonthDays
		{  
			get
			{                 
				// Render passes this to the script as a true or false literal; it reads true until
				// set otherwise.
				return (ViewState["ShowOtherMonthDays"] == null || (bool)ViewState["ShowOtherMonthDays"]);                 
			}
			set
			{                       
				ViewState["ShowOtherMonthDays"] = value;                 
			}
		}

		//store items in the viewstate
		private CalendarSpecialDates _SpecialDates;		
		/// <summary>
		/// A collection containing all special dates
		/// </summary>
		//We need NotifyParentPropertyAttribute so that the designer's
		// change to the property is handled by the control
		//We need PersistenceMode.InnerDefaultProperty so that the designer
		//  will persist this as inner-tags for the control tag
		[NotifyParentProperty(true), PersistenceMode(PersistenceMode.InnerDefaultProperty),Category("Settings"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), DescriptionAttribute("A collection containing all special dates") ]
		public CalendarSpecialDates SpecialDates
		{
			// The collection is created lazily on first access and never replaced. The field
			// itself is not in ViewState, so its contents survive postbacks only through
			// SaveSpecialDates and LoadSpecialDates.
			get
			{
				if (_SpecialDates == null)
					_SpecialDates = new CalendarSpecialDates();
				return _SpecialDates;
			}
		}

		/// <summary>
		/// A collection of special dates.
		/// </summary>
		public class CalendarSpecialDates : CollectionBase
		{
			/// <summary>
			/// Adds a new special date to the collection.
			/// </summary>
			/// <param name="newDate">SpecialDate object.</param>
			public void Add(SpecialDate newDate) 
			{
				// There is no duplicate or range check, so the same date may be added twice, and
				// each copy is serialised and rendered.
				List.Add(newDate);
			}

			/// <summary>
			/// Removes an existing special date from the collection
			/// </summary>
			/// <param name="index"></param>
			public void Remove(int index) 
			{
				// Removes the item at the given index; an index outside 0 to Count minus 1 throws
				// ArgumentOutOfRangeException.
				List.RemoveAt(index);
			}

			/// <summary>
			/// Returns a particular Item from the collection
			/// </summary>
			public SpecialDate this[int index] 
			{
				get 
				{
					// The cast back from object succeeds as long as items entered through the
					// typed Add or Insert.
					return((SpecialDate)List[index]);
				}
			}

			/// <summary>
			/// Inserts a special date at a specific place in the collection.
			/// </summary>
			/// <param name="index">Array[index].</param>
			/// <param name="value">Special date to insert.</param>
			public void Insert(int index, SpecialDate value) 
			{
				((IList)this).Insert(index, value);
			}
		}

		/// <summary>
		/// Scrolling speed.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(25), DescriptionAttribute("Scrolling speed.") ]
		[Bindable(true)]
		public int Speed
		{  
			get
			{                 
				// Passed to the client constructor right after the element id prefix. An unset
				// value gives 25.
				object i = ViewState["Speed"];
				if(i != null)
					return (int) i;
				else
					return 25;
			}
			set
			{                       
				ViewState["Speed"] = value;      
			}
		}

		/// <summary>
		/// Today's date.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(""), DescriptionAttribute("Today's date.") ]
		[Bindable(true)]
		public DateTime DateToday
		{  
			get
			{                 
				// An unset value falls back to the server's DateTime.Today on every read, so
				// nothing is stored in ViewState until a value is assigned.
				object i = ViewState["DateToday"];
				if(i != null)
					return (System.DateTime) i;
				return System.DateTime.Today; 
			}
			set
			{                       
				ViewState["DateToday"] = value;      
			}
		}

		/// <summary>
		/// Minimum date to display.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(""), DescriptionAttribute("Minimum date to display.") ]
		[Bindable(true)]
		public DateTime DateMin
		{  
			get
			{                 
				// new DateTime(0) is the earliest DateTime value and serves as "no limit". Render
				// compares against it and sends null to the script.
				return (ViewState["DateMin"] != null) ? ((System.DateTime) ViewState["DateMin"]) : new DateTime(0);
			}
			set
			{                       
				ViewState["DateMin"] = value;      
			}
		}  
          
		/// <summary>
		/// The maximum date to display.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(""), DescriptionAttribute("The maximum date to display.") ]
		[Bindable(true)]
		public DateTime DateMax
		{  
			get
			{                 
				// Uses the same sentinel as DateMin, so a limit set to exactly that value cannot
				// be told apart from no limit.
				return (ViewState["DateMax"] != null) ? ((System.DateTime) ViewState["DateMax"]) : new DateTime(0);
			}
			set
			{                       
				ViewState["DateMax"] = value;      
			}
		}  
          
		/// <summary>
		/// If false, weekends will be disabled.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(true), DescriptionAttribute("If false, weekends will be disabled.") ]
		[Bindable(true)]
		public bool AllowSelectWeekend
		{  
			get
			{                 
				object o = ViewState["AllowSelectWeekend"];
				// Render sends the inverse of this flag, because the script argument it fills
				// means "disable weekends".
				return (o == null || (bool) o);
			}
			set
			{                       
				ViewState["AllowSelectWeekend"] = value;      
			}
		}

		/// <summary>
		/// Path to calendar javascript file.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue("/calendar/calendarscript"), DescriptionAttribute("Path to calendar javascript file.") ]
		public string ScriptPath
		{  
			get
			{                 
				object o = ViewState["ScriptPath"];
				// The default is a root-relative folder. Render appends the script file name to
				// it, and uses the bare file name when it is empty.
				return (o != null) ? ((string) o) : "/calendar/calendarscript";
			}
			set
			{                       
				ViewState["ScriptPath"] = value;      
			}
		}

		/// <summary>
		/// Function to execute on client side when selected date changes.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(""), DescriptionAttribute("Function to execute on client side when selected date changes.") ]
		public string OnClientDateChanged
		{  
			get
			{                 
				object o = ViewState["OnClientDateChanged"];
				// Inserted into the script as raw code, not as a quoted string, so it must be a
				// function name or an expression that is valid JavaScript.
				return (o != null) ? ((string) o) : "";
			}
			set
			{                       
				ViewState["OnClientDateChanged"] = value;      
			}
		}
          
		/// <summary>
		/// If true, special dates are allowed to be selected.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(false), DescriptionAttribute("If true, special dates are allowed to be selected.") ]
		[Bindable(true)]
		public bool AllowSelectSpecial
		{  
			get
			{                 
				object o = ViewState["AllowSelectSpecial"];
				// Reads false until set; Render sends the literal false only when this is off.
				return (o != null) && ((bool) o);
			}
			set
			{                       
				ViewState["AllowSelectSpecial"] = value;      
			}
		}

		/// <summary>
		/// Comma delimetered month names.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue("January, February, March, April, May, June, July, August, September, October, November, December"), DescriptionAttribute("Comma delimetered month names.") ]
		[Bindable(true)]
		public string NamesMonths
		{
			get
			{
				object o = ViewState["NamesMonths"];
				// A stored value is returned as it is; the setter has already checked it for at
				// least 12 parts.
				if(o != null)
					return (string)ViewState["NamesMonths"];
					
				// Reading with nothing stored writes the default into ViewState, so a getter call
				// alone makes the names part of the saved state.
				ViewState["NamesMonths"] = "January, February, March, April, May, June, July, August, September, October, November, December";
				return "January, February, March, April, May, June, July, August, September, October, November, December";
			}
			set
			{				
				// Counts the comma-separated parts. Fewer than 12 silently restores the English
				// default; "Jan,Feb", for example, has 2 parts and is discarded. Values with 12 or
				// more parts are kept as given.
				int lenSplit = value.Split(',').Length;
				const int lenMonths = 12;

				if (lenSplit < lenMonths)
					ViewState["NamesMonths"] = "January, February, March, April, May, June, July, August, September, October, November, December";
				else
					ViewState["NamesMonths"] = value;
			}
		}
        
		/// <summary>
		/// Comma delimetered day names.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue("Su, Mo, Tu, We, Th, Fr, Sa"), DescriptionAttribute("Comma delimetered day names.") ]
		[Bindable(true)]
		public string NamesDays
		{        
			get
			{
				object o = ViewState["NamesDays"];
                                        
				// As with NamesMonths, the first read without a stored value also writes the
				// default into ViewState.
				if(o != null)
					return (string)ViewState["NamesDays"];
                                        
				ViewState["NamesDays"] = "Su, Mo, Tu, We, Th, Fr, Sa";
				return "Su, Mo, Tu, We, Th, Fr, Sa";
			}
			set
			{
				// Same rule with 7 parts: "Mo,Tu" is replaced by the default, while 7 or more
				// parts are kept.
				int lenSplit = value.Split(',').Length;
				if (lenSplit < 7)
					ViewState["NamesDays"] = "Su, Mo, Tu, We, Th, Fr, Sa";
				else 
					ViewState["NamesDays"] = value;
                                        
			}
		}

		/// <summary>
		/// If true, week starts with Sunday.  Otherwise, Monday.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(true), DescriptionAttribute("If true, week starts with Sunday.  Otherwise, Monday.") ]
		[Bindable(true)]
		public bool SundayWeek
		{
			get
			{                 
				// Reads true unless set to false, and Render sends it as a literal to choose the
				// first weekday.
				return (ViewState["SundayWeek"] == null || (bool)ViewState["SundayWeek"]);                 
			}
			set
			{                       
				ViewState["SundayWeek"] = value;      
			}
		}

		/// <summary>
		/// Date format.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(""), DescriptionAttribute("Date format.") ]
		[Bindable(true)]
		public string DateFormat
		{         
			get
			{                 
				// Render quotes this into the script when non-empty; otherwise the script gets
				// null.
				if(ViewState["DateFormat"] != null)                                 
					return (string)ViewState["DateFormat"];                 
				else                   
					return "";     
			}
			set
			{                       
				ViewState["DateFormat"] = value;      
			}
		}

		/// <summary>
		/// If true, calendar will post back after date is selected.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(false), DescriptionAttribute("If true, calendar will post back after date is selected.") ]
		[Bindable(true)]
		public bool AutoPostBack
		{         
			get
			{                 
				// When true, Render passes the page's postback script for this control, which
				// leads to RaisePostBackEvent.
				return (ViewState["AutoPostBack"] != null && (bool)ViewState["AutoPostBack"]);
			}
			set
			{                       
				ViewState["AutoPostBack"] = value;      
			}
		}

		/// <summary>
		/// Get or set the selected date.
		/// </summary>
		[Browsable(true), Category("Settings"), DescriptionAttribute("Get or set the selected date.") ]
		[Bindable(true)]
		public DateTime SelectedDate
		{
			get
			{
				// The stored string has the form year.month.day.flag. Only the first three parts
				// are parsed here, and the flag is ignored.
				if(ViewState["SelectedDate"] != null)
				{
					string[] data = ((string)ViewState["SelectedDate"]).Split('.');
					return new DateTime(Int32.Parse(data[0]), Int32.Parse(data[1]), Int32.Parse(data[2]));
				}
				// new DateTime(1,1,1) stands for "no selection" and equals DateTime.MinValue;
				// Render tests Year != 1 to detect it.
				return new DateTime(1, 1, 1);

			}
			set
			{
				// Assigning that same value clears the selection. Any other date is stored without
				// zero padding and with a trailing .0 flag; month 3, day 5 gives year.3.5.0. The
				// time of day is dropped.
				if (DateTime.Equals(value, new DateTime(1,1,1)))
					ViewState["SelectedDate"] = null;

				else 
					ViewState["SelectedDate"] = value.Year + "." + value.Month + "." + value.Day + ".0";
			}
		}


		/// <summary>
		/// If true, dates are allowed to be deselected, otherwise not.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(true), DescriptionAttribute("If true, dates are allowed to be deselected, otherwise not.") ]
		[Bindable(true)]
		public bool AllowDeselect
		{         
			get
			{                 
				// Reads true until set, and Render passes it as a literal.
				object o = ViewState["AllowDeselect"];
				return (o == null || (bool) o);
			}
			set
			{                       
				ViewState["AllowDeselect"] = value;      
			}
		}
		
		/// <summary>
		/// An expression that evaluates to a boolean value that determines whether the date should be enabled or not.
		/// </summary>
		[Browsable(true), Category("Settings"), DefaultValue(""), DescriptionAttribute("An expression that evaluates to a boolean value that determines whether the date should be enabled or not.") ]
		public string EnabledDateExpression
		{
			get
			{                 
				// Passed to the script as a quoted string; the server never evaluates it.
				if(ViewState["EnabledDateExpression"] != null)                                 
					return (string)ViewState["EnabledDateExpression"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["EnabledDateExpression"] = value;
			}	
		}

		#region DatePickerMode
		/// <summary>
		/// CSS class for DatePicker button.
		/// </summary>
		[Browsable(true), Category("DatePicker mode"), DefaultValue(""), DescriptionAttribute("CSS class for DatePicker button.") ]
		[Bindable(true)]
		public string CSSDatePickerButton
		{
			get
			{                 
				// Rendered as a class attribute on the date picker button span, or replaced by a
				// fixed name when StyleFolder is set.
				if(ViewState["CSSDatePickerButton"] != null)                                 
					return (string)ViewState["CSSDatePickerButton"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["CSSDatePickerButton"] = value;
			}	
		}

		/// <summary>
		/// TextBoxId to display the date in.
		/// </summary>
		[Browsable(true), Category("DatePicker mode"), DefaultValue(""), DescriptionAttribute("TextBoxId to display the date in.") ]
		[Bindable(true)]
		public string TextBoxId
		{
			get
			{                 
				// Matched against the server ID of a TextBox anywhere in the page by
				// FindTextBoxControl, and Render passes that box's ClientID to the script.
				if(ViewState["TextBoxId"] != null)                                 
					return (string)ViewState["TextBoxId"];                 
				else                   
					return "";     
			}
			set
			{
				ViewState["TextBoxId"] = value;
			}	
		}

		/// <summary>
		/// If true, a text box is displayed for the date and the calendar is hidden.
		/// </summary>
		[Browsable(true), Category("DatePicker mode"), DefaultValue(false), DescriptionAttribute("If true, a text box is displayed for the date and the calendar is hidden.") ]
		[Bindable(true)]
		public bool DatePickerMode
		{
			get
			{                 
				// In Render, this also makes the calendar div absolutely positioned and hidden,
				// adds the button span before it and adds an iframe after it.
				if(ViewState["DatePickerMode"] != null)                                 
					return (bool)ViewState["DatePickerMode"];                 
				else                   
					return false;     
			}
			set
			{
				ViewState["DatePickerMode"] = value;
			}	
		}

		/// <summary>
		/// Left offset from left edge of datepicker icon (can be negative).
		/// </summary>
		[Browsable(true), Category("DatePicker mode"), DefaultValue(-1), DescriptionAttribute("Left offset from left edge of datepicker icon (can be negative).") ]
		[Bindable(true)]
		public int OffsetLeft
		{
			get
			{                 
				// Render passes the value only when it is 0 or more; -1 and every other negative
				// value reach the script as null.
				if(ViewState["OffsetLeft"] != null)                                 
					return (int)ViewState["OffsetLeft"];                 
				else                   
					return -1;     
			}
			set
			{
				ViewState["OffsetLeft"] = value;
			}		
		}

		/// <summary>
		/// Top offset from top edge of datepicker icon (can be negative).
		/// </summary>
		[Browsable(true), Category("DatePicker mode"), DefaultValue(-1), DescriptionAttribute("Top offset from top edge of datepicker icon (can be negative).") ]
		[Bindable(true)]
		public int OffsetTop
		{
			get
			{                 
				// Uses the same rule as OffsetLeft: only zero or positive values are sent, and all
				// others become null.
				if(ViewState["OffsetTop"] != null)                                 
					return (int)ViewState["OffsetTop"];                 
				else                   
					return -1;     
			}
			set
			{
				ViewState["OffsetTop"] = value;
			}	
		}

		/// <summary>
		/// Text or HTML for DatePicker button.
		/// </summary>
		[Browsable(true), Category("DatePicker mode"), DefaultValue(""), DescriptionAttribute("Text or HTML for DatePicker button.") ]
		[Bindable(true)]
		public string DatePickerButtonText
		{
			get
			{                 
				// The default is raw HTML, written unencoded into the button span.
				if(ViewState["DatePickerButtonText"] != null)                                 
					return (string)ViewState["DatePickerButtonText"];                 
				else                   
					return "<span style=\"padding:3px; border:1px solid gray; font:12px Arial; cursor:hand; cursor:pointer;\">Select date</span>";     
			}
			set
			{
				ViewState["DatePickerButtonText"] = value;
			}	
		}
		#endregion
		#endregion

		#region Render
		/// <summary>
		/// Written into both HTML comments, and compared in the browser with the version property
		/// of the script object; a mismatch raises an alert.
		/// </summary>
		private string calendarVersion = "1.1.0.0";

		protected override void OnPreRender(EventArgs e)
		{
			base.OnPreRender (e);
			// The hidden field is registered with an empty value on every render, which
			// LoadPostData reads as "no new choice".
			Page.RegisterHiddenField("h_" + this.ClientID, "");
			// Makes the page call LoadPostData for this control on the next postback, even though
			// no form field carries its UniqueID.
			Page.RegisterRequiresPostBack(this);
		}

		/// <summary>
		/// Searches the control tree for the text box named by TextBoxId.
		/// </summary>
		/// <param name="parent">Control whose children are searched.</param>
		/// <returns>The quoted client id of the text box, or null if none is found.</returns>
		private string FindTextBoxControl(Control parent)
		{
			// Depth-first search of the whole subtree that returns the first TextBox whose server
			// ID matches. Matching is by ID, not ClientID, so when the same ID appears in several
			// naming containers, whichever is met first wins.
			foreach (Control child in parent.Controls)
			{
				if (child is System.Web.UI.WebControls.TextBox && child.ID == TextBoxId)
					return "\"" + child.ClientID + "\"";

				// Children are searched before the remaining siblings, and a hit deeper down ends
				// the whole search.
				if (child.HasControls())
				{
					string found = FindTextBoxControl(child);
					if (found != null)
						return found;
				}
			}
			// Null tells Render to fall back to quoting TextBoxId as it stands.
			return null;
		}

		/// <summary>
		/// Renders the control to the specified HTML writer.
		/// </summary>
		/// <param name="writer">The output parameter receives the HTML writer. </param>
		protected override void Render(HtmlTextWriter writer)
		{
			//+++ Strings to be written
			StringBuilder monthNames = new StringBuilder();
			// Each builder becomes one JavaScript expression in the constructor call.
			StringBuilder dayNames = new StringBuilder();
			StringBuilder specialDates = new StringBuilder();
			StringBuilder specialToolTips = new StringBuilder();
			StringBuilder yearSelector = new StringBuilder();

			//+++ Variables
			string postBack = "null";
			// Unset arguments hold the literal text null, so the script receives JavaScript null.
			string dateFormat = "null";
			string enabledDateExpression = "null";
			// Supplies two constructor arguments at once: the selected date and its flag.
			string selectedDate = "null, 0";
			string textBox = "null";
			string offsetLeft = "null";
			string offsetTop = "null";
			string allowSelectSpecial = "true";
			string doubleCalendar = (DoubleCalendarMode ? "true" : "false");

			//Month names
			string[] months = NamesMonths.Split(',');
			// Builds a JavaScript array literal of trimmed names; "January, February" becomes two
			// quoted strings. A comma goes between items, but not after the last.
			monthNames.Append("new Array(");
			for (int i = 0; i < months.Length; i++)
			{
				if (i == months.Length - 1)
					monthNames.Append("\"" + months[i].Trim() + "\"");
				else
					monthNames.Append("\"" + months[i].Trim() + "\", ");
			}
			monthNames.Append(")");

			//Day names
			string[] days = NamesDays.Split(',');
			// Same construction for day names; how many there are depends on the NamesDays setter
			// rule.
			dayNames.Append("new Array(");
			for (int i = 0; i < days.Length; i++)
			{
				if (i == days.Length - 1)
					dayNames.Append("\"" + days[i].Trim() + "\"");
				else
					dayNames.Append("\"" + days[i].Trim() + "\", ");
			}
			dayNames.Append(")");

			//Today
			string today = "new Date(" + DateToday.Year + ", " + (DateToday.Month - 1) + ", " + DateToday.Day + ")";

			// Boolean settings are written as the bare JavaScript literals true or false.
			string sundayWeek = (SundayWeek ? "true" : "false");
			string showOtherMonthDays = (ShowOtherMonthDays ? "true" : "false");

			//Prepare CSS classes
			string monthClass = (CSSMonth.Length == 0 ? "null" : "\"" + CSSMonth + "\"");
			// Month and day classes go to the script, so they become quoted string literals or
			// null.
			string monthContainerClass = (CSSMonthContainer.Length == 0 ? "null" : "\"" + CSSMonthContainer + "\"");
			string dayClass = (CSSDay.Length == 0 ? "null" : "\"" + CSSDay + "\"");
			string dayNameClass = (CSSDayName.Length == 0 ? "null" : "\"" + CSSDayName + "\"");
			string disabledClass = (CSSDayDisabled.Length == 0 ? "null" : "\"" + CSSDayDisabled + "\"");
			string monthTitleClass = (CSSMonthTitle.Length == 0 ? "null" : "\"" + CSSMonthTitle + "\"");
			string todayClass = (CSSDayToday.Length == 0 ? "null" : "\"" + CSSDayToday + "\"");
			string selectedClass = (CSSDaySelected.Length == 0 ? "null" : "\"" + CSSDaySelected + "\"");
			string specialClass = (CSSDaySpecial.Length == 0 ? "null" : "\"" + CSSDaySpecial + "\"");
			// The title, calendar, arrow and button classes are written straight into HTML, so
			// they become a complete class attribute or empty text.
			string titleClass = (CSSTitle.Length == 0 ? "" : " class=\"" + CSSTitle + "\"");
			string calendarClass = (CSSCalendar.Length == 0 ? "" : " class=\"" + CSSCalendar + "\"");
			string arrowLeftClass = (CSSArrowLeft.Length == 0 ? "" : " class=\"" + CSSArrowLeft + "\"");
			string arrowRightClass = (CSSArrowRight.Length == 0 ? "" : " class=\"" + CSSArrowRight + "\"");
			string datePickerButtonClass = (CSSDatePickerButton.Length == 0 ? "" : " class=\"" + CSSDatePickerButton + "\"");
			string cssPath = CSSPath;

			//Min Date
			string dateMin;
			// JavaScript months run from 0 to 11, so the month is reduced by one; month 12 becomes
			// 11.
			if (DateMin != new DateTime(0))
				dateMin = "new Date(" + DateMin.Year + ", " + (DateMin.Month - 1) + ", " + DateMin.Day + ")";
			else
				dateMin = "null";

			//Max Date
			string dateMax;
			if (DateMax != new DateTime(0))
				dateMax = "new Date(" + DateMax.Year + ", " + (DateMax.Month - 1) + ", " + DateMax.Day + ")";
			else
				dateMax = "null";

			//Weekends and deselection
			string disableWeekend = (AllowSelectWeekend ? "false" : "true");
			// Passed straight through, unlike the weekend flag just above, which is inverted.
			string allowDeselect = (AllowDeselect ? "true" : "false");

			//Set dateChanged method
			string dateChanged = (OnClientDateChanged.Length == 0 ? "null" : OnClientDateChanged);

			// The format is quoted as a string literal; an empty format leaves the null default.
			if (DateFormat.Length > 0)
				dateFormat = "\"" + DateFormat + "\"";

			// The expression is passed as a quoted string for the script to use; it is left null
			// when empty.
			if (EnabledDateExpression.Length > 0)
				enabledDateExpression = "\"" + EnabledDateExpression + "\"";

			//Prepare special dates
			if (SpecialDates.Count > 0)
			{
				// Dates and tooltips are built as two parallel arrays in collection order, so
				// index i in one matches index i in the other.
				specialDates.Append("new Array(");
				specialToolTips.Append("new Array(");
				for (int i = 0; i < SpecialDates.Count; i++)
				{
					specialDates.Append("new Date(" + SpecialDates[i].Year + "," + (SpecialDates[i].Month - 1) + "," + SpecialDates[i].Day + ")");
					// Tooltips are JavaScript-string-encoded, so quotes and line breaks in them
					// are escaped inside the literal.
					specialToolTips.Append("\"" + HttpUtility.JavaScriptStringEncode(SpecialDates[i].ToolTip) + "\"");

					//If not last, append comma
					if (i != SpecialDates.Count - 1)
					{
						specialDates.Append(",");
						specialToolTips.Append(",");
					}
				}
				specialDates.Append(")");
				specialToolTips.Append(")");
			}
			else
			{
				// With no special dates, both arrays become null rather than empty arrays.
				specialDates.Append("null");
				specialToolTips.Append("null");
			}

			// GetPostBackClientEvent returns the script that posts the form back with this control
			// as the event target, and Render quotes it as a string argument.
			if (AutoPostBack)
				postBack = "\"" + Page.GetPostBackClientEvent(this, "") + "\"";

			//Prepare selected date
			if (ViewState["SelectedDate"] != null)
			{
				// Reads the raw string rather than SelectedDate because the fourth, flag part is
				// needed too; a stored value with month 3, day 5 and flag 0 becomes new Date(year,
				// 2, 5), 0.
				string[] parts = ((string)ViewState["SelectedDate"]).Split('.');
				selectedDate = "new Date(" + Int32.Parse(parts[0]) + ", " + (Int32.Parse(parts[1]) - 1) + ", " + Int32.Parse(parts[2]) + "), " + Int32.Parse(parts[3]);
			}

			//Set arguments for DatePicker mode
			string datePicker = (DatePickerMode ? "true" : "false");

			// With no TextBoxId, the script gets null.
			if (TextBoxId.Length == 0)
			{
				textBox = "null";
			}
			else
			{
				// Prefers the rendered ClientID of the matching TextBox; if none is found, the raw
				// TextBoxId is quoted instead.
				textBox = FindTextBoxControl(Page);
				if (textBox == null)
					textBox = "\"" + TextBoxId + "\"";
			}

			if (!AllowSelectSpecial)
				allowSelectSpecial = "false";
			// Zero counts as a real offset; only negative values stay null.
			if (OffsetLeft > -1)
				offsetLeft = OffsetLeft.ToString();
			if (OffsetTop > -1)
				offsetTop = OffsetTop.ToString();

			//Year selector
			if (ShowYearSelector)
			{
				// The lower year is DateMin's year when set, otherwise five years before a
				// selected year earlier than today, otherwise five years before today; the upper
				// bound mirrors this. With today in year T, a selection in T-2 and no limits, the
				// range runs from T-7 to T+5, giving thirteen options with T-2 selected.
				int minYear, maxYear;

				if (DateMin != new DateTime(0))
					minYear = DateMin.Year;
				else if (SelectedDate.Year != 1 && SelectedDate.Year < DateToday.Year)
					minYear = SelectedDate.Year - 5;
				else
					minYear = DateToday.Year - 5;

				if (DateMax != new DateTime(0))
					maxYear = DateMax.Year;
				else if (SelectedDate.Year != 1 && SelectedDate.Year > DateToday.Year)
					maxYear = SelectedDate.Year + 5;
				else
					maxYear = DateToday.Year + 5;

				// On change, the list calls the client object's fo method with the chosen year.
				// The click handler stops the event from bubbling, so clicking the list does not
				// reach outer handlers.
				yearSelector.Append("<select id=\"_" + ClientID + "DD\" onChange=\"oboutCalendar_" + ClientID + ".fo(this.options[this.selectedIndex].value);\" onclick=\"if(!event){event=window.event;};event.cancelBubble=true;if(event.stopPropagation){event.stopPropagation();};\">");
				for (int year = minYear; year <= maxYear; year++)
				{
					// The selected year is marked when there is one, otherwise today's year. If
					// that year lies outside the range, for example below DateMin, no option is
					// marked.
					bool selected = (SelectedDate.Year != 1) ? (year == SelectedDate.Year) : (year == DateToday.Year);
					if (selected)
						yearSelector.Append("<option value=\"" + year + "\" selected>" + year + "</option>");
					else
						yearSelector.Append("<option value=\"" + year + "\">" + year + "</option>");
				}
				yearSelector.Append("</select>");
			}

			//Style folder overrides CSS classes
			if (StyleFolder.Length > 0)
			{
				// A style folder replaces every class, including any set through the CSS
				// properties, with fixed names expected in the folder's style.css.
				monthClass = "\"calendarMonth\"";
				monthContainerClass = "\"calendarMonthContainer\"";
				dayClass = "\"calendarDay\"";
				dayNameClass = "\"calendarDayName\"";
				disabledClass = "\"calendarDayDisabled\"";
				monthTitleClass = "\"calendarMonthTitle\"";
				todayClass = "\"calendarDayToday\"";
				selectedClass = "\"calendarDaySelected\"";
				specialClass = "\"calendarDaySpecial\"";
				titleClass = " class=\"calendarTitle\"";
				calendarClass = " class=\"calendarCalendar\"";
				arrowLeftClass = " class=\"calendarArrowLeft\"";
				arrowRightClass = " class=\"calendarArrowRight\"";
				// The folder is joined with a slash, so it should be given without a trailing
				// slash.
				cssPath = StyleFolder + "/style.css";
				datePickerButtonClass = " class=\"calendarDatePickerButton\"";
			}

			// The same marker comment is written before and after the control's markup.
			writer.Write("\n\n<!--   drametec Calendar version " + calendarVersion + "  http://www.calendar-vendor.example   -->\n\n");

			// Without a CSS path or style folder, no stylesheet link is emitted and styling is
			// left to the page.
			if (cssPath.Length > 0)
				writer.Write("<link rel=\"stylesheet\" href=\"" + cssPath + "\" />");

			//Datepicker button
			if (DatePickerMode)
				writer.Write("<span id=\"_" + ClientID + "B\"" + datePickerButtonClass + " onclick=\"oboutCalendar_" + ClientID + ".an(event);\">" + DatePickerButtonText + "</span>");

			//Write control with html
			writer.Write("<div id=\"_" + ClientID + "Calendar\" style=\"overflow:hidden;" + ((DatePickerMode) ? "position:absolute;display:none;z-index:10000;" : "visibility:hidden;") + "\"" + calendarClass + ">");

			//Top title
			if (TitleVisible && TitleTop)
			{
				// Writes the left arrow, the title cell and the right arrow in one row; the arrows
				// call the client object's aa method with 1 and 0.
				writer.Write("<table border=\"0\" cellspacing=\"0\" cellpadding=\"0\" width=\"100%\"><tr><td><div" + arrowLeftClass + " onclick=\"oboutCalendar_" + ClientID + ".aa(1)\">" + TextArrowLeft + "</div></td>");
				writer.Write("<td width=\"100%\"><div" + titleClass + ">");
				// In double mode, the title text is shown with the year selector after it, and the
				// selector text is empty when ShowYearSelector is off. In single mode, a shown
				// selector replaces the title text.
				if (DoubleCalendarMode)
					writer.Write(TitleText + "&#160;" + yearSelector.ToString());
				else if (ShowYearSelector)
					writer.Write(yearSelector.ToString());
				else
					writer.Write(TitleText);
				writer.Write("</div></td><td><div" + arrowRightClass + " onclick=\"oboutCalendar_" + ClientID + ".aa(0)\">" + TextArrowRight + "</div></td></tr></table>");
			}

			//For opera, have to align left
			writer.Write("<div style=\"width:800%; position:relative; left:0px;\"><table id=\"_" + ClientID + "mover\" " + ((Page.Request.Browser.Browser.IndexOf("Opera") != -1) ? "align=\"left\" " : "") + "style=\"position:relative;\" cellspacing=\"0\" cellpadding=\"0\" style=\"overflow:hidden;\"><tr></tr></table></div>");

			//Bottom title
			if (TitleVisible && !TitleTop)
			{
				// Same markup as the top title, emitted after the month strip when TitleTop is
				// false.
				writer.Write("<table border=\"0\" cellspacing=\"0\" cellpadding=\"0\" width=\"100%\"><tr><td><div" + arrowLeftClass + " onclick=\"oboutCalendar_" + ClientID + ".aa(1)\">" + TextArrowLeft + "</div></td>");
				writer.Write("<td width=\"100%\"><div" + titleClass + ">");
				if (DoubleCalendarMode)
					writer.Write(TitleText + "&#160;" + yearSelector.ToString());
				else if (ShowYearSelector)
					writer.Write(yearSelector.ToString());
				else
					writer.Write(TitleText);
				writer.Write("</div></td><td><div" + arrowRightClass + " onclick=\"oboutCalendar_" + ClientID + ".aa(0)\">" + TextArrowRight + "</div></td></tr></table>");
			}

			// Closes the calendar div whose style depends on DatePickerMode.
			writer.Write("</div>");

			// In date picker mode, a hidden, absolutely positioned empty iframe is written after
			// the calendar, carrying its own id.
			if (DatePickerMode)
				writer.Write("<IFRAME id=\"_" + ClientID + "frame\" style=\"DISPLAY:none; LEFT:0px; POSITION:absolute; TOP:0px\" src=\"javascript:false;\" frameBorder=\"0\" scrolling=\"no\"></IFRAME>");

			//Script file
			if (ScriptPath.Length == 0)
				writer.Write("<script language=\"javascript\" src=\"oboutCalendar.js\"></script>");
			else
				writer.Write("<script language=\"javascript\" src=\"" + ScriptPath + "/oboutCalendar.js\"></script>");

			//Constructor call
			writer.Write("<script language=\"javascript\">");
			// The arguments are positional and must follow the order the script's constructor
			// expects; selectedDate expands to two of them. The object is stored in a global
			// variable named after ClientID, which the inline handlers above call.
			writer.Write("try { var oboutCalendar_" + ClientID + " = new oboutCalendar(\"_" + ClientID + "\"," + Speed + "," + doubleCalendar + ", " +
				monthNames.ToString() + ", " + dayNames.ToString() + ", " + today + ", " + showOtherMonthDays + ", " + sundayWeek + ", " +
				monthClass + ", " + monthContainerClass + ", " + dayClass + ", " + dayNameClass + ", " + disabledClass + ", " +
				monthTitleClass + ", " + todayClass + ", " + selectedClass + ", " + specialClass + ", " +
				dateMin + ", " + dateMax + ", " + disableWeekend + ", " + dateChanged + ", true, " + specialDates.ToString() + ", " +
				dateFormat + ", " + postBack + ", " + selectedDate + ", " + datePicker + ", " + WidthOfMonthContainer + ", " +
				textBox + ", " + offsetLeft + ", " + offsetTop + ", " + allowSelectSpecial + ", " + specialToolTips.ToString() + ", " +
				allowDeselect + ", " + enabledDateExpression + ");");
			// If construction throws, for example because the script file did not load, the catch
			// asks the user whether to open a help page.
			writer.Write("} catch(e) {");
			writer.Write("if (confirm(\"File \\\"" + ScriptPath + "/oboutCalendar.js\\\" cannot be found.\\n\\nSelect OK to go to\\nhttp://www.calendar-vendor.example/calendar/scriptpath.aspx\\nfor more details.\\n\\n\\nOr contact support at support@calendar-vendor.example\")) {");
			writer.Write("window.location = \"http://www.calendar-vendor.example/calendar/scriptpath.aspx\";}}");
			// Runs after the try block and compares calendarVersion with the version the script
			// object reports, alerting on a mismatch.
			writer.Write("if(oboutCalendar_" + ClientID + " && oboutCalendar_" + ClientID + ".version != \"" + calendarVersion + "\") {alert(\"DLL and oboutCalendar.js versions do not match.\\n\\nDLL version " + calendarVersion + "\\noboutCalendar.js version \" + oboutCalendar_" + ClientID + ".version);}");
			writer.Write("</script>");

			// The closing marker comment matches the opening one.
			writer.Write("\n\n<!--   drametec Calendar version " + calendarVersion + "  http://www.calendar-vendor.example   -->\n\n");
		}

		#endregion
	}
}
