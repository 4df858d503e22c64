/*
 * Runs end-to-end tests against the example site that a shared ExampleSite fixture serves. One
 * test posts the form back with the view-state fields taken from the page and a date in h_cal. It
 * then checks the rendered result and that the special dates survive the postback. The other test
 * starts headless Chromium, drives it over the DevTools web-socket protocol to click a day, and
 * polls page script until the text box and the server-rendered date agree. Every wait times out
 * with an assertion failure or an exception.
 */
using System;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.WebSockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web;
using Xunit;

namespace DrameTec.Calendar.Tests
{
    public class ExampleTests : IClassFixture<ExampleSite>
    {
        readonly ExampleSite site;

        public ExampleTests(ExampleSite site)
        {
            this.site = site;
        }

        /// <summary>
        /// The regex needs id to come directly before value. A missing field yields "", and the
        /// value is HTML-decoded because the page escapes attributes.
        /// </summary>
        static string Field(string html, string name)
        {
            Match m = Regex.Match(html, "id=\"" + name + "\" value=\"([^\"]*)\"");
            return m.Success ? HttpUtility.HtmlDecode(m.Groups[1].Value) : "";
        }

        string PostBack(string page, string hiddenDate)
        {
            // __EVENTTARGET "cal" sends the postback to the calendar, the same way AutoPostBack
            // would.
            var form = new NameValueCollection {
                { "__VIEWSTATE", Field(page, "__VIEWSTATE") }, { "__EVENTVALIDATION", Field(page, "__EVENTVALIDATION") },
                { "__EVENTTARGET", "cal" }, { "__EVENTARGUMENT", "" }, { "date", "" }, { "h_cal", hiddenDate } };
            using (var client = new WebClient())
                return Encoding.UTF8.GetString(client.UploadValues(site.Url + "Default.aspx", form));
        }

        [Fact]
        public void PostedDateReachesDateChangedAndSpecialDatesSurvivePostbacks()
        {
            DateTime special = DateTime.Today.AddDays(7);
            // Script months are zero-based, so a special date of 2024-05-17 appears as new
            // Date(2024,4,17).
            string specialScript = "new Array(new Date(" + special.Year + "," + (special.Month - 1) + "," + special.Day + "))";
            string page = ExampleSite.Get(site.Url);
            Assert.Contains(specialScript, page);

            page = PostBack(page, "2024.5.17.0");
            Assert.Contains("<span id=\"chosen\">2024-05-17</span>", page);
            Assert.Contains("new Date(2024, 4, 17), 0", page);
            Assert.Contains(specialScript, page);
            // Checks that quotes inside the special date's text come out escaped in the script
            // literal.
            Assert.Contains("new Array(\"The \\\"review\\\", a week from today\")", page);
        }

        [Fact]
        public void DatePickedWithTheMouseFillsTheTextBoxAndIsPostedBack()
        {
            DateTime first = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
            string expected = first.ToString("yyyy-MM-dd");
            using (var browser = new Chromium(site.Url))
            {
                browser.WaitFor("document.readyState == 'complete' && window.oboutCalendar_cal ? 'ready' : ''", "ready");
                browser.Click("#_calB");
                // data-d holds the year and the zero-based month, as script dates do.
                browser.Click("#_calmover td[data-d='" + first.Year + "," + (first.Month - 1) + ",1,0']");
                browser.WaitFor("document.getElementById('chosen').textContent + '|' + document.getElementById('date').value",
                    expected + "|" + expected);
            }
        }

        /// <summary>Headless Chromium driven through the DevTools protocol over a web socket.</summary>
        sealed class Chromium : IDisposable
        {
            readonly Process process;
            readonly string profile = Path.Combine(Path.GetTempPath(), "calendar-chromium-" + Guid.NewGuid().ToString("N"));
            readonly ClientWebSocket socket = new ClientWebSocket();
            /// <summary>
            /// Request IDs count up from 1, so each reply can be matched to its request.
            /// </summary>
            int lastId;

