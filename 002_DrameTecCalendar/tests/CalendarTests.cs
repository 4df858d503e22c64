/*
 * Tests the calendar control directly, without a web server. The first test feeds posted form
 * values through the postback data interface and checks when a change is reported, how often
 * DateChanged fires and what SelectedDate becomes. The second test builds the designer around a
 * calendar that has one special date. It then checks the generated preview HTML and whether a
 * changed property would be written to the page markup.
 */
using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Web.UI;
using DrameTec.Calendar;
using DrameTec.Calendar.Designer;
using Xunit;

namespace DrameTec.Calendar.Tests
{
    public class CalendarTests
    {
        /// <summary>
        /// Builds a form post whose only field is h_cal, the key the calendar with ID "cal" reads
        /// its date from.
        /// </summary>
        static NameValueCollection Posted(string value)
        {
            return new NameValueCollection { { "h_cal", value } };
        }

        [Fact]
        public void PostedDateSetsSelectedDateAndRaisesDateChangedOnceAndZeroClearsIt()
        {
            var calendar = new Calendar { ID = "cal" };
            int raised = 0;
            calendar.DateChanged += (sender, e) => raised++;
            IPostBackDataHandler data = calendar;

            // Neither a missing field nor an empty value counts as a change.
            Assert.False(data.LoadPostData("cal", new NameValueCollection()));
            Assert.False(data.LoadPostData("cal", Posted("")));
            Assert.True(data.LoadPostData("cal", Posted("2024.5.17.1")));
            // An AutoPostBack both changes the data and targets the control: one event only.
            data.RaisePostDataChangedEvent();
            ((IPostBackEventHandler)calendar).RaisePostBackEvent("");
            Assert.Equal(1, raised);
            Assert.Equal(new DateTime(2024, 5, 17), calendar.SelectedDate);

            // Posting the same value again reports no change, because the date is already
            // selected.
            Assert.False(data.LoadPostData("cal", Posted("2024.5.17.1")));
            // "0" counts as a change and resets SelectedDate to DateTime.MinValue.
            Assert.True(data.LoadPostData("cal", Posted("0")));
            Assert.Equal(new DateTime(1, 1, 1), calendar.SelectedDate);
        }

        [Fact]
        public void DesignerPreviewRendersTheMonthsWithTheSpecialDate()
        {
            var calendar = new Calendar { ID = "cal" };
            // Every month has a 28th, so the special date always falls in the month shown first.
            DateTime today = DateTime.Today, special = new DateTime(today.Year, today.Month, 28);
            calendar.SpecialDates.Add(new SpecialDate(special));
            // Mono's web designer base classes throw NotImplementedException from their constructor
            // and Initialize, so the designer is made without them and handed its component directly.
            var designer = (CalendarDesigner)FormatterServices.GetUninitializedObject(typeof(CalendarDesigner));
            // Fills the first non-public IComponent field of ComponentDesigner, so the designer
            // works on this calendar without Initialize being called.
            typeof(ComponentDesigner).GetFields(BindingFlags.NonPublic | BindingFlags.Instance)
                .First(f => f.FieldType == typeof(IComponent)).SetValue(designer, calendar);

            string html = designer.GetDesignTimeHtml();

            // NamesMonths is comma-separated and indexed by Month - 1, so May takes entry 4.
            string[] months = calendar.NamesMonths.Split(',');
            Assert.Contains(months[today.Month - 1] + " " + today.Year, html);
            // AddMonths rolls the year over, so from December 2024 the second heading must read
            // January 2025.
            DateTime next = today.AddMonths(1);
            Assert.Contains(months[next.Month - 1] + " " + next.Year, html);
            Assert.Contains("color:crimson; text-align:center; padding:1px; border:0px solid #993766;\">28</td>", html);
            Assert.Contains(calendar.TitleText, html);
            // A year selector switched on in the designer is written to the page.
            calendar.ShowYearSelector = true;
            Assert.True(TypeDescriptor.GetProperties(calendar)["ShowYearSelector"].ShouldSerializeValue(calendar));
        }
    }
}
