/*
 * The HANA server and its ODBC setup are brought up once by a static initializer, the constructor
 * rebuilds the test schemas before every test, and Run drives one frmMain per call on its own STA
 * thread. Steps reach the form's private controls and fields through reflection (Field, Choose),
 * so renaming a field in frmMain breaks these tests at run time, not at compile time. Results
 * cross back to the test thread only through Session, which is read after the UI thread has been
 * joined.
 */
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using SPEditor;
using Xunit;

namespace SPEditor.Tests
{
    // SPEditor's ODBC branch (ConnectInfo[2] not "1") on the HANA stand-in (stubs/hana): each test
    // builds frmMain as Program.Main does and runs it with Application.Run, while a timer plays
    // the user's steps and answers the message boxes, recording their text. The tests start the
    // stand-in themselves (stubs/hana/start.sh does nothing when it is up) and need an X display
    // (xvfb-run -a make test).
    public class SPEditorTests
    {
        const string Schema = "SPEDTEST";
        const string Conn = "DRIVER={HDBODBC};SERVERNODE=127.0.0.1:30015;UID=SYSTEM;PWD=hana";
        /// <summary>
        /// Runs once per test run; if start.sh fails, the exception makes every later use of the
        /// class fail with a type initialization error.
        /// </summary>
        static readonly object Started = StartStandIn();

        static object StartStandIn()
        {
            string dir = AppContext.BaseDirectory;
            // BaseDirectory ends with a separator, and GetDirectoryName("a/b/") gives "a/b", so
            // the slash is trimmed first to make each pass actually climb one level.
            while (!File.Exists(Path.Combine(dir, "stubs/hana/start.sh")))
                dir = Path.GetDirectoryName(dir.TrimEnd('/'));
            string hana = Path.Combine(dir, "stubs/hana");
            // A value already set by the caller wins; otherwise the driver manager looks in
            // stubs/hana for the HDBODBC driver definition, and the bash child inherits the same
            // setting.
            if (string.IsNullOrEmpty(Environment.GetEnvironmentVariable("ODBCSYSINI")))
                Environment.SetEnvironmentVariable("ODBCSYSINI", hana);
            var psi = new ProcessStartInfo("bash", "\"" + hana + "/start.sh\"")
            { UseShellExecute = false, RedirectStandardOutput = true };
            using (var p = Process.Start(psi))
            {
                // Draining stdout before WaitForExit keeps the script from blocking on a full
                // pipe.
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new Exception("stubs/hana/start.sh failed: " + output);
            }
            // Any non-null value will do; the constructor only checks that the initializer has
            // run.
            return hana;
        }

        public SPEditorTests()
        {
            // Touching Started forces the static initializer to run before the schemas are built.
            Assert.NotNull(Started);
            Assert.False(string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")), "needs an X display: xvfb-run -a");
            // A fresh schema with two procedures, and one in another schema that must not be listed.
            Sql("DROP SCHEMA IF EXISTS \"" + Schema + "\"", "DROP SCHEMA IF EXISTS \"SPEDOTHER\"",
                "CREATE SCHEMA \"" + Schema + "\"", "CREATE SCHEMA \"SPEDOTHER\"",
                "CREATE PROCEDURE \"" + Schema + "\".\"P_ONE\"(IN n INT) BEGIN SELECT n + 1 AS R; END",
                "CREATE PROCEDURE \"" + Schema + "\".\"P_TWO\"(IN n INT)\nBEGIN\n  SELECT n * 2 AS R;\nEND",
                "CREATE PROCEDURE \"SPEDOTHER\".\"P_OTHER\"() BEGIN SELECT 1; END");
        }

        /// <summary>
        /// Statements run in order on one connection; the first failure throws and skips the rest.
        /// </summary>
        static void Sql(params string[] statements)
        {
            using (var con = new OdbcConnection(Conn))
            {
                con.Open();
                foreach (string s in statements)
                    new OdbcCommand(s, con).ExecuteNonQuery();
            }
        }

        /// <summary>
        /// ExecuteScalar takes the first column of the first row, so with the body n * 2,
        /// CallP2(21) returns 42, and after the edit to n * 3 it returns 63.
        /// </summary>
        static object CallP2(int n)
        {
            using (var con = new OdbcConnection(Conn))
            {
                con.Open();
                var cmd = new OdbcCommand("CALL \"" + Schema + "\".\"P_TWO\"(?)", con);
                cmd.Parameters.AddWithValue("n", n);
                return Convert.ToInt32(cmd.ExecuteScalar());
            }
        }

        /// <summary>
        /// A wrong name makes GetField return null, so a typo shows up as a NullReferenceException
        /// inside the step.
        /// </summary>
        static T Field<T>(frmMain form, string name) =>
            (T)typeof(frmMain).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);