            public Chromium(string url)
            {
                // With remote-debugging-port=0, Chromium writes the port it chose to
                // DevToolsActivePort in the profile directory.
                process = Process.Start(new ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --disable-background-networking " +
                    "--disable-component-update --no-first-run --window-size=1000,700 --remote-debugging-port=0 --user-data-dir=" + profile + " " + url)
                    { UseShellExecute = false, RedirectStandardError = true });
                // Standard error is drained and discarded so that a full pipe cannot block the
                // browser.
                process.ErrorDataReceived += (sender, e) => { };
                process.BeginErrorReadLine();
                string portFile = Path.Combine(profile, "DevToolsActivePort");
                for (DateTime end = DateTime.Now.AddMinutes(1); !File.Exists(portFile) || new FileInfo(portFile).Length == 0; Thread.Sleep(200))
                    if (DateTime.Now > end) throw new TimeoutException("Chromium did not start");
                string port = File.ReadAllLines(portFile)[0];
                string pages = ExampleSite.Get("http://127.0.0.1:" + port + "/json/list");
                // Takes the debugger URL of the first page target. This depends on the JSON
                // spacing and on type appearing before webSocketDebuggerUrl.
                string ws = Regex.Match(pages, "\"type\": \"page\",[^}]*\"webSocketDebuggerUrl\": \"([^\"]+)\"").Groups[1].Value;
                socket.ConnectAsync(new Uri(ws), CancellationToken.None).Wait();
            }

            string Send(string method, string parameters)
            {
                int id = ++lastId;
                byte[] message = Encoding.UTF8.GetBytes("{\"id\":" + id + ",\"method\":\"" + method + "\",\"params\":" + parameters + "}");
                socket.SendAsync(new ArraySegment<byte>(message), WebSocketMessageType.Text, true, CancellationToken.None).Wait();
                // Joins message fragments until EndOfMessage and skips events and other replies.
                // The trailing comma in the prefix keeps id 3 from matching a reply to id 31.
                var buffer = new byte[65536];
                while (true)
                {
                    var text = new StringBuilder();
                    WebSocketReceiveResult result;
                    do
                    {
                        result = socket.ReceiveAsync(new ArraySegment<byte>(buffer), CancellationToken.None).Result;
                        text.Append(Encoding.UTF8.GetString(buffer, 0, result.Count));
                    } while (!result.EndOfMessage);
                    if (text.ToString().StartsWith("{\"id\":" + id + ","))
                        return text.ToString();
                }
            }

            string Evaluate(string expression)
            {
                // Encoding with quotes makes the expression a JSON string. returnByValue returns
                // the result inline, and only a string result is extracted.
                string reply = Send("Runtime.evaluate", "{\"expression\":" + HttpUtility.JavaScriptStringEncode(expression, true) + ",\"returnByValue\":true}");
                Match m = Regex.Match(reply, "\"value\":\"((?:[^\"\\\\]|\\\\.)*)\"");
                return m.Success ? Regex.Unescape(m.Groups[1].Value) : "";
            }

            public void WaitFor(string expression, string expected)
            {
                string value = "";
                for (DateTime end = DateTime.Now.AddMinutes(1); DateTime.Now < end && value != expected; Thread.Sleep(200))
                    value = Evaluate("(function () { try { return String(" + expression + "); } catch (e) { return ''; } })()");
                // Fails after one minute, reporting the last value seen.
                Assert.Equal(expected, value);
            }

            /// <summary>Presses and releases the left mouse button over the middle of the element.</summary>
            public void Click(string selector)
            {
                string point = Evaluate("(function () { var r = document.querySelector(\"" + selector + "\").getBoundingClientRect(); " +
                    "return Math.round(r.left + r.width / 2) + ',' + Math.round(r.top + r.height / 2); })()");
                // A missing element gives no numeric point, so the assertion fails. A negative
                // coordinate fails it too.
                Assert.Matches("^[0-9]+,[0-9]+$", point);
                string[] xy = point.Split(',');
                foreach (string type in new[] { "mouseMoved", "mousePressed", "mouseReleased" })
                    Send("Input.dispatchMouseEvent", "{\"type\":\"" + type + "\",\"x\":" + xy[0] + ",\"y\":" + xy[1] + ",\"button\":\"left\",\"clickCount\":1}");
            }

            public void Dispose()
            {
                // The socket is closed before the process is killed. Process.Kill is skipped if
                // Chromium has already exited.
                socket.Dispose();
                if (!process.HasExited) process.Kill();
                process.WaitForExit(10000);
                try { Directory.Delete(profile, true); } catch (IOException) { }
            }
        }
    }
}
