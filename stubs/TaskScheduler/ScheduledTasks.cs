// Stand-in for the Windows task scheduler (TaskScheduler COM wrapper): each task is a text file NAME.job in the folder
// named by the appSetting "taskFolder" (relative to the application's folder, default "tasks"). Triggers are recorded, not timed;
// Run starts the application at once, its Windows path separators turned into this platform's.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;

namespace TaskScheduler
{
    /// <summary>
    /// Tasks persist as key=value lines that OpenTask reads back, where a Trigger line keeps only
    /// its saved text, so a reopened task's triggers are plain Trigger objects rather than the
    /// subclasses that wrote them.
    /// </summary>
    public enum DaysOfTheWeek : short { Sunday = 1, Monday = 2, Tuesday = 4, Wednesday = 8, Thursday = 16, Friday = 32, Saturday = 64 }

    public class ScheduledTasks : IDisposable
    {
        string folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings["taskFolder"] ?? "tasks");

        string FileOf(string name) { return Path.Combine(folder, name + ".job"); }

        public string[] GetTaskNames()
        {
            Directory.CreateDirectory(folder);
            return Array.ConvertAll(Directory.GetFiles(folder, "*.job"), Path.GetFileNameWithoutExtension);
        }

        public Task CreateTask(string name)
        {
            if (File.Exists(FileOf(name))) throw new ArgumentException("The task " + name + " exists");
            return new Task(FileOf(name));
        }

        public Task OpenTask(string name)
        {
            if (!File.Exists(FileOf(name))) return null;
            Task t = new Task(FileOf(name));
            foreach (string line in File.ReadAllLines(FileOf(name)))
            {
                string[] kv = line.Split(new[] { '=' }, 2);
                if (kv[0] == "ApplicationName") t.ApplicationName = kv[1];
                else if (kv[0] == "Parameters") t.Parameters = kv[1];
                else if (kv[0] == "Comment") t.Comment = kv[1];
                else if (kv[0] == "Account") t.SetAccountInformation(kv[1], null);
                else if (kv[0] == "Trigger") t.Triggers.Add(new Trigger { text = kv[1] });
            }
            return t;
        }

        public bool DeleteTask(string name)
        {
            if (!File.Exists(FileOf(name))) return false;
            File.Delete(FileOf(name));
            return true;
        }

        public void Dispose() { }
    }

    public class Task
    {
        string file, account = "";
        public string ApplicationName = "", Parameters = "", Comment = "";
        public TaskTriggers Triggers = new TaskTriggers();

        internal Task(string file) { this.file = file; }

        /// <summary>
        /// The password is ignored here, so the account is only recorded; the real wrapper hands
        /// both account and password to the Windows scheduler, which runs the task under that
        /// account.
        /// </summary>
        public void SetAccountInformation(string accountName, string password)
        {
            account = accountName;
        }

        public void Save()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            List<string> lines = new List<string> { "ApplicationName=" + ApplicationName, "Parameters=" + Parameters, "Comment=" + Comment, "Account=" + account };
            foreach (Trigger tr in Triggers) lines.Add("Trigger=" + tr);
            File.WriteAllLines(file, lines);
        }

        public void Run()
        {
            Process.Start(new ProcessStartInfo(ApplicationName.Replace('\\', Path.DirectorySeparatorChar), Parameters) { UseShellExecute = false });
        }

        public void Close() { }

        public override string ToString() { return Path.GetFileNameWithoutExtension(file) + ": " + ApplicationName + " " + Parameters; }
    }

    public class TaskTriggers : List<Trigger>, IDisposable
    {
        public void Dispose() { Clear(); }
    }

    public class Trigger
    {
        internal string text;
        internal static string At(short hour, short minutes) { return hour.ToString("00") + ":" + minutes.ToString("00"); }
        public override string ToString() { return text; }
    }

    public class RunOnceTrigger : Trigger
    {
        public RunOnceTrigger(DateTime start) { text = "Once " + start.ToString("yyyy-MM-dd HH:mm"); }
    }

    public class DailyTrigger : Trigger
    {
        public int DurationMinutes, IntervalMinutes;
        public DailyTrigger(short hour, short minutes) { text = "Daily " + At(hour, minutes); }
        public override string ToString() { return IntervalMinutes == 0 ? text : text + " every " + IntervalMinutes + " min for " + DurationMinutes + " min"; }
    }

    public class WeeklyTrigger : Trigger
    {
        public WeeklyTrigger(short hour, short minutes, DaysOfTheWeek daysOfTheWeek) { text = "Weekly " + At(hour, minutes) + " " + daysOfTheWeek; }
    }

    public class MonthlyTrigger : Trigger
    {
        public MonthlyTrigger(short hour, short minutes, int[] days) { text = "Monthly " + At(hour, minutes) + " day " + string.Join(",", days); }
    }
}
