/*
 * Keeps a local list of news items in a JSON file and reconciles it with a list downloaded
 * asynchronously from an online director file. SetupNewsTracker resolves the file path, loads the
 * local list through GetNewsItemCollection and starts the download. The completion handler
 * deserializes the reply and moves to the dispatcher thread, where ProcessOnlineDirectorContent
 * adds items above the stored MaxNewsID, drops items missing online, notifies listeners and saves
 * through WriteNewsSettings. The local list must be loaded before the download completes, because
 * the merge reads and edits _newsItems in place.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Windows;
using System.Windows.Documents;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using DevExpress.Mvvm;
using Newtonsoft.Json;

namespace Fenvalix.DataService
{
    public class NewsService : INewsService
    {
        private IConfigService _ConfigSvc;
        private IFenvalixDialogService _DialogSvc;
        private ChangeTrackingCollection<NewsItemModelVM> _newsItems;  //News items written to JSON file
        private ChangeTrackingCollection<NewsItemModelVM> _newsItemList;  //Online collection of News items
        /// <summary>
        /// Path last read by GetNewsItemCollection; it is the cache key for that method and the
        /// default target of SaveNewsItemCollection.
        /// </summary>
        private string _directorPath;
        private const string NEWS_FILE_NAME = "FenvalixNews.jsn";
        /// <summary>
        /// Path used by SetupNewsTracker and WriteNewsSettings, resolved lazily to the default news
        /// file when empty.
        /// </summary>
        private string _newsSettingsPath;
        /// <summary>
        /// Set only while a director download is in flight; the completion handler detaches it and
        /// clears it, and CancelAsyncRequest checks it for null.
        /// </summary>
        private WebClient client;

        #region CTOR

        /// <summary>
        /// Does no file or network work; SetupNewsTracker must be called to load items and start
        /// the download.
        /// </summary>
        public NewsService(IConfigService configSvc,  IFenvalixDialogService diaglogSvc)
        {
            _ConfigSvc = configSvc;
            _DialogSvc = diaglogSvc;
            _directorPath = string.Empty;
            _newsItems = null;
            _newsItemList = null;
        }

        public ChangeTrackingCollection<NewsItemModelVM> GetNewsItemCollection(string filePath)
        {
            // The cache is hit only for the same path, compared ignoring case. _directorPath
            // always holds a resolved path, so a later call with an empty path reloads from disk.
            if (_newsItems != null && (string.Compare(filePath, _directorPath, true) == 0))
            {
                return _newsItems;  //file read in already
            }

            if (string.IsNullOrEmpty(filePath))
            {
                filePath = GetNewsFilePath();
            }

            // Cleared first, so if deserialization throws, the field stays null and _directorPath
            // keeps its previous value.
            _newsItems = null;
            if (File.Exists(filePath))
            {
                //De-serialize a json file to get the news items.
                LogUtil.Log("Deserializing (on read).");
                List<NewsItemModelVM> newsItems = new List<NewsItemModelVM>();
                using (StreamReader file = File.OpenText(filePath))
                {
                    JsonSerializer serializer = new JsonSerializer();
                    NewsItemList nl = (NewsItemList)serializer.Deserialize(file, typeof(NewsItemList));
                    // An empty file deserializes to null and is treated as an empty list.
                    if (nl == null)
                    {
                        nl = new NewsItemList();
                        nl.Items = new List<NewsItemModel>();
                    }
                    // Newest first, which matches the merge inserting new items at index 0.
                    nl.Items = nl.Items.OrderByDescending(x => x.ID).ToList();
                    foreach (NewsItemModel nim in nl.Items)
                    {
                        NewsItemModelVM vm = new NewsItemModelVM(nim);
                        newsItems.Add(vm);
                    }
                    _newsItems = new ChangeTrackingCollection<NewsItemModelVM>(newsItems);
                }
            }
            else
            {
                LogUtil.Log("No news file found.  Creating new one.", ELogPriority.Warning);
                _newsItems = new ChangeTrackingCollection<NewsItemModelVM>(new List<NewsItemModelVM>());
            }
            _directorPath = filePath;
            return _newsItems;
        }

        /// <summary>
        /// Returns null while the download is pending; the result only arrives later through
        /// DirectorDownloadCompleted.
        /// </summary>
        private ChangeTrackingCollection<NewsItemModelVM> GetOnlineDirector()
        {
            if (_newsItemList != null)
            {
                return _newsItemList;
            }
            GetNewsListAsync();
            return null;  //directr not available yet
        }

        private void GetNewsListAsync()
        {
            string directorFileName = "Director.jsn";
            if (FenvalixGlobal.IsBeta)
            {
                directorFileName = "DirectorBeta.jsn";
            }

            string uri = @"https://news.vendor.example/" + directorFileName;

            try
            {
                // A new client is created on each call and replaces the field; the handler is
                // attached before the request starts.
                client = new WebClient();
                client.DownloadDataCompleted += DirectorDownloadCompleted;

                // Returns at once. The catch only sees failures raised while starting the request;
                // download errors arrive in e.Error.
                client.DownloadDataAsync(new Uri(uri));
            }
            catch (Exception ex)
            {
                LogUtil.LogException(ex);
                LogUtil.Log(string.Format("GetNewsList failed:  {0}", uri));
            }
        }

        private void DirectorDownloadCompleted(object sender, DownloadDataCompletedEventArgs e)
        {
            NewsItemList NIList = new NewsItemList();
            // On error, _newsItemList stays null, so a later SetupNewsTracker call starts the
            // download again.
            if (e.Error != null)
            {
                LogUtil.LogException(e.Error);
                client.DownloadDataCompleted -= DirectorDownloadCompleted;
                client = null;
                return;
            }

            using (MemoryStream ms = new MemoryStream(e.Result))
            {
                using (StreamReader file = new StreamReader(ms))
                {
                    JsonSerializer serializer = new JsonSerializer();
                    NIList = (NewsItemList)serializer.Deserialize(file, typeof(NewsItemList));
                    file.Close();
                }
                ms.Close();
                client.DownloadDataCompleted -= DirectorDownloadCompleted;
                client = null;
            }
            // ProcessOnlineDirectorContent edits _newsItems and sends a message, so it runs on the
            // dispatcher thread, either directly or through a blocking Invoke.
            if (Thread.CurrentThread == Application.Current.Dispatcher.Thread)
            {
                ProcessOnlineDirectorContent(NIList);
                return;
            }
            //** The dispatcher does not pump messages so background window will freeze until this is done.
            Application.Current.Dispatcher.Invoke(new Action(() =>
            {
                ProcessOnlineDirectorContent(NIList);
                return;
            }));
        }

        /// <summary>
        /// Modifies local news items to match director file.
        /// </summary>
        /// <param name="newsItemList"></param>
        private void ProcessOnlineDirectorContent(NewsItemList newsItemList)
        {
            List<NewsItemModelVM> newsItems = new List<NewsItemModelVM>();
            foreach (NewsItemModel nim in newsItemList.Items)
            {
                NewsItemModelVM vm = new NewsItemModelVM(nim);
                newsItems.Add(vm);
            }

            // Ascending by ID, so inserting each new item at index 0 in turn leaves the highest ID
            // at the top.
            newsItems = newsItems.OrderBy(vm => vm.ID).ToList();
            _newsItemList = new ChangeTrackingCollection<NewsItemModelVM>(newsItems);

            long maxNewsID = _ConfigSvc.GetOptions().MaxNewsID;
            // A stored value of zero means no maximum has been recorded yet, and is treated as the
            // first read.
            bool isFirstRead = (maxNewsID == 0);
            // Raises the maximum to the highest local ID, so items already in the local file are
            // not inserted again.
            foreach (NewsItemModelVM item in _newsItems)
            {
                if (item.ID > maxNewsID)
                {
                    maxNewsID = item.ID;
                }
            }
            _ConfigSvc.GetOptions().MaxNewsID = maxNewsID;

            //add new news items to news items list
            Dictionary<long, NewsItemModelVM> nidict = new Dictionary<long, NewsItemModelVM>();
            // The comparison uses the local maxNewsID, which does not change inside this loop.
            // Example: with max 5 and online IDs 3, 6 and 7, item 6 is inserted and then 7, giving
            // [7, 6, ...], and MaxNewsID is saved as 7. On a first read with IDs 1, 2 and 3, only
            // item 1 is inserted, but MaxNewsID still becomes 3.
            foreach (var videos in _newsItemList)
            {
                // A duplicate ID in the online list makes Dictionary.Add throw.
                nidict.Add(videos.ID, videos);
                if (videos.ID > maxNewsID)
                {
                    if (isFirstRead && videos.ID == 1)
                    {
                        _newsItems.Insert(0, videos);
                    }
                    else if (!isFirstRead)
                    {
                        _newsItems.Insert(0, videos);
                    }                    
                    _ConfigSvc.GetOptions().MaxNewsID = videos.ID;
                }
            }

            //delete vanished news items from news items list
            for (int i = _newsItems.Count -1; i >= 0; i--)
            {
                if (!nidict.ContainsKey(_newsItems[i].ID))
                {
                    _newsItems.RemoveAt(i);
                }
            }

            //notify listeners, then save the news settings
            Messenger.Default.Send<string>("NEWS ITEMS UPDATED");
            WriteNewsSettings();
        }

        /// <summary>
        /// Does nothing when no download is in flight.
        /// </summary>
        public void CancelAsyncRequest()
        {
            if (client != null && client.IsBusy)
            {
                client.CancelAsync();
            }
        }
        #endregion

        /// <summary>
        /// Returns null until a collection has been loaded.
        /// </summary>
        public ChangeTrackingCollection<NewsItemModelVM> GetNewsItems()
        {
            return _newsItems;
        }

        /// <summary>
        /// Removes the item in memory only; nothing is saved until SaveNewsItemCollection or
        /// WriteNewsSettings runs.
        /// </summary>
        public ChangeTrackingCollection<NewsItemModelVM> DeleteNewsItem(NewsItemModelVM item)
        {
            _newsItems.Remove(item);
            return _newsItems;
        }

        /// <summary>
        /// Either returns true or throws, because failures are logged and rethrown. With both the
        /// argument and _directorPath empty, the FileStream constructor throws.
        /// </summary>
        public bool SaveNewsItemCollection(string filePath = "")
        {
            FileStream fs = null;
            bool success = false;

            if (string.IsNullOrEmpty(filePath) && !string.IsNullOrEmpty(_directorPath))
            {
                filePath = _directorPath;
            }

            try
            {
                // FileMode.Create truncates an existing file, so the whole list is rewritten each
                // time.
                fs = new FileStream(filePath, FileMode.Create);

                NewsItemList details = new NewsItemList();
                details.Items = new List<NewsItemModel>();

                //Create a list of the NewsItemModel properties from the 
                //NewsItemModelVM collection
                foreach (var nim in _newsItems)
                {
                    details.Items.Add(nim.Model);
                }

                //Use a stream writer and serializer to save the file to directory location
                using (StreamWriter file = new StreamWriter(fs))
                {
                    JsonSerializer serializer = new JsonSerializer();
                    serializer.Serialize(file, details);       // Serialize to file
                    file.Flush();
                    // Flush(true) also flushes operating-system buffers to disk.
                    fs.Flush(true);
                    file.Close();
                    fs.Close();
                }
                success = true;
            }
            catch (Exception ex)
            {
                LogUtil.Log("Error writing out news items file.", ELogPriority.Error);
                LogUtil.LogException(ex);
                throw;
            }
            finally
            {
                if (fs != null)
                {
                    fs.Dispose();
                }
            }
            return success;
        }

        private string GetNewsFilePath()
        {
           return SystemInfo.FenvalixProgDataPath(true) + NEWS_FILE_NAME;
        }

        #region News Setting Files
        /// <summary>
        /// The order matters: the path is set before the local read, and the local read comes
        /// before the download so the merge finds _newsItems loaded.
        /// </summary>
        public void SetupNewsTracker()
        {
            if (string.IsNullOrEmpty(_newsSettingsPath))
            {
                _newsSettingsPath = GetNewsFilePath();
            }

            if (_newsItems == null)
            {
                ReadSettings();
            }

            if (_newsItemList == null)
            {
                //start async read of online director file
                GetOnlineDirector();
            }
        }

        public bool WriteNewsSettings()
        {
            int retryCount = 0;
            bool success = false;

            // Up to five immediate attempts with no delay; after the fifth failure the user sees
            // an error dialog and false is returned.
            while (!success && retryCount < 5)
            {
                retryCount++;
                try
                {
                    if (string.IsNullOrEmpty(_newsSettingsPath))
                    {
                        _newsSettingsPath = GetNewsFilePath();
                    }
                    success = SaveNewsItemCollection(_newsSettingsPath);
                }
                catch (Exception ex)
                {
                    if (retryCount >= 5)
                    {
                        _DialogSvc.ShowExceptionMessage("The news settings file was not saved.",
                        "Contact support@vendor.example", ex.Message);
                        return false;
                    }
                }
            }
            // Reached only after a successful save, since SaveNewsItemCollection returns true or
            // throws.
            return true;
        }

        private void ReadSettings()
        {
            // Loads into _newsItems through the same cache and path handling as
            // GetNewsItemCollection.
            GetNewsItemCollection(_newsSettingsPath);
        }


        #endregion

        #region Utility
        /// <summary>
        /// Loads RTF into the given range and returns it. Paths starting with "http"
        /// (case-sensitive, which includes https) are downloaded synchronously and show "Content
        /// not available." on failure. Other paths load only if the file exists; otherwise the
        /// range is left unchanged.
        /// </summary>
        public TextRange GetRichTextContent(TextRange range, string dataPath)
        {
            //New news items will be https sources            
            if (dataPath.StartsWith("http"))
            {
                //Get latest RTF file from cloud
                using (WebClient wc = new WebClient())
                {
                    try
                    {
                        // Blocks the calling thread until the download finishes.
                        byte[] bytes = wc.DownloadData(dataPath);
                        if (bytes != null)
                        {
                            using (MemoryStream ms = new MemoryStream(bytes))
                            {
                                range.Load(ms, DataFormats.Rtf);
                                ms.Close();
                            }
                        }
                        else
                        {
                            range.Text = "Content not available.";
                        }
                    }
                    catch (Exception ex)
                    {
                        LogUtil.Log(string.Format("Failed rtf content read: {0}", dataPath), ELogPriority.Error);
                        LogUtil.LogException(ex);
                        range.Text = "Content not available.";
                    }
                }
            }
            else
            {
                if (File.Exists(dataPath))
                {
                    // OpenOrCreate cannot create a file here because File.Exists has already been
                    // checked.
                    FileStream fileStream = new FileStream(dataPath, FileMode.OpenOrCreate);
                    range.Load(fileStream, DataFormats.Rtf);
                    fileStream.Close();
                }
            }
            return range;
        }
        #endregion


    }
}
