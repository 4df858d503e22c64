using System;

namespace DrameTec.Calendar
{
    /// <summary>
    /// Represents the method that will handle the DrameTec.Calendar.Calendar.DateChanged event.
    /// </summary>
    public delegate void DateChangedEventHandler(object sender, EventArgs e);
}
