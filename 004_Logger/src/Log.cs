//******************************************************
// Desc: Class to log information with different tracelevel
//******************************************************
using System;
using System.Threading;
using System.Text;
using System.IO;
using System.Diagnostics;


namespace Logger
{
    public sealed class Log
    {

        public static readonly Log Instance = new Log();

        private object lockLog;
        private Timer newFileTimer;
        private string path;
        private string logFileName;
        private string progID;
        private StreamWriter logFile;
        private Level minLevel;


        // Private constructor to prevent multiple instances
        private Log()
        {
            this.lockLog = new object();
        }


        /// <summary>
        /// Inizializes the logger
        /// </summary>
        /// <param name="minLevel">Level, all information greater or equal will be logged</param>
        /// <param name="path">Directory to the logfile, if empty then local directory</param>
        /// <param name="progID">Name of program (part of filename)</param>
        /// <param name="closeFileTime">Minutes after which a new logfile is started</param>
        public void init(Level minLevel, string path, string progID, int closeFileTime)
        {
            lock (lockLog)
            {
                // Assign loglevel
                this.minLevel = minLevel;

                // Internal configuration
                try
                {
                    // A second init only updates minLevel; path, progID, the file and the timer
                    // stay as first set.
                    if (logFile == null)
                    {
                        // get path for logfiles
                        if (path == "")
                            path = ".";
                        this.path = path;

                        // save program name
                        this.progID = progID;

                        // check last charakter, must be a backslash
                        logFileName = path;
                        // Appends a separator so "C:\logs" and "C:\logs\" both give the same file
                        // path.
                        if (logFileName.Substring(logFileName.Length - 1) != "\\")
                            logFileName += "\\";

                        // Assign filename
                        logFileName += "Log_"+progID+"_"+DateTime.Now.Year.ToString("0000") + "-"
                                        +DateTime.Now.Month.ToString("00")+"-"+DateTime.Now.Day.ToString("00")
                                        +"_"+DateTime.Now.Hour.ToString("00")+"-"+DateTime.Now.Minute.ToString("00")
                                        +"-"+DateTime.Now.Second.ToString("00")+".txt";

                        // Create the log file
                        logFile = new StreamWriter(logFileName);

                        // start timer
                        newFileTimer = new Timer(newFile, null, closeFileTime * 60000, closeFileTime * 60000);
                    }
                }
                catch (Exception) { }

                // Log startup parameters
                log(2, Level.ImportantInformation, "Log started, min log level is: " + minLevel.ToString());

            }

        }

        /// <summary>
        /// Closes existing log file and starts a new one
        /// </summary>
        public void newFile()
        {
            // Same work as the timer callback, so a manual rollover does not restart the timer
            // interval.
            newFile(null);
        }

        /// <summary>
        /// To be called by Timer, closes existing log, creates a new one
        /// </summary>
        /// <param name="state">not used here</param>
        private void newFile(object state)
        {
            lock (lockLog)
            {
                // A failed Close or create leaves logFile as the closed or old writer; later
                // writes then fail inside the swallowed catch.
                try
                {
                    // close old file
                    logFile.Close();

                    // check last charakter, must be a backslash
                    logFileName = path;
                    if (logFileName.Substring(logFileName.Length - 1) != "\\")
                        logFileName += "\\";

                    // Assign new filename
                    logFileName += "Log_" + progID + "_" + DateTime.Now.Year.ToString("0000") + "-" 
                                    + DateTime.Now.Month.ToString("00") + "-" + DateTime.Now.Day.ToString("00")
                                    + "_" + DateTime.Now.Hour.ToString("00") + "-" + DateTime.Now.Minute.ToString("00")
                                    + "-" + DateTime.Now.Second.ToString("00")+".txt";


                    // Create new logfile
                    logFile = new StreamWriter(logFileName);
                }
                catch (Exception) { }

            }

         }// _newFile()


        /// <summary>
        /// Write a message to logfile
        /// </summary>
        /// <param name="level">Level of this message</param>
        /// <param name="userEntrys">range of strings that will be logged</param>
        public void log(Level level, params string[] userEntrys)
        {
           
            // Run main log function, stackLevel increse  because of level of this function
            log(2, level, userEntrys);
            
        }// log()


        /// <summary>
        /// Write a message to logfile, used derived classes
        /// </summary>
        /// <param name="stackLevel">Information about stacklevel</param>
        /// <param name="level">Level of this message</param>
        /// <param name="userEntrys">range of strings that will be logged</param>
        public void log(int stackLevel ,Level level,params string[] userEntrys)
        {
 
                // One lock serialises writers, the timer rollover and init, so a rollover never
                // swaps the StreamWriter while a line is being written to it.
                lock (lockLog)
                {
                    
                    // Any failure here, including a null userEntry, is swallowed, so logging never
                    // throws into the caller; the whole entry is dropped.
                    try
                    {
                        // Compares by enum declaration order, so ImportantInformation passes any
                        // minimum level and Information passes only when the minimum is
                        // Information.
                        if (level >= minLevel)
                        {
                            // check if logFile is OK
                            if (logFile != null)
                            {
                                // get stacklevel
                                StackFrame stackFrame = new StackFrame(stackLevel, true);

                                // log entry in file
                                StringBuilder logLine = new StringBuilder();

                                // Use current time
                                DateTime tm = DateTime.Now;

                                // create new line
                                logLine.Append(String.Format("{0:0000}-{1:00}-{2:00} ", tm.Year, tm.Month, tm.Day) );
                                logLine.Append(String.Format("{0:00}:{1:00}:{2:00};", tm.Hour, tm.Minute, tm.Second));
                                logLine.Append(level.ToString() + ";");
                                logLine.Append(Thread.CurrentThread.ManagedThreadId + ";");
                                logLine.Append(stackFrame.GetMethod() + ";");
                                // Gives 0 when no debug symbols are available for that frame.
                                logLine.Append(stackFrame.GetFileLineNumber().ToString());


                                foreach(string userEntry in userEntrys)
                                {
                                    // no new line in one logentry
                                    logLine.Append(";" + userEntry.Replace("\r\n","<enter>"));
                                }

                                logLine.Append("\r\n");

                                // write in file
                                logFile.Write(logLine.ToString());
                                // Flushing each entry keeps the file readable while open, at the
                                // cost of one disk write per entry.
                                logFile.Flush(); // flush every time, because log is nice to see for users aktivly before close


                            }
                  
                        }
                    }
                    catch (Exception) { }

                }
          
        }// _log
    }// _class
}// _namespace
