/*
 * Runs one unattended update pass and keeps the calling thread blocked until the pass ends. Run
 * wraps StartUpdateProcess. StartUpdateProcess creates an UpdateManager, chains anonymous handlers
 * for check completion and download completion on its controller, starts the asynchronous check,
 * then waits on a ManualResetEvent that each terminal branch of those handlers signals. Every step
 * writes a timestamped line to a log file through ScriviTxt, which the service and process helpers
 * below also use.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.ServiceProcess;
using System.Threading;
using Kjs.AppLife.Update.Controller;

namespace RTUpdater
{
    public class Main
    {
        private static string mypath = System.Windows.Forms.Application.StartupPath;
        private static string serviceName = "BLogServiceRT";
        private static object lockLog = new object();

        [STAThread]
        public static void Run()
        {
            // Any exception escaping the update process is logged rather than rethrown, so the
            // caller always returns normally.
            try
            {
                Main.StartUpdateProcess();
            }
            catch (Exception ex)
            {
                Main.ScriviTxt("Errore durante la procedura: " + ex.Message, "RegAppLife");
            }
        }

        public static void StartUpdateProcess()
        {
            // The manager's constructor also points this process's TEMP and TMP variables at its
            // own folder before any check starts.
            var manager = new UpdateManager();
            // Starts unsignaled; whichever branch ends the pass calls Set, which releases the wait
            // below.
            var resetEvent = new ManualResetEvent(false);
            // Runs when the asynchronous check finishes. When an update is found, this handler
            // does not set the event; the download handler signals it instead, so one wait covers
            // check, download and apply together.
            manager.Controller.CheckForUpdateCompleted += delegate (object sender, CheckForUpdateCompletedEventArgs e) {
                try
                {
                    if (e.Error != null)
                    {
                        Main.ScriviTxt("Errore durante il controllo aggiornamenti: " + e.Error.Message, "RegAppLife");
                        resetEvent.Set();
                    }
                    else if (e.Result)
                    {
                        Main.ScriviTxt("Aggiornamento disponibile. Inizio download...", "RegAppLife");
                        // Attached only after an update is confirmed and before
                        // DownloadUpdateAsync is called, so a handler is in place before the
                        // download starts.
                        manager.Controller.DownloadUpdateCompleted += delegate (object downloadSender, AsyncCompletedEventArgs downloadArgs) {
                            try
                            {
                                if (downloadArgs.Error != null)
                                {
                                    Main.ScriviTxt("Errore durante il download dell'aggiornamento: " + downloadArgs.Error.Message, "RegAppLife");
                                }
                                else
                                {
                                    Main.ScriviTxt("Download completato. Applicazione aggiornamento...", "RegAppLife");
                                    // ApplyUpdate runs inside the download callback, and any
                                    // exception it throws falls to the catch below.
                                    manager.Controller.ApplyUpdate();
                                }
                            }
                            catch (Exception ex)
                            {
                                Main.ScriviTxt("Errore durante l'applicazione dell'aggiornamento: " + ex.Message, "RegAppLife");
                            }
                            finally
                            {
                                // Placed in finally so the wait is released whether the download
                                // failed, the apply succeeded or the apply threw.
                                resetEvent.Set();
                            }
                        };
                        manager.Controller.DownloadUpdateAsync();
                    }
                    else
                    {
                        Main.ScriviTxt("Nessun aggiornamento disponibile.", "RegAppLife");
                        resetEvent.Set();
                    }
                }
                catch (Exception ex)
                {
                    Main.ScriviTxt("Errore durante la gestione dell'aggiornamento: " + ex.Message, "RegAppLife");
                    // Set here too, so even an unexpected failure in this handler releases the wait.
                    resetEvent.Set();
                }
            };
            Main.ScriviTxt("Avvio controllo aggiornamenti...", "RegAppLife");
            // Returns at once; the result arrives through the handler attached above.
            manager.Controller.CheckForUpdateAsync();
            bool timeout = false;
            // Bounds the whole pass, including check, download and apply, to 60 seconds. If no
            // branch has called Set by then, WaitOne returns false, and the method logs and
            // returns without cancelling the check or download.
            if (!resetEvent.WaitOne(TimeSpan.FromSeconds(60.0)))
            {
                Main.ScriviTxt("Timeout durante il controllo degli aggiornamenti. Forzatura della chiusura.", "RegAppLife");
                timeout = true;
            }
            if (!timeout)
            {
                // A ManualResetEvent stays signaled once Set, so after a successful first wait
                // this returns immediately.
                resetEvent.WaitOne();
            }
            Main.ScriviTxt("Chiusura processo di aggiornamento.", "RegAppLife");
        }

        /// <summary>
        /// Returns true once the service is stopped, including when it already was. WaitForStatus
        /// has no timeout here, so the call blocks until the stop completes. Any failure, such as
        /// an unknown service name, is logged and yields false.
        /// </summary>
        private static bool StopService(string serviceName)
        {
            try
            {
                ServiceController serviceController = new ServiceController(serviceName);
                if (serviceController.Status != ServiceControllerStatus.Stopped)
                {
                    Main.ScriviTxt("Fermo il servizio e i processi", "RegAppLife");
                    serviceController.Stop();
                    serviceController.WaitForStatus(ServiceControllerStatus.Stopped);
                }
                return true;
            }
            catch (Exception ex)
            {
                Main.ScriviTxt("Errore durante l'arresto del servizio: " + ex.Message, "RegAppLife");
                return false;
            }
        }

        /// <summary>
        /// Mirrors StopService: it returns true once the service is Running or already was, and
        /// returns false after logging any exception.
        /// </summary>
        private static bool StartService(string serviceName)
        {
            try
            {
                ServiceController serviceController = new ServiceController(serviceName);
                if (serviceController.Status != ServiceControllerStatus.Running)
                {
                    Main.ScriviTxt("Avvio il servizio e i processi", "RegAppLife");
                    serviceController.Start();
                    serviceController.WaitForStatus(ServiceControllerStatus.Running);
                }
                return true;
            }
            catch (Exception ex)
            {
                Main.ScriviTxt("Errore durante il riavvio del servizio: " + ex.Message, "RegAppLife");
                return false;
            }
        }

        /// <summary>
        /// Kills every process named valvavex, then every process named BlogTransfer. A failed Kill
        /// aborts the rest of both loops and logs only the error.
        /// </summary>
        private static void FermaProcessi()
        {
            try
            {
                foreach (Process process in Process.GetProcessesByName("valvavex"))
                {
                    process.Kill();
                }
                foreach (Process process in Process.GetProcessesByName("BlogTransfer"))
                {
                    process.Kill();
                }
                Main.ScriviTxt("Processi valvavex.exe e BlogTransfer.exe fermati con successo", "RegAppLife");
            }
            catch (Exception ex)
            {
                Main.ScriviTxt("Errore durante il fermo dei processi: " + ex.Message, "RegAppLife");
            }
        }

        /// <summary>
        /// Appends one line, made of a year-month-day hour:minute:second timestamp, " - " and
        /// Testo, to the file named fx plus ".log" in the application base directory; for fx
        /// "RegAppLife" the file is RegAppLife.log. The lock serializes calls coming from the check
        /// and download callbacks, and every I/O error is swallowed so that logging never throws to
        /// the caller.
        /// </summary>
        public static void ScriviTxt(string Testo, string fx)
        {
            lock (lockLog)
            {
                try
                {
                    string path = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fx + ".log");
                    string line = string.Format("{0:yyyy-MM-dd HH:mm:ss} - {1}", DateTime.Now, Testo);
                    if (!File.Exists(path))
                    {
                        using (File.CreateText(path))
                        {
                        }
                    }
                    File.AppendAllLines(path, new string[]
                    {
                        line
                    });
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
