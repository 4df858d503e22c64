using System;
using System.Web.UI;
using System.ComponentModel;

namespace DrameTec.Calendar
{
    /// <summary>
    /// Represents a special date of an DrameTec.Calendar.Calendar instance.
    /// </summary>
    [ToolboxItem(false)]
    public class SpecialDate : Control
    {
        /// <summary>
        /// Initializes a new instance of the SpecialDate class.
        /// </summary>
        public SpecialDate()
        {
        }

        /// <summary>
        /// Initializes a new instance of the SpecialDate class.
        /// </summary>
        /// <param name="specialDate">The System.DateTime of the control.</param>
        public SpecialDate(DateTime specialDate)
        {
            this.Year = specialDate.Year;
            this.Month = specialDate.Month;
            this.Day = specialDate.Day;
        }

        /// <summary>
        /// Initializes a new instance of the SpecialDate class.
        /// </summary>
        /// <param name="Year">Special date year.</param>
        /// <param name="Month">Special date month.</param>
        /// <param name="Day">Special date day.</param>
        public SpecialDate(int Year, int Month, int Day)
        {
            this.Year = Year;
            this.Month = Month;
            this.Day = Day;
        }

        /// <summary>
        /// Gets or sets the Year.
        /// </summary>
        [Bindable(true), Category("Settings"), DefaultValue(""), Description("Special date year.")]
        public int Year
        {
            get
            {
                object stored = this.ViewState["Year"];
                if (stored != null)
                {
                    return (int)stored;
                }
                return DateTime.Today.Year;
            }

            set
            {
                this.ViewState["Year"] = value;
            }
        }

        /// <summary>
        /// Gets or sets the Month.
        /// </summary>
        [Bindable(true), Category("Settings"), DefaultValue(""), Description("Special date month.")]
        public int Month
        {
            get
            {
                object stored = this.ViewState["Month"];
                if (stored != null)
                {
                    return (int)stored;
                }
                return DateTime.Today.Month;
            }

            set
            {
                this.ViewState["Month"] = value;
            }
        }

        /// <summary>
        /// Gets or sets the Day.
        /// </summary>
        [Bindable(true), Category("Settings"), DefaultValue(""), Description("Special date day.")]
        public int Day
        {
            get
            {
                object stored = this.ViewState["Day"];
                if (stored != null)
                {
                    return (int)stored;
                }
                return DateTime.Today.Day;
            }

            set
            {
                this.ViewState["Day"] = value;
            }
        }


        /// <summary>
        /// Gets or sets the ToolTip property.
        /// </summary>
        [Bindable(true), Category("Settings"), DefaultValue(""), Description("Special date tooltip.")]
        public string ToolTip
        {
            get
            {
                string toolTip = (string)this.ViewState["ToolTip"];
                if (toolTip != null)
                {
                    return toolTip;
                }
                return string.Empty;
            }

            set
            {
                this.ViewState["ToolTip"] = value;
            }
        }
    }
}