        /// <summary>
        /// Written on the UI thread and read on the test thread only after Join, so no locking is
        /// needed.
        /// </summary>
        sealed class Session
        {
            public readonly List<string> Messages = new List<string>();
            public bool ClosedByItself;
            public Exception Error;
        }

        // Runs the form as Main does; each step runs on the UI thread in its own timer tick.
        static Session Run(string conn, params Action<frmMain>[] steps)
        {
            var session = new Session();
            // A separate thread gives the form its own message loop and leaves the test thread
            // free to wait with a timeout.
            var thread = new Thread(() =>
            {
                // "0" selects the ODBC branch, and Schema becomes the name that branch filters
                // procedures by.
                var form = new frmMain(new[] { Schema, conn, "0" });
                var queue = new Queue<Action<frmMain>>(steps);
                bool closing = false;
                // The harness sets closing just before its own Close, so ClosedByItself is true
                // only when the form closed itself, through btnClose or a failed connection in
                // Form_Load.
                form.FormClosed += (s, e) => session.ClosedByItself = !closing;
                // MessageBox.Show blocks in a modal loop, but WinForms timers still tick inside
                // it, so this timer can read and dismiss the box. The code relies on the message
                // box being an open form of type MessageBoxForm with a private msgbox_text field.
                var boxes = new System.Windows.Forms.Timer { Interval = 50 };
                boxes.Tick += (s, e) =>
                {
                    foreach (Form f in Application.OpenForms)
                        if (f.GetType().Name == "MessageBoxForm")
                        {
                            session.Messages.Add((string)f.GetType().GetField("msgbox_text",
                                BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f));
                            f.Close();
                            // Only one box is handled per tick, so the loop does not keep going
                            // over OpenForms after Close has changed it.
                            return;
                        }
                };
                var stepper = new System.Windows.Forms.Timer { Interval = 150 };
                stepper.Tick += (s, e) =>
                {
                    // Stopping first means a step that blocks inside a message box cannot be
                    // re-entered by the next tick; the timer restarts only after the step returns.
                    stepper.Stop();
                    if (form.IsDisposed) return;
                    if (queue.Count == 0) { closing = true; form.Close(); return; }
                    // A failing step must not escape into Application.Run; it is stored and
                    // rethrown on the test thread.
                    try { queue.Dequeue()(form); }
                    catch (Exception ex) { session.Error = ex; closing = true; form.Close(); return; }
                    stepper.Start();
                };
                boxes.Start();
                stepper.Start();
                Application.Run(form);
                boxes.Dispose();
                stepper.Dispose();
            });
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            // After 60 seconds the test fails instead of hanging, though the UI thread keeps
            // running.
            Assert.True(thread.Join(60000), "the form did not close");
            if (session.Error != null) throw new Exception("step failed", session.Error);
            return session;
        }

        static void Choose(frmMain form, string name)
        {
            var cmb = Field<ComboBox>(form, "cmbSP");
            // Setting SelectedIndex raises SelectedIndexChanged, which loads the definition just
            // as a user's choice would.
            cmb.SelectedIndex = cmb.Items.IndexOf(name);
        }

