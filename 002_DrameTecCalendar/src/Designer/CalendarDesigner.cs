/*
 * Renders a static HTML preview of the Calendar control for the design surface. GetDesignTimeHtml
 * reads the control's settings through the designer's Component, wraps one or two month grids from
 * BuildMonth in an outer table, and puts the title bar above or below them. BuildMonth lays out
 * each month as a grid of six week rows and asks IsDateSpecial about each in-month day so those
 * dates get their own style. Any exception raised while building, including one from the helper
 * methods, becomes a placeholder that shows the exception message.
 */
using System;
using System.Web.UI.WebControls;
using System.Web.UI;
using System.Web.UI.Design;
using System.Text;
using System.Resources;
using System.ComponentModel.Design;
using System.ComponentModel;

namespace DrameTec.Calendar.Designer
{
    /// <summary>
    /// Holds no state of its own; every method casts Component to Calendar again, so each render
    /// reflects the control's current property values.
    /// </summary>
    public sealed class CalendarDesigner : ControlDesigner
    {
        /// <summary>
        /// Gets the design-time HTML.
        /// </summary>
        public override string GetDesignTimeHtml()
        {
            Calendar calendar = (Calendar)this.Component;
            string result = "";
            // The whole build sits inside the try, so a failure in BuildMonth still yields the
            // error placeholder instead of an exception in the designer. One such failure is a
            // NamesMonths or NamesDays list too short for the index used.
            try
            {
                StringBuilder builder = new StringBuilder();

                builder.Append("<table border=\"0\" cellspacing=\"0\" cellpadding=\"0\" style=\"border:1px solid #999999; background-color:#FFFFFF; z-index:1;\">");
                // The title bar is emitted either here or after the month row, never both:
                // TitleTop picks the position and TitleVisible hides it entirely.
                if (calendar.TitleVisible && calendar.TitleTop)
                {
                    // colspan 2 spans both month cells in double mode; in single mode the row
                    // below has only one cell.
                    builder.Append("<tr><td colspan=\"2\" align=\"center\">");
                    builder.Append("<table border=\"0\" cellspacing=\"0\" cellpadding=\"0\"><tr>");
                    builder.Append("<td style=\"font:bold 12px Tahoma; color:#333333; text-align:center; padding-left:4px; padding-right:4px; cursor:hand;\">");
                    builder.Append(calendar.TextArrowLeft);
                    builder.Append("</td>");
                    builder.Append("<td width=\"100%\" style=\"font:bold 12px Tahoma; color:#333333; text-align:center; padding:2px;\">");
                    builder.Append(calendar.TitleText);
                    builder.Append("</td>");
                    builder.Append("<td style=\"font:bold 12px Tahoma; color:#333333; text-align:center; padding-left:4px; padding-right:4px; cursor:hand;\">");
                    builder.Append(calendar.TextArrowRight);
                    builder.Append("</td>");
                    builder.Append("</tr></table></td></tr>");
                }
                builder.Append("<tr><td align=\"center\" valign=\"top\">");
                // The preview is anchored to the current month from DateTime.Today, so it changes
                // with the system date.
                builder.Append(BuildMonth(DateTime.Today).ToString());

                if (calendar.DoubleCalendarMode)
                {
                    builder.Append("</td><td align=\"center\" valign=\"top\">");
                    // The second grid shows the following month; AddMonths carries over the year,
                    // so December is followed by January of the next year.
                    builder.Append(BuildMonth(DateTime.Today.AddMonths(1)).ToString());
                }

                builder.Append("</td></tr>");

                if (calendar.TitleVisible && !calendar.TitleTop)
                {
                    builder.Append("<tr><td colspan=\"2\" align=\"center\">");
                    builder.Append("<table border=\"0\" cellspacing=\"0\" cellpadding=\"0\"><tr>");
                    builder.Append("<td style=\"font:bold 12px Tahoma; color:#333333; text-align:center; padding-left:4px; padding-right:4px; cursor:hand;\">");
                    builder.Append(calendar.TextArrowLeft);
                    builder.Append("</td>");
                    builder.Append("<td width=\"100%\" style=\"font:bold 12px Tahoma; color:#333333; text-align:center; padding:2px;\">");
                    builder.Append(calendar.TitleText);
                    builder.Append("</td>");
                    builder.Append("<td style=\"font:bold 12px Tahoma; color:#333333; text-align:center; padding-left:4px; padding-right:4px; cursor:hand;\">");
                    builder.Append(calendar.TextArrowRight);
                    builder.Append("</td>");
                    builder.Append("</tr></table></td></tr>");
                }

                builder.Append("</table>");
                result = builder.ToString();
            }
            catch (Exception exception)
            {
                result = this.GetErrorDesignTimeHtml(exception);
            }

            return result;
        }

