using FireSharp;
using FireSharp.Config;
using FireSharp.Interfaces;
using Microsoft.Web.WebView2.WinForms;
using Lorbetra.Properties;
using Lorbetra.Utils;
using Newtonsoft.Json;
using Serilog;

namespace Lorbetra.Data.Remote
{
    /// <summary>
    /// Service class for Firebase Realtime Database operations
    /// Provides methods to connect, read, write, and interact with Firebase data
    /// </summary>
    class FirebaseService
    {
        // FireSharp client instance for Firebase operations
        public IFirebaseClient client;
        
        // Firebase configuration containing authentication and database URL
        public IFirebaseConfig fc = new FirebaseConfig()
        {
            AuthSecret = Settings.Default.FirebaseRealDbSecret,
            BasePath = "https://realtime-db.example/",
        };

        /// <summary>
        /// Constructor initializes the Firebase client connection
        /// Handles connection errors by logging them appropriately
        /// </summary>
        public FirebaseService() 
        {
            // If client creation throws, the error is logged and client stays null. LoadData then
            // fails on the null client and returns null through its own catch.
            try
            {
                // Create new Firebase client with configured settings
                client = new FireSharp.FirebaseClient(fc);
            }
            catch (Exception) 
            {
                // Log error if connection fails
                Log.Error("Error connecting to firebase");
                return;
            }
        }

        /// <summary>
        /// Asynchronously loads the Windows release / update data from Firebase
        /// </summary>
        /// <returns>FirebaseUpdateData object or null if retrieval fails</returns>
        public async Task<FirebaseUpdateData> LoadData()
        {
            // Any failure, including a null client or malformed JSON, is logged and returned as
            // null, which callers read as "no update data".
            try
            {
                // GetAsync retrieves data from Firebase Realtime Database
                // JSON response is deserialized into FirebaseUpdateData object
                return JsonConvert.DeserializeObject<FirebaseUpdateData>((await client.GetAsync("appDetails/winReleaseModal")).Body.ToString());
            }
            catch (Exception) 
            {
                // Log error if data retrieval fails
                Log.Error("Error fetching update data from firebase");
                return null;
            }
        }

        /// <summary>
        /// Returns true only when the backend flags a forced update and the running version is
        /// strictly lower than the required one. A fetch or parse failure at any step counts as no
        /// forced update.
        /// </summary>
        public async Task<bool> IsForceUpdateAvailable(WebView2 webView)
        {
            FirebaseUpdateData updateData = await LoadData();
            if (updateData == null || updateData.isForceUpdateWin == false)
            {
                return false;
            }

            // Version.TryParse needs two to four numeric parts, e.g. "1.4.2". An unparsable app
            // version suppresses the modal rather than forcing it.
            bool parsed = Version.TryParse(Constants.AppVersion, out var currentVersion);
            if (!parsed)
            {
                return false;
            }

            bool forceParsed = Version.TryParse(updateData.forceUpdateVersionWin, out var forceVersion);
            if (!forceParsed)
            {
                return false;
            }

            // Versions compare part by part, so 1.4.2 < 1.10.0 because 4 < 10, unlike string
            // order.
            if (currentVersion < forceVersion)
            {
                // JsonConvert.ToString with a single-quote delimiter escapes the title and notes
                // as JS string literals, so quotes or newlines in them cannot break the script.
                // Setting showRemindMeLater to false keeps the modal from being postponed.
                string script = $@"window.postMessage({{ 
                                            type: 'showUpdateModal', 
                                            content: {{ 
                                                title: {JsonConvert.ToString(updateData.title, '\'')}, 
                                                releaseNote: {JsonConvert.ToString(updateData.releaseNote, '\'')}, 
                                                updateUrl: '', 
                                                showRemindMeLater: false 
                                            }} 
                                        }});";
                await webView.CoreWebView2.ExecuteScriptAsync(script);
                return true;
            }
            return false;
        }
    }
}
