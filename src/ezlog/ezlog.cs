/*
 * Buffers log messages in memory as JSON objects and writes them to a dated file about once a
 * second. One shared instance starts a one-second timer on construction. Log appends entries under
 * a lock on the buffer. Flush, run by the timer, appends buffered entries to today's file, writing
 * an App header line first when the file is new, and then prunes older files. Setup must supply
 * the directory before the first flush that has entries.
 */
using ezid;
using ezjson;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;
using System.IO;

namespace ezlog
{
    public class ezlog
    {
        // lock mlogbuff
        private List<JSONObject> mLogBuff;
        private Timer mTimer;
        private string mLogDirectory;
        private string mAppName;
        private static readonly ezlog mEzLog = new ezlog();



        private ezlog()
        {
            this.mLogBuff = new List<JSONObject>();
            // The Elapsed handler runs on a thread-pool thread, so Flush can run at the same time
            // as Log; both lock mLogBuff to keep the list consistent.
            this.mTimer = new Timer(1000);
            this.mTimer.Elapsed += TimerElapsed;
            this.mTimer.Start();
        }

        public static ezlog Instance()
        {
            return mEzLog;
        }

        public string Log(string pLineToken, string pMessage)
        {

            lock (mLogBuff)
            {
                Dictionary<string, JSONValue> map = new Dictionary<string, JSONValue>();
                // The generated id is stored with the entry and returned to the caller.
                string usertoken = ezid.ezid.NewId(6, false, false);
                map["LineToken"] = new JSONValue(pLineToken);
                map["UserToken"] = new JSONValue(usertoken);
                map["Message"] = new JSONValue(pMessage);
                map["Time"] = new JSONValue(DateTime.Now.ToString());
                this.mLogBuff.Add(new JSONObject(map));
                return usertoken;
            }

        }

        public void Setup(string pLogDirectory, string pAppName)
        {
            this.mLogDirectory = pLogDirectory;
            this.mAppName = pAppName;
        }

        public string LogNameToday()
        {
            // The "-yyyy-MM-dd" format gives names starting "log-" that sort by date as plain
            // strings, which pruneLogs relies on.
            return "log" + DateTime.Now.ToString("-yyyy-MM-dd") + ".txt";
        }

        public void Flush()
        {
            lock (this.mLogBuff)
            {
                if (this.mLogBuff.Count > 0)
                {
                    var path = Path.Combine(this.mLogDirectory, LogNameToday());
                    var firstWrite = !File.Exists(path);
                    using (StreamWriter sw = new StreamWriter(path, true))
                    {
                        if (firstWrite)
                        {
                            Dictionary<string, JSONValue> header = new Dictionary<string, JSONValue>();
                            header["App"] = new JSONValue(this.mAppName);
                            sw.WriteLine(new JSONObject(header).ToString());
                        }
                        foreach (var entry in this.mLogBuff)
                        {
                            sw.WriteLine(entry.ToString());
                        }
                        sw.Flush();
                        // The buffer is cleared only after every entry is written, so if a write
                        // throws, the entries stay buffered for the next tick.
                        this.mLogBuff.Clear();
                    }

                    // Pruning runs only when a new day's file was just created.
                    if (firstWrite)
                        pruneLogs();
                }
            }
        }

        private void TimerElapsed(object sender, ElapsedEventArgs e)
        {
            Flush();
        }

        private void pruneLogs()
        {
            var list = new List<string>(Directory.GetFiles(mLogDirectory, "log-*"));
            if (list.Count > 5)
            {
                list.Sort();
                list.Reverse();
                // The list is sorted newest first, so this keeps indices 0–4; with seven files,
                // indices 5 and 6 are deleted.
                for (int i = 5; i <= (list.Count - 1); i++)
                {
                    File.Delete(list[i]);
                }
            }
        }
    }

}