        /// <summary>
        /// Builds the HTML of the month that contains the specified date.
        /// </summary>
        /// <param name="dt">The System.DateTime instance.</param>
        /// <returns>A System.Text.StringBuilder instance that contains the formatted calendar.</returns>
        private StringBuilder BuildMonth(DateTime dt)
        {
            Calendar calendar = (Calendar)this.Component;
            int month = dt.Month;
            int nextMonthDay = 1;
            int row = 0;
            // Starts from the first of the month. The main loop advances day by one until its
            // month differs from month, which ends the in-month loop.
            DateTime day = new DateTime(dt.Year, dt.Month, 1);
            StringBuilder builder = new StringBuilder();
            builder.Append("<table border=\"0\" cellspacing=\"0\" cellpadding=\"0\" style=\"width:163px; margin:2px; background-color:#F6F6F6; border:1px solid #dddddd;\">");
            builder.Append("<tr><td colspan=\"7\" align=\"center\" valign=\"middle\" style=\"font:bold 12px Tahoma; text-align:center; padding:4px; color:#333333;\">");
            // NamesMonths must hold at least twelve comma-separated names, and entry Month - 1 is
            // used, so March reads the third entry. Split keeps any spaces around the names.
            builder.Append(calendar.NamesMonths.Split(',')[day.Month - 1]);
            builder.Append(" ");
            builder.Append(day.Year);
            builder.Append("</td>");
            builder.Append("</tr><tr>");
            builder.Append("<td width=\"14.2%\" style=\"font:bold 11px Tahoma; color:#333333; text-align:center;\">");
            // The seven NamesDays entries head columns 0 to 6. Day cells are placed by
            // (int)DayOfWeek, where Sunday is 0, so the first name heads the Sunday column.
            builder.Append(calendar.NamesDays.Split(',')[0]);
            builder.Append("</td>");
            builder.Append("<td width=\"14.2%\" style=\"font:bold 11px Tahoma; color:#333333; text-align:center;\">");
            builder.Append(calendar.NamesDays.Split(',')[1]);
            builder.Append("</td>");
            builder.Append("<td width=\"14.2%\" style=\"font:bold 11px Tahoma; color:#333333; text-align:center;\">");
            builder.Append(calendar.NamesDays.Split(',')[2]);
            builder.Append("</td>");
            builder.Append("<td width=\"14.2%\" style=\"font:bold 11px Tahoma; color:#333333; text-align:center;\">");
            builder.Append(calendar.NamesDays.Split(',')[3]);
            builder.Append("</td>");
            builder.Append("<td width=\"14.2%\" style=\"font:bold 11px Tahoma; color:#333333; text-align:center;\">");
            builder.Append(calendar.NamesDays.Split(',')[4]);
            builder.Append("</td>");
            builder.Append("<td width=\"14.2%\" style=\"font:bold 11px Tahoma; color:#333333; text-align:center;\">");
            builder.Append(calendar.NamesDays.Split(',')[5]);
            builder.Append("</td>");
            builder.Append("<td width=\"14.2%\" style=\"font:bold 11px Tahoma; color:#333333; text-align:center;\">");
            builder.Append(calendar.NamesDays.Split(',')[6]);
            builder.Append("</td></tr><tr>");

            // Day number of the last day of the previous month, used to number the leading grey
            // cells.
            int previousMonthLastDay = day.AddDays(-1.0).Day;
            int column = 0;
            // Writes one leading cell for each weekday before the first of the month. Example: a
            // month starting on Wednesday (DayOfWeek 3) after a 30-day month gives 30 - 3 + 1 + 0
            // = 28, then 29 and 30, in columns 0 to 2. With ShowOtherMonthDays off the cells are
            // blank.
            while (column < (int)day.DayOfWeek)
            {
                builder.Append("<td style=\"font:11px Tahoma; color:#C0C2C1; text-align:center; padding:1px; border:1px solid #F6F6F6;\">");
                builder.Append(calendar.ShowOtherMonthDays ? (previousMonthLastDay - (int)day.DayOfWeek + 1 + column).ToString() : "&nbsp;");
                builder.Append("</td>");
                column++;
            }

            while (day.Month == month)
            {
                // The row break is taken before a day is written rather than after. A month that
                // fills its last row exactly therefore leaves no empty open row. row counts the
                // week rows begun after the first.
                if (column == 7)
                {
                    builder.Append("</tr><tr>");
                    column = 0;
                    row++;
                }

                // Special dates are checked first, so a special date that is also today gets the
                // special style, not the today style.
                if (this.IsDateSpecial(day))
                {
                    builder.Append("<td style=\"font:bold 11px Tahoma; color:crimson; text-align:center; padding:1px; border:0px solid #993766;\">");
                    builder.Append(day.Day);
                    builder.Append("</td>");
                }
                else if (day == DateTime.Today)
                {
                    builder.Append("<td style=\"font:bold 11px Tahoma; color:navy; text-align:center; padding:1px; background-color:#99ccee; border:1px solid #ECECEE; cursor:hand;\">");
                    builder.Append(day.Day);
                    builder.Append("</td>");
                }
                else
                {
                    builder.Append("<td style=\"font:11px Tahoma; color:#333333; text-align:center; padding:1px; border:1px solid #F6F6F6; cursor:hand;\">");
                    builder.Append(day.Day);
                    builder.Append("</td>");
                }

                day = day.AddDays(1.0);
                column++;
            }

            // Completes the last partial week with next-month numbers starting at 1; skipped when
            // the month ends in the last column.
            while (column < 7)
            {
                builder.Append("<td style=\"font:11px Tahoma; color:#C0C2C1; text-align:center; padding:1px; border:1px solid #F6F6F6;\">");
                builder.Append(calendar.ShowOtherMonthDays ? nextMonthDay.ToString() : "&nbsp;");
                builder.Append("</td>");
                nextMonthDay++;
                column++;
            }

            // Pads with whole rows until row reaches 5, so every grid has six week rows and
            // side-by-side previews keep the same height. Example: a 28-day February starting on
            // Sunday ends with row 3 and column 7, so this adds two rows numbered 1 to 14.
            while (row < 5)
            {
                builder.Append("</tr><tr>");
                for (column = 0; column < 7; column++)
                {
                    builder.Append("<td style=\"font:11px Tahoma; color:#C0C2C1; text-align:center; padding:1px; border:1px solid #F6F6F6;\">");
                    builder.Append(calendar.ShowOtherMonthDays ? nextMonthDay.ToString() : "&nbsp;");
                    builder.Append("</td>");
                    nextMonthDay++;
                }
                row++;
            }

            builder.Append("</tr></table>");
            return builder;
        }

        /// <summary>
        /// Returns true if the specified date is special date.
        /// </summary>
        /// <param name="dt">The System.DateTime instance.</param>
        /// <returns>A boolean indicating if the specified date is special date.</returns>
        private bool IsDateSpecial(DateTime dt)
        {
            Calendar calendar = (Calendar)this.Component;
            if (calendar.SpecialDates.Count > 0)
            {
                // Scans SpecialDates in order, comparing day, month and year separately, so any
                // time of day in dt is ignored; the first match returns true.
                for (int index = 0; index < calendar.SpecialDates.Count; index++)
                {
                    if ((dt.Day == calendar.SpecialDates[index].Day) && (dt.Month == calendar.SpecialDates[index].Month) && (dt.Year == calendar.SpecialDates[index].Year))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Used to get an alternate representation of the control's design-time content in case of an error.
        /// </summary>
        /// <param name="e">The System.Exception instance.</param>
        /// <returns>An error message with an alternate representation of the control's design-time content in case of an error.</returns>
        protected override string GetErrorDesignTimeHtml(Exception e)
        {
            // Hands off to the base placeholder rendering, which shows only the exception message
            // in place of the calendar preview.
            return this.CreatePlaceHolderDesignTimeHtml(e.Message);
        }
    }
}
