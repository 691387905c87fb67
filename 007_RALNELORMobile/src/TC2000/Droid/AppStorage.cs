/*
 * Persists app settings as JSON text files in the personal folder: the active watchlist, chart
 * settings and user chart templates. The static constructor loads chart settings and templates the
 * first time the class is touched. Chart settings are rewritten on every property change,
 * templates whenever the list is replaced, and the watchlist on each SetActiveWL. The file helpers
 * return empty text or false on failure and report through logErr, so callers treat empty text as
 * nothing saved.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using Android.Content;
using RALNELOR.Mobile.Legacy;
using Newtonsoft.Json;
using Microsoft.AppCenter.Analytics;
using Android.Media;
using System.Threading.Tasks;
using Android.App;
using RALNELOR.Mobile.Massive.ViewModel;
using RALNELOR.Mobile.TC2000.Droid.Commands;
using RALNELOR.Mobile.TC2000.Droid.Utils;

namespace RALNELOR.Mobile.TC2000.Droid
{
    class AppStorage
    {
        static AppStorage()
        {
            loadChart();
            loadUserTemplates();
        }
        /// <summary>
        /// As async void this cannot be awaited by callers. The templates are fetched on a pool
        /// thread and then stored and saved, and an exception from the fetch is caught here because
        /// await rethrows it.
        /// </summary>
        public static async void UpdateUserTemplates()
        {
            try
            {
                await Task.Run(async () =>
                {
                    var resp = await (new UserService()).UserChartTemplates(() => { });
                    setUserTempaltes(resp.data);
                });
            }
            catch (Exception ex)
            {
                logErr("UpdateUserTemplates failed", ex);
            }
        }
        #region watchlist

        /// <summary>
        /// Fire-and-forget: the file is written on a pool thread and the method returns at once.
        /// Only the file changes; the in-memory state that ActiveWL reads is filled from the file
        /// just once.
        /// </summary>
        public static void SetActiveWL(ShowWatchList wl)
        {
            Task.Run(() =>
            {
                try
                {
                    putfileContents("ActiveWL.txt", JsonConvert.SerializeObject(wl));
                }
                catch (Exception ex)
                {
                    logErr("SetActiveView failed", ex);
                }
            });
        }

        /// <summary>
        /// The saved watchlist text is read into WatchListState only while Initialized is false.
        /// Setting Initialized afterwards makes later calls skip the file.
        /// </summary>
        private static void InitAppStateModel()
        {
            if (!AppStateModel.Instance.Initialized)
            {
                Extensions.InitActiveWatchlist(AppStateModel.Instance.WatchListState, AppStorage.getfileContents("ActiveWL.txt"));
                AppStateModel.Instance.Initialized = true;
            }
        }

        /// <summary>
        /// Returns a new ShowWatchList built from the in-memory state, or null if there is no state
        /// or anything throws.
        /// </summary>
        public static ShowWatchList ActiveWL()
        {
            try
            {
                InitAppStateModel();
                var active = AppStateModel.Instance.WatchListState;
                return active is null ? null : new ShowWatchList(active.WatchlistID, active.ListName, active.ListMode);
            }
            catch (Exception ex)
            {
                logErr("get failed", ex);
                return null;
            }
        }
        #endregion
        #region chart
        const int DEFAULT_SYSTEM_CHART = -228;
        static ChartSettings _chart;

        /// <summary>
        /// Tries ChartSettings.txt, then the ChartSettings entry in the UserInfo shared
        /// preferences, then a built-in default, so _chart is set after the default step.
        /// SaveChartSettings is subscribed last, so every later property change rewrites the file.
        /// Settings taken from preferences reach the file only on the first change.
        /// </summary>
        private static void loadChart()
        {
            try
            {
                var res = getfileContents("ChartSettings.txt");
                if (res.Equals(String.Empty))
                {
                    var pref = Android.App.Application.Context.GetSharedPreferences("UserInfo", FileCreationMode.Private);
                    var cSettings = pref.GetString("ChartSettings", "");
                    if (!String.IsNullOrEmpty(cSettings))
                    {
                        _chart = JsonConvert.DeserializeObject<ChartSettings>(cSettings);
                    }
                }
                else
                {
                    _chart = JsonConvert.DeserializeObject<ChartSettings>(res);
                }
            }
            catch (Exception ex)
            {
                logErr("loadChart failed", ex);
            }

            if (_chart is null)
            {
                _chart = new ChartSettings("15MIN", 4, DEFAULT_SYSTEM_CHART);
            }

            _chart.PropertyChanged += SaveChartSettings;
        }
        #region user templates
        static List<NameIDPair> _userTemplates;
        /// <summary>
        /// A missing file, an empty file or unreadable JSON leaves an empty list. A file holding
        /// JSON null sets the field to null.
        /// </summary>
        private static void loadUserTemplates()
        {
            try
            {
                var res = getfileContents("UserTemplates.txt");
                if (res.Equals(String.Empty))
                {
                    _userTemplates = new List<NameIDPair>();
                }
                else
                {
                    _userTemplates = JsonConvert.DeserializeObject<List<NameIDPair>>(res);
                }

            }
            catch (Exception ex)
            {
                logErr("loadUserTemplates failed", ex);
                _userTemplates = new List<NameIDPair>();
            }
        }
        /// <summary>
        /// Serializes the whole settings object, whichever property changed.
        /// </summary>
        private static void SaveChartSettings(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            try
            {
                putfileContents("ChartSettings.txt", JsonConvert.SerializeObject(_chart));
            }
            catch (Exception ex)
            {
                logErr("SaveChartSettings failed", ex);
            }
        }
        private static void SaveUserTemplates()
        {
            try
            {
                putfileContents("UserTemplates.txt", JsonConvert.SerializeObject(_userTemplates));
            }
            catch (Exception ex)
            {
                logErr("SaveUserTemplates failed", ex);
            }
        }
        #endregion
        #endregion
        /// <summary>
        /// Resolves the logger on each call and swallows any failure, so a missing registration
        /// cannot turn an error report into a new exception.
        /// </summary>
        private static void logErr(string msg, Exception ex)
        {
            try
            {
                DIService.current.Resolve<RALNELOR.Mobile.Massive.ILog>().Error(msg, ex);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// StreamWriter(path) replaces any existing file. Any failure is logged and returns false.
        /// </summary>
        private static bool putfileContents(string FileName, string text)
        {
            try
            {
                String path = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), FileName);

                using (StreamWriter outputFile = new StreamWriter(path))
                {
                    outputFile.Write(text);

                }
                return true;
            }
            catch (Exception ex)
            {
                logErr("putFileContents failed ", ex);
                return false;
            }
        }

        /// <summary>
        /// A missing file and a read failure both return String.Empty, which the load methods treat
        /// as nothing saved.
        /// </summary>
        private static string getfileContents(string FileName)
        {
            try
            {
                string path = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), FileName);

                if(File.Exists(path))
                    using (StreamReader outputFile = new StreamReader(path))
                    {
                        return outputFile.ReadToEnd();
                    }
                return String.Empty;
            }
            catch (Exception ex)
            {
                logErr("getFileContents failed ", ex);
                return String.Empty;
            }

        }

        /// <summary>
        /// Replaces the list reference and writes it to disk right away; a null list is saved as
        /// JSON null.
        /// </summary>
        public static void setUserTempaltes(List<NameIDPair> tmpl)
        {
            _userTemplates = tmpl;
            SaveUserTemplates();
        }
        /// <summary>
        /// Reloads from disk if the field is null. If it is still null, records an analytics event
        /// and returns a new empty list without storing it.
        /// </summary>
        static public List<NameIDPair> UserTemplate
        {
            get
            {
                if (_userTemplates is null)
                    loadUserTemplates();

                if (_userTemplates != null)
                    return _userTemplates;
                else
                {
                    Analytics.TrackEvent("Empty User Template Returned from AppStorage");
                    return new List<NameIDPair>();
                }
            }
        }
        /// <summary>
        /// Compares each template's i with the chart's TemplateID as text and returns the first
        /// match's position, or 0 if none matches. Example: templates with i "7" and "-228" and
        /// TemplateID -228 give 1.
        /// </summary>
        public static int indexForChartTemplate()
        {
            var currentT = _userTemplates.Where(row => row.i == _chart.TemplateID.ToString()).FirstOrDefault();
            if (!(currentT is null))
                return _userTemplates.IndexOf(currentT);
            return 0;
        }


        public static ChartSettings ActiveChart { get { return _chart; } }
    }
}
