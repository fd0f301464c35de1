/*
 * Runs one collection's indexing page. Page_Load resolves the application folder, the global
 * settings file and the collection's config, rejects unknown ids, and loads the index account
 * through doGet before acting on indexaction. indexnow and clearnow start tabuladx.exe with
 * /op=index or /op=clear. With no index account it is started directly as a child process;
 * otherwise it runs as a scheduled task TabulaDX_<id>_NOW under that account. save writes the
 * posted schedule into the collection config and rebuilds the TabulaDX_<id>_SCHEDULE task with one
 * trigger. getSchedule always runs last and reloads the saved schedule into the public fields.
 */
using System;
using System.Xml;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using TaskScheduler;
using System.Diagnostics;

using tabuladx;

public partial class indexcollection : System.Web.UI.Page
{

    /// <summary>
    /// Full path of bin\tabuladx.exe under the application folder, set in Page_Load and used as the
    /// program for every task and direct launch.
    /// </summary>
    public string tabuladxEXE = "";
    public string collectionid;
    /// <summary>
    /// Path of the global settings file that holds the index account, read by doGet.
    /// </summary>
    public string configDef = "";
    public string indexAction;
    /// <summary>
    /// Index account read from settings. An empty username makes runNow and clearNow launch the
    /// indexer directly instead of through a credentialed task, and leaves the schedule task
    /// without account information.
    /// </summary>
    public String indexUsername = "";
    public String indexUserPassword = "";
    public String appDir;

    public string collectionDef;


    // get schedule details
    public String schedulehour;
    /// <summary>
    /// These and schedulehour are filled by getSchedule at the end of every request, so they
    /// reflect the config after any save made in the same request.
    /// </summary>
    public String scheduleminute;
    public String scheduleampm;
    public String scheduledate;
    public String scheduletype;



