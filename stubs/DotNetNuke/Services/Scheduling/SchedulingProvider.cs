// Stand-in for the platform's scheduler: runs enabled schedule items on a timer inside the web application
// and one item at once on request; each run is recorded in ScheduleHistory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Threading;
using DotNetNuke.Data;

namespace DotNetNuke.Services.Scheduling
{
    public partial class SchedulingProvider
    {
        private static readonly SchedulingProvider instance = new SchedulingProvider();
        private readonly HashSet<int> _running = new HashSet<int>();
        private readonly Dictionary<int, DateTime> _nextStart = new Dictionary<int, DateTime>();
        private Timer _timer;

        /// <summary>
        /// Instance gives this one built-in scheduler in this stub, unlike the platform, where it
        /// gives the scheduling provider configured in web.config.
        /// </summary>
        public static SchedulingProvider Instance()
        {
            return instance;
        }

        /// <summary>
        /// Starts the timer that runs each enabled item once its time lapse has passed since the
        /// scheduler started or since its last run.
        /// </summary>
        public void Start()
        {
            lock (this)
            {
                if (_timer == null)
                {
                    _timer = new Timer(state => RunDueItems(), null, TimeSpan.FromSeconds(30), TimeSpan.FromSeconds(30));
                }
            }
        }

        public ArrayList GetSchedule()
        {
            var items = new ArrayList();
            using (IDataReader dr = DataProvider.Instance().Query("SELECT * FROM Schedule ORDER BY ScheduleID"))
            {
                while (dr.Read())
                {
                    items.Add(ScheduleItem.Fill(dr, new ScheduleItem()));
                }
            }
            return items;
        }

        public ScheduleItem GetSchedule(int scheduleId)
        {
            foreach (ScheduleItem item in GetSchedule())
            {
                if (item.ScheduleID == scheduleId)
                {
                    return item;
                }
            }
            return null;
        }

        public ScheduleItem GetSchedule(string typeFullName, string server)
        {
            using (IDataReader dr = DataProvider.Instance().Query("SELECT * FROM Schedule WHERE TypeFullName = @p0 AND (Servers IS NULL OR Servers = '' OR @p1 = '' OR Servers LIKE CONCAT('%', @p1, '%'))", typeFullName, server ?? string.Empty))
            {
                return dr.Read() ? ScheduleItem.Fill(dr, new ScheduleItem()) : null;
            }
        }

        public void AddScheduleItemSetting(int scheduleId, string name, string value)
        {
            DataProvider.Instance().Execute("INSERT INTO ScheduleItemSettings (ScheduleID, SettingName, SettingValue) VALUES (@p0, @p1, @p2) ON DUPLICATE KEY UPDATE SettingValue = @p2", scheduleId, name, value);
        }

        /// <summary>
        /// The last runs of an item, newest first.
        /// </summary>
        public DataTable GetScheduleHistory(int scheduleId)
        {
            var history = new DataTable();
            using (IDataReader dr = DataProvider.Instance().Query("SELECT ScheduleHistoryID, StartDate, EndDate, Succeeded, LogNotes FROM ScheduleHistory WHERE ScheduleID = @p0 ORDER BY ScheduleHistoryID DESC LIMIT 10", scheduleId))
            {
                history.Load(dr);
            }
            return history;
        }

        /// <summary>
        /// Runs the item now on a thread of its own, unless it is running already.
        /// </summary>
        public void RunScheduleItemNow(ScheduleItem item)
        {
            lock (_running)
            {
                if (!_running.Add(item.ScheduleID))
                {
                    return;
                }
            }
            new Thread(() => Run(item)) { IsBackground = true }.Start();
        }

        // A run that fails (e.g. the database does not answer) is logged, and the timer tries again at its next tick.
        private void RunDueItems()
        {
            ArrayList schedule;
            try
            {
                schedule = GetSchedule();
            }
            catch (Exception exc)
            {
                Exceptions.Exceptions.LogException(exc);
                return;
            }
            foreach (ScheduleItem item in schedule)
            {
                DateTime next;
                // Enabled items run here on whichever server hosts the timer, whatever their
                // Servers column holds; the platform's scheduler runs an item only on the servers
                // listed there.
                if (!item.Enabled)
                {
                    continue;
                }
                lock (_running)
                {
                    if (!_nextStart.TryGetValue(item.ScheduleID, out next))
                    {
                        _nextStart[item.ScheduleID] = next = After(DateTime.Now, item);
                    }
                }
                if (next <= DateTime.Now)
                {
                    RunScheduleItemNow(item);
                }
            }
        }

        private static DateTime After(DateTime start, ScheduleItem item)
        {
            switch (item.TimeLapseMeasurement)
            {
                case "m":
                    return start.AddMinutes(item.TimeLapse);
                case "h":
                    return start.AddHours(item.TimeLapse);
                case "d":
                    return start.AddDays(item.TimeLapse);
                default:
                    return start.AddSeconds(item.TimeLapse);
            }
        }

        private void Run(ScheduleItem item)
        {
            var history = new ScheduleHistoryItem(item) { StartDate = DateTime.Now };
            try
            {
                history.ScheduleHistoryID = DataProvider.Instance().Execute("INSERT INTO ScheduleHistory (ScheduleID, StartDate, Server) VALUES (@p0, @p1, @p2)", item.ScheduleID, history.StartDate, Environment.MachineName);
                var client = (SchedulerClient)Activator.CreateInstance(Type.GetType(item.TypeFullName, true), history);
                client.DoWork();
            }
            catch (Exception exc)
            {
                history.Succeeded = false;
                history.AddLogNote(exc.ToString());
            }
            finally
            {
                history.EndDate = DateTime.Now;
                try
                {
                    DataProvider.Instance().Execute("UPDATE ScheduleHistory SET EndDate = @p0, Succeeded = @p1, LogNotes = @p2 WHERE ScheduleHistoryID = @p3", history.EndDate, history.Succeeded, history.LogNotes, history.ScheduleHistoryID);
                }
                catch (Exception exc)
                {
                    Exceptions.Exceptions.LogException(exc);
                }
                lock (_running)
                {
                    _nextStart[item.ScheduleID] = After(history.EndDate, item);
                    _running.Remove(item.ScheduleID);
                }
            }
        }
    }
}
