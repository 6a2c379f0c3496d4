/*
 * Wraps and configures an update controller and offers its own check, download and apply sequence
 * driven by private event handlers. The constructor sets the controller's identity, signing key,
 * update location and network options, and points this process's temp variables at a fixed folder.
 * CheckForUpdates attaches Controller_CheckForUpdateCompleted and starts the check. When that
 * handler finds an update, it attaches Controller_DownloadUpdateCompleted and starts the download,
 * and that handler calls ApplyUpdate. Callers can instead reach the controller through Controller
 * and attach their own handlers.
 */
using System;
using System.ComponentModel;
using System.IO;
using Kjs.AppLife.Update.Controller;

namespace RTUpdater
{
    public class UpdateManager
    {
        /// <summary>
        /// Created once in the constructor and never replaced, so handlers attached through
        /// Controller stay with this instance.
        /// </summary>
        private UpdateController _controller;
        private static object lockLog = new object();

        public UpdateController Controller
        {
            get
            {
                return _controller;
            }
        }

        public UpdateManager()
        {
            this._controller = new UpdateController();
            this._controller.ApplicationId = new Guid("00000000-0000-0000-0000-000000000000");
            this._controller.PublicKeyToken = "<RSAKeyValue><Modulus>ql8pVdKkTORyOl+PZxlyt0kpVkHx5gtBen0gDish80faQ4qSFWWlWgYxZC8DdN/EphZfLb7MmZVvSJywgE1gPbVTZkRqqOtciDhuw9MtMm0s0JQqhIHNzyNQ3P8IsH94g8Yh+TB4SCLheEQdoEAu6KhyOM7Y2X7tG7tns5QvULk=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>";
            this._controller.UpdateLocation = "https://www.applifeupdate.com";
            this._controller.UseHostAssemblyVersion = true;
            this._controller.BypassProxyOnLocal = true;
            this._controller.EnableOfflineUpdates = false;
            // Created if missing; CreateDirectory also builds any missing parent folders.
            string pathTemp = "C:\\Temp\\AppLifeUpdate";
            if (!Directory.Exists(pathTemp))
            {
                Directory.CreateDirectory(pathTemp);
            }
            // Changes the variables only for this process, so later temp-path lookups in it
            // resolve to this folder; machine and user settings are untouched.
            Environment.SetEnvironmentVariable("TEMP", pathTemp);
            Environment.SetEnvironmentVariable("TMP", pathTemp);
        }

        /// <summary>
        /// Subscribes and starts a check. The handler is removed before it is added, so it is
        /// attached once however often this is called.
        /// </summary>
        public void CheckForUpdates()
        {
            // Any exception from subscribing or starting the check is logged here; results arrive
            // later through Controller_CheckForUpdateCompleted.
            try
            {
                this._controller.CheckForUpdateCompleted -= new CheckForUpdateCompletedEventHandler(this.Controller_CheckForUpdateCompleted);
                this._controller.CheckForUpdateCompleted += new CheckForUpdateCompletedEventHandler(this.Controller_CheckForUpdateCompleted);
                this._controller.CheckForUpdateAsync();
            }
            catch (Exception ex)
            {
                UpdateManager.ScriviTxt("Errore durante il controllo degli aggiornamenti: " + ex.Message, "RegAppLife");
            }
        }

        /// <summary>
        /// Three outcomes only write a log line: an error, a negative result, or a positive result
        /// with no CurrentUpdate. Only a positive result with CurrentUpdate set starts the
        /// download.
        /// </summary>
        private void Controller_CheckForUpdateCompleted(object sender, CheckForUpdateCompletedEventArgs e)
        {
            try
            {
                if (e.Error != null)
                {
                    UpdateManager.ScriviTxt("Errore durante il controllo degli aggiornamenti: " + e.Error.Message, "RegAppLife");
                }
                else if (e.Result)
                {
                    if (this._controller.CurrentUpdate != null)
                    {
                        UpdateManager.ScriviTxt("Aggiornamento disponibile alla versione: " + this._controller.CurrentUpdate.Version.ToString(), "RegAppLife");
                        // The download handler is attached only once an update is confirmed, and
                        // before the download starts; removed first, so it is attached once.
                        this._controller.DownloadUpdateCompleted -= new AsyncCompletedEventHandler(this.Controller_DownloadUpdateCompleted);
                        this._controller.DownloadUpdateCompleted += new AsyncCompletedEventHandler(this.Controller_DownloadUpdateCompleted);
                        this._controller.DownloadUpdateAsync();
                    }
                    else
                    {
                        UpdateManager.ScriviTxt("Nessun aggiornamento disponibile.", "RegAppLife");
                    }
                }
                else
                {
                    UpdateManager.ScriviTxt("Nessun aggiornamento disponibile.", "RegAppLife");
                }
            }
            catch (Exception ex)
            {
                UpdateManager.ScriviTxt("Errore durante la gestione del controllo aggiornamenti: " + ex.Message, "RegAppLife");
            }
        }

        /// <summary>
        /// Applies the update only when the download completed without error. A failure in the
        /// download or in ApplyUpdate ends in a log line, so nothing propagates back into the
        /// controller's callback.
        /// </summary>
        private void Controller_DownloadUpdateCompleted(object sender, AsyncCompletedEventArgs e)
        {
            try
            {
                if (e.Error != null)
                {
                    UpdateManager.ScriviTxt("Errore durante il download dell'aggiornamento: " + e.Error.Message, "RegAppLife");
                }
                else
                {
                    UpdateManager.ScriviTxt("Download dell'aggiornamento completato. Applicazione dell'aggiornamento in corso...", "RegAppLife");
                    this._controller.ApplyUpdate();
                }
            }
            catch (Exception ex)
            {
                UpdateManager.ScriviTxt("Errore durante l'applicazione dell'aggiornamento: " + ex.Message, "RegAppLife");
            }
        }

        /// <summary>
        /// Writes the same line format to the same file location as Main.ScriviTxt. The lock covers
        /// calls made through this class, and I/O errors are ignored so that logging never throws.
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