    protected void Page_Load(object sender, EventArgs e)
    {
        bool loggedIn = (Session["AUTHENTICATED"] == "Y");
        if (loggedIn == false)
        {
            Response.Write("<SCRIPT>parent.location='main.aspx?mode=logon'</SCRIPT>");
            Response.End();
        }

        String appDir = HttpContext.Current.Server.MapPath("collections.aspx");
        // Cutting at the separator before collections.aspx leaves no trailing separator, e.g.
        // C:\site\collections.aspx gives C:\site, so every later concatenation supplies its own
        // backslash.
        appDir = appDir.Substring(0, appDir.IndexOf(System.IO.Path.DirectorySeparatorChar + "collections.aspx"));
        configDef = appDir + @"\config\tabuladx_config.xml";
        // Request[] searches the query string, form fields, cookies and server variables, so
        // collectionid and indexaction may arrive by GET or POST.
        collectionid = Request["collectionid"];
        indexAction = Request["indexaction"];

        tabuladxEXE = System.IO.Path.Combine(appDir, "bin", "tabuladx.exe");
        collectionDef = appDir + @"\collections\" + collectionid + @"\config_" + collectionid + ".xml";
        // When editcollection.isCollectionFolder rejects the collections root and candidate folder
        // pair, the user is alerted and sent back to the list, and Response.End prevents any
        // config read or task work.
        if (!editcollection.isCollectionFolder(appDir + @"\collections", appDir + @"\collections\" + collectionid))
        {
            Response.Write("<script>alert(\"Collection Not Found\"); parent.location=\"main.aspx?mode=collections\";</script>");
            Response.End();
        }

        // start rendering page

        Response.Write(@"<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd""><html xmlns=""http://www.w3.org/1999/xhtml"" >");
        Response.Write(@"<head runat=""server"">");
        Response.Write(@"<title>Collections</title>");
        Response.Write(@"<link rel=""stylesheet"" type=""text/css"" href=""style.css"" title=""1024px style"" media=""screen,projection"" />");
        Response.Write(@"</head>");

        // doGet must come before the action branch because runNow, clearNow and saveSchedule all
        // choose their path from indexUsername.
        doGet();

        // This warning is written before saveSchedule runs, so it appears even if the save later
        // stops on a bad date.
        if ((indexUsername == "") && (indexAction == "save"))
        {
            Response.Write("<SCRIPT>alert(\"Warning - the index username and password under Settings are blank, so no user ID has been assigned to this batch job.  \\n\\nPlease enter an appropriate Username and Password in Settings and then resave the schedule.\");</script>");
        }


        if (indexAction == "indexnow")
        {


            runNow();

        }
        else if (indexAction == "clearnow")
        {
            clearNow();
        }
        else if (indexAction == "save")
        {

            saveSchedule();

        }

        // Runs after any save, so the fields hold the values just written to the file.
        getSchedule();
    }

    private void doGet()
    {


        XmlDocument doc = new XmlDocument();
        doc.Load(configDef);

        XmlNode node;

        // Both elements must exist in the settings file; SelectSingleNode returns null when they
        // don't, and InnerText would then throw.
        node = doc.SelectSingleNode("/tabuladx/indexusername");

        indexUsername = node.InnerText;
        node = doc.SelectSingleNode("/tabuladx/indexuserpassword");

        // An empty stored password stays empty because Crypto.DecryptData rejects zero-length
        // input; any other value is base64-decoded and decrypted there.
        if (node.InnerText == "")
            indexUserPassword = "";
        else
            indexUserPassword = Crypto.DecryptData(node.InnerText, "INDEX_PASSWORD_KEY_PLACEHOLDER");

    }

    private void doListTasks()
    {
        // Writes each registered task's ToString after a line break, closing every task and
        // disposing the scheduler at the end.
        ScheduledTasks st = new TaskScheduler.ScheduledTasks();

        string[] names = st.GetTaskNames();

        foreach (string name in names)
        {
            Task t = st.OpenTask(name);
            Response.Write("<BR>" + t.ToString());
            t.Close();
            // NOTE: Because this method opens all tasks and Task requires a Close this method can cause performance degradation if there are many tasks
        }
        st.Dispose();
    }


    private void getSchedule()
    {
        XmlDocument doc = new XmlDocument();
        doc.Load(collectionDef);

        XmlNode node;


        // All five elements under /collection/schedule must exist in the config, since InnerText
        // is read without a null check.
        node = doc.SelectSingleNode("/collection/schedule/scheduletype");
        scheduletype = node.InnerText;

        node = doc.SelectSingleNode("/collection/schedule/scheduledate");
        scheduledate = node.InnerText;

        node = doc.SelectSingleNode("/collection/schedule/schedulehour");
        schedulehour = node.InnerText;

        node = doc.SelectSingleNode("/collection/schedule/scheduleminute");
        scheduleminute = node.InnerText;

        node = doc.SelectSingleNode("/collection/schedule/scheduleampm");
        scheduleampm = node.InnerText;

    }

    private void saveSchedule()
    {
        // The posted values are written to the config as they are before any parsing, so the file
        // is already updated even when a later date check stops task creation.
        String hour = Request["hour"];
        String minute = Request["minute"];
        String ampm = Request["ampm"];
        String scheduledate = Request["scheduledate"];
        String scheduletype = Request["scheduletype"];


        XmlDocument doc = new XmlDocument();
        doc.Load(collectionDef);

        XmlNode node;

        node = doc.SelectSingleNode("/collection/schedule/scheduletype");
        node.InnerText = scheduletype;

        node = doc.SelectSingleNode("/collection/schedule/scheduledate");
        node.InnerText = scheduledate;


        node = doc.SelectSingleNode("/collection/schedule/schedulehour");
        node.InnerText = hour;

        node = doc.SelectSingleNode("/collection/schedule/scheduleminute");
        node.InnerText = minute;

        node = doc.SelectSingleNode("/collection/schedule/scheduleampm");
        node.InnerText = ampm;


        doc.Save(collectionDef);


        ScheduledTasks st = new TaskScheduler.ScheduledTasks();

        Task t;

        try
        {
            // Deleting and then recreating under the same name makes a save replace the
            // collection's earlier schedule task instead of adding another; an ArgumentException
            // from either call writes a message and ends the save.
            st.DeleteTask("TabulaDX_" + collectionid + "_SCHEDULE");
            t = st.CreateTask("TabulaDX_" + collectionid + "_SCHEDULE");
        }
        catch (ArgumentException)
        {
            Response.Write("Task name already exists");
            return;
        }

        

        // SET SECURITY


        t.ApplicationName = tabuladxEXE;
        // Same command line as the immediate index run, so scheduled and manual runs do the same
        // work.
        t.Parameters = "/id=" + collectionid + " /op=index";
        t.Comment = "Tabula DX indexing for Collection " + collectionid;


        // PARSE DATE AND TIME

        String indexDateStr = scheduledate + " " + hour + ":" + minute + ":00 " + ampm;

        // Account information is set only when a username is configured.
        if (indexUsername != "")
            t.SetAccountInformation(indexUsername, indexUserPassword);


        DateTime indexDate;
        try
        {
            // The combined string looks like "<date> 2:30:00 PM" for hour 2, minute 30, ampm PM,
            // and is parsed with the server culture; on failure the scheduler is disposed and
            // nothing more is saved.
            indexDate = DateTime.Parse(indexDateStr);
        }
        catch (Exception)
        {
            Response.Write("<SCRIPT>alert(\"Invalid Date.  Cannot save schedule.\");</script>");
            st.Dispose();
            return;
        }

        // Hour and minute are parsed again as numbers because the daily, weekly, monthly and
        // interval triggers take an hour and minute rather than a DateTime.
        Int16 ihour = Convert.ToInt16(hour);
        Int16 iminute = Convert.ToInt16(minute);

        // These defaults are kept for the daily, minute and hour types, whose triggers never read
        // the date or weekday.
        DateTime thedate = DateTime.Now;
        DaysOfTheWeek daysOfTheWeek = DaysOfTheWeek.Sunday;

        if ((scheduletype == "once") || (scheduletype == "weekly") || (scheduletype == "monthly"))
        {

            try
            {
                thedate = DateTime.Parse(scheduledate);

            }
            catch (Exception)
            {
                Response.Write("<SCRIPT>alert(\"Invalid Date.  Cannot save schedule.\");</script>");
                st.Dispose();
                return;
            }

            // Translates System.DayOfWeek into the task library's DaysOfTheWeek value, so a weekly
            // schedule repeats on the weekday of the chosen date.
            if (thedate.DayOfWeek == DayOfWeek.Sunday)
                daysOfTheWeek = DaysOfTheWeek.Sunday;
            if (thedate.DayOfWeek == DayOfWeek.Monday)
                daysOfTheWeek = DaysOfTheWeek.Monday;
            if (thedate.DayOfWeek == DayOfWeek.Tuesday)
                daysOfTheWeek = DaysOfTheWeek.Tuesday;
            if (thedate.DayOfWeek == DayOfWeek.Wednesday)
                daysOfTheWeek = DaysOfTheWeek.Wednesday;
            if (thedate.DayOfWeek == DayOfWeek.Thursday)
                daysOfTheWeek = DaysOfTheWeek.Thursday;
            if (thedate.DayOfWeek == DayOfWeek.Friday)
                daysOfTheWeek = DaysOfTheWeek.Friday;
            if (thedate.DayOfWeek == DayOfWeek.Saturday)
                daysOfTheWeek = DaysOfTheWeek.Saturday;
        }

        // Converts to a 24-hour clock: 3 PM gives 15, 12 PM stays 12, 12 AM becomes 0, and other
        // AM hours are unchanged.
        if (ampm == "PM" && ihour < 12)
            ihour += 12;
        else if (ampm == "AM" && ihour == 12)
            ihour = 0;


        // For none, the task just created is deleted again, so saving none leaves the collection
        // with no schedule task.
        if (scheduletype == "none")
        {
            // clear all schedule
            t.Triggers.Dispose();
            st.DeleteTask("TabulaDX_" + collectionid + "_SCHEDULE");
            st.Dispose();
            Response.Write("<script>alert('Schedule Updated');</script>");
        }
        else
        {
            // update schedule

            if (scheduletype == "once")
            {
                // A one-off run uses the full parsed date and time, not ihour and iminute.
                t.Triggers.Add(new RunOnceTrigger(indexDate));
            }
            else if (scheduletype == "daily")
            {
                t.Triggers.Add(new DailyTrigger(ihour, iminute));
            }
            else if (scheduletype == "weekly")
            {
                t.Triggers.Add(new WeeklyTrigger(ihour, iminute, daysOfTheWeek));
            }
            else if (scheduletype == "monthly")
            {
                // The monthly trigger repeats on the day number of the chosen date, e.g. a date on
                // the 15th runs on the 15th of each month.
                int[] monthArray = new int[1];
                monthArray[0] = thedate.Day;

                t.Triggers.Add(new MonthlyTrigger(ihour, iminute, monthArray));
            }
            else if (scheduletype == "minute")
            {

                // Every-minute schedule: a daily trigger starting at the chosen time that repeats
                // each minute for 1440 minutes (24 hours), so it covers the whole day.
                DailyTrigger trigger = new DailyTrigger(ihour, iminute);
                trigger.DurationMinutes = 1440;
                trigger.IntervalMinutes = 1;
                t.Triggers.Add(trigger);
            }
            else if (scheduletype == "hour")
            {

                // Hourly schedule: the same all-day window with a 60-minute interval, giving 24
                // runs a day from the start time.
                DailyTrigger trigger = new DailyTrigger(ihour, iminute);
                trigger.DurationMinutes = 1440;
                trigger.IntervalMinutes = 60;

                t.Triggers.Add(trigger);
            }

            // A scheduletype matching no branch adds no trigger, but the task is still saved.
            t.Save();
            Response.Write("<script>alert('Schedule Updated');</script>");
            t.Close();
            st.Dispose();

        }
    }


    /// <summary>
    /// Starts the indexer directly with the given arguments and returns at once without waiting for
    /// it or keeping the Process object.
    /// </summary>
    private void runNowInstant(String tabParams)
    {
        System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo();

        info.FileName = tabuladxEXE;
        info.Arguments = tabParams;
        info.WindowStyle = ProcessWindowStyle.Normal;
        System.Diagnostics.Process process = new System.Diagnostics.Process();
        process.StartInfo = info;
        process.Start();
    }
    private void runNow()
    {
        // Without an index account the indexer is started as a child process; with one, a one-off
        // task runs it under that account.
        if (indexUsername == "")
        {
            runNowInstant("/id=" + collectionid + " /op=index");
            Response.Write("<script>alert('Index Collection Initiated\\n\\n- Check Collections page for Status and Log file.  \\n\\n- You can search whilst indexing is progressing although individual files will only be found once indexed.');</script>");
        }
        else
        {
            ScheduledTasks st = new TaskScheduler.ScheduledTasks();

            Task t;

            try
            {
                // clearNow uses this same TabulaDX_<id>_NOW name, so an index or clear request
                // replaces the other's earlier task for the same collection.
                st.DeleteTask("TabulaDX_" + collectionid + "_NOW");
                t = st.CreateTask("TabulaDX_" + collectionid + "_NOW");
            }
            catch (ArgumentException)
            {
                Response.Write("Task name already exists");
                return;
            }


            t.ApplicationName = tabuladxEXE;
            t.Parameters = "/id=" + collectionid + " /op=index";
            t.Comment = "Tabula DX indexing for Collection " + collectionid;
            if (indexUsername != "")
                t.SetAccountInformation(indexUsername, indexUserPassword);


            // The run-once time is one minute before now, so it has already passed when saved, and
            // the actual start comes from the explicit t.Run call.
            t.Triggers.Add(new RunOnceTrigger(DateTime.Now + TimeSpan.FromMinutes(-1)));
            t.Save();

            t.Run();


            t.Close();
            st.Dispose();

            Response.Write("<script>alert('Index Collection Initiated\\n\\n- Check Collections page for Status and Log file.  \\n\\n- You can search whilst indexing is progressing although individual files will only be found once indexed.');</script>");

        }
    }

    private void clearNow()
    {
        // Same two paths as runNow, but with /op=clear.
        if (indexUsername == "")
        {
            runNowInstant("/id=" + collectionid + " /op=clear");
            Response.Write("<script>alert('Clear Collection Initiated');</script>");
        }
        else
        {

            ScheduledTasks st = new TaskScheduler.ScheduledTasks();

            Task t;

            try
            {
                st.DeleteTask("TabulaDX_" + collectionid + "_NOW");
                t = st.CreateTask("TabulaDX_" + collectionid + "_NOW");
            }
            catch (ArgumentException)
            {
                Response.Write("Task name already exists");
                return;
            }


            t.ApplicationName = tabuladxEXE;
            t.Parameters = "/id=" + collectionid + " /op=clear";
            t.Comment = "Tabula DX Clearing Collection " + collectionid;
            if (indexUsername != "")
                t.SetAccountInformation(indexUsername, indexUserPassword);


            t.Triggers.Add(new RunOnceTrigger(DateTime.Now + TimeSpan.FromMinutes(-1)));
            t.Save();
            t.Run();

            t.Close();
            st.Dispose();

            Response.Write("<script>alert('Clear Collection Initiated - Check Collections page for Status and Log file');</script>");
        }

    }

    /// <summary>
    /// Creates a TabulaDX_&lt;id&gt;_NOW2 task that indexes the collection once, two minutes from
    /// now, under account information given directly in the call; it is saved but not started here.
    /// </summary>
    private void addIndexTask()
    {
        ScheduledTasks st = new TaskScheduler.ScheduledTasks();

        Task t;

        try
        {

            st.DeleteTask("TabulaDX_" + collectionid + "_NOW2");
            t = st.CreateTask("TabulaDX_" + collectionid + "_NOW2");
        }
        catch (ArgumentException)
        {
            Response.Write("Task name already exists");
            return;
        }


        t.ApplicationName = tabuladxEXE;
        t.Parameters = "/id=" + collectionid + " /op=index";
        t.Comment = "Tabula DX indexing for Collection " + collectionid;
        t.SetAccountInformation("<task-username>", "<task-password>");


        t.Triggers.Add(new RunOnceTrigger(DateTime.Now + TimeSpan.FromMinutes(2)));
        t.Save();
        t.Close();
        st.Dispose();
    }


}