        [Fact]
        public void ListsTheSchemasProcedures()
        {
            var items = new List<string>();
            var s = Run(Conn, f =>
            {
                foreach (object o in Field<ComboBox>(f, "cmbSP").Items) items.Add((string)o);
            });
            Assert.Empty(s.Messages);
            // The list is compared in order, and P_OTHER from the other schema must be absent.
            Assert.Equal(new[] { "P_ONE", "P_TWO" }, items);
        }

        [Fact]
        public void ChoosingAProcedureShowsItsWholeDefinition()
        {
            string text = null;
            var s = Run(Conn, f => Choose(f, "P_TWO"), f => text = Field<TextBox>(f, "txtSP").Text);
            Assert.Empty(s.Messages);
            // Line endings are normalized so the check holds whether the text box keeps \n or
            // turns it into \r\n.
            Assert.Equal("CREATE PROCEDURE \"SPEDTEST\".\"P_TWO\"(IN n INT)\nBEGIN\n  SELECT n * 2 AS R;\nEND",
                text.Replace("\r\n", "\n"));
        }

        [Fact]
        public void UpdateSendsTheEditedTextAndReportsSuccess()
        {
            // Confirms the original body before the edit, so the later 63 proves that Update
            // reached the server.
            Assert.Equal(42, CallP2(21));
            var s = Run(Conn, f => Choose(f, "P_TWO"),
                f => { var t = Field<TextBox>(f, "txtSP"); t.Text = t.Text.Replace("n * 2", "n * 3"); },
                f => Field<Button>(f, "btnUpdate").PerformClick());
            Assert.Equal(new[] { "The StoredProcedure successfully updated" }, s.Messages);
            Assert.Equal(63, CallP2(21));
            // The list and the shown text follow the change.
            string text = null;
            // A fresh form reloads the definition from the server rather than from the edited text
            // box.
            Run(Conn, f => Choose(f, "P_TWO"), f => text = Field<TextBox>(f, "txtSP").Text);
            Assert.Contains("SELECT n * 3 AS R;", text);
        }

        [Fact]
        public void UpdateReportsTheServersError()
        {
            var s = Run(Conn, f => Choose(f, "P_ONE"),
                f => Field<TextBox>(f, "txtSP").Text = "CREATE PROCEDURE \"SPEDTEST\".\"P_ONE\"( BEGIN",
                f => Field<Button>(f, "btnUpdate").PerformClick());
            Assert.Single(s.Messages);
            Assert.StartsWith("Failed to Update StoredProcedure with error ", s.Messages[0]);

            // The database stops answering after the list was loaded: the failure is reported too.
            s = Run(Conn, f => typeof(frmMain).GetField("m_sConnString", BindingFlags.NonPublic | BindingFlags.Instance)
                    .SetValue(f, Conn.Replace("PWD=hana", "PWD=wrong")),
                f => Field<Button>(f, "btnUpdate").PerformClick());
            Assert.Single(s.Messages);
            Assert.StartsWith("Failed to Update StoredProcedure with error ", s.Messages[0]);
        }

        [Fact]
        public void CloseClosesTheForm()
        {
            var s = Run(Conn, f => Field<Button>(f, "btnClose").PerformClick());
            Assert.True(s.ClosedByItself);
            Assert.Empty(s.Messages);
        }

        [Fact]
        public void AConnectionThatFailsIsReportedAndTheFormCloses()
        {
            // With no steps, the failed Open in Form_Load reaches the outer catch, which shows the
            // connect message and closes the form itself.
            var s = Run(Conn.Replace("PWD=hana", "PWD=wrong"));
            Assert.True(s.ClosedByItself);
            Assert.Single(s.Messages);
            Assert.StartsWith("Failed to Connect to DB with error : ", s.Messages[0]);
            Assert.Contains("Access denied", s.Messages[0]);
        }
    }
}
