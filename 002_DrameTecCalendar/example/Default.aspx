<%@ Page Language="C#" AutoEventWireup="true" %>
<%@ Register TagPrefix="dt" Namespace="DrameTec.Calendar" Assembly="DrameTec.Calendar" %>
<script runat="server">
    // A special date a week ahead, added once: the control keeps it across postbacks.
    void Page_Load(object sender, EventArgs e)
    {
        if (!IsPostBack)
            cal.SpecialDates.Add(new SpecialDate(DateTime.Today.AddDays(7)) { ToolTip = "The \"review\", a week from today" });
    }

    void cal_DateChanged(object sender, EventArgs e)
    {
        chosen.Text = cal.SelectedDate == new DateTime(1, 1, 1) ? "(none)" : cal.SelectedDate.ToString("yyyy-MM-dd");
    }
</script>
<html>
<head><title>DrameTec Calendar example</title></head>
<body>
<form id="form1" runat="server">
    <p>Date: <asp:TextBox ID="date" runat="server" />
    <dt:Calendar ID="cal" runat="server" DatePickerMode="true" TextBoxId="date" DateFormat="yyyy-mm-dd"
        DoubleCalendarMode="false" AutoPostBack="true" ScriptPath="." StyleFolder="res"
        OnDateChanged="cal_DateChanged" /></p>
    <p>Chosen date: <asp:Label ID="chosen" runat="server" Text="(none)" /></p>
</form>
</body>
</html>
