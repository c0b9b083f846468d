using System;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using XML_Windows.data;

namespace XML_Windows
{
    class Helpers
    {
        private static string _path = "";

        public static string getUserId()
        {
            // Returns the same fixed GUID string on every call.
            Guid g = new Guid("40b36961-2a8e-4722-a66d-ad83571f0bf2");
            return g.ToString();
        }

        public static string AppDataPath
        {
            get
            {
                // The path is composed once and cached in _path, and later reads reuse it.
                if (string.IsNullOrEmpty(_path))
                {
                    string commonAppData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);

                    // For example, common data "C:\ProgramData", company "A" and product "B" give
                    // "C:\ProgramData\A\B".
                    _path = string.Format("{0}\\{1}\\{2}", commonAppData, System.Windows.Forms.Application.CompanyName, System.Windows.Forms.Application.ProductName);
                }
                return _path;
            }
        }

        internal static bool isLatestVersion()
        {
            string url = "https://updates.example/services/GmapperCheckVersion.aspx";
            NameValueCollection pars = new NameValueCollection();
            try
            {
                string latestVersion;
                using (System.Net.WebClient client = new System.Net.WebClient())
                {
                    // Posts an empty form and treats the whole response body as the latest version
                    // string.
                    byte[] results = client.UploadValues(url, pars);
                    latestVersion = Encoding.UTF8.GetString(results);
                }

                // The local version is cut at the first '+'; "1.2.3+abc" compares as 1.2.3, so a
                // reply of "1.3" returns false.
                if (new Version(latestVersion.Trim()) > new Version(version.Split('+')[0]))
                {
                    return false;
                }
            }
            catch (Exception)
            {
                //do nothing, just silently fail
            }
            // Network or parse failures end up here, so the method reports true whenever the check
            // cannot complete.
            return true;
        }

        internal static bool isEmailRegistered()
        {
            // Each call works through a newly created DAL.
            DAL dal = new DAL();

            return dal.hasRegisteredEmail();
        }

        internal static void RegisterEmail(string email)
        {
            DAL dal = new DAL();

            dal.RegisterEmail(email);
        }
        public static string AppPath
        {
            get
            {
                return AppDomain.CurrentDomain.BaseDirectory;
            }
        }

        public static string ThumbsPath
        {
            get
            {
                // Directory.CreateDirectory also creates missing parents, so the AppDataPath
                // folder appears on first use.
                string folderPath = AppDataPath + "\\thumbs\\";

                // The folder check runs on every property read.
                checkCreateFolder(folderPath);

                return folderPath;
            }
        }

        public static void checkCreateFolder(string Folder)
        {
            // Creation happens only when the folder is missing; any IO error propagates to the
            // caller.
            if (!Directory.Exists(Folder))
            {
                Directory.CreateDirectory(Folder);
            }
        }


        public static string version
        {
            get
            {
                // The version resource is reread from the assembly file on every access rather
                // than cached.
                FileVersionInfo v = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
                return v.ProductVersion;
            }
        }

        public static string copyright
        {
            get
            {
                FileVersionInfo v = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location);
                return v.LegalCopyright;
            }
        }

        public static void SendError(Exception ex, string ClassName, string SubName, bool Fatal)
        {
            string msg = "";
            // If reading the version or OS lines throws, the report still goes on with the error
            // details below.
            try
            {
                msg += "G-Mapper version : " + version + Environment.NewLine + Environment.NewLine;
                msg += "Windows version : " + Environment.OSVersion.ToString() + Environment.NewLine;

            }
            catch (Exception)
            {}

            msg += "Error in : " + ClassName + " " + SubName + Environment.NewLine + Environment.NewLine;
            msg += "Exception  : " + Environment.NewLine + ex.ToString() + Environment.NewLine + Environment.NewLine;
            // Only one level of InnerException gets its own section.
            if (ex.InnerException != null)
            {
                msg += "Inner exception  : " + Environment.NewLine + ex.InnerException.ToString();
            }

            ErrorReport err = new ErrorReport();
            err.errorMessage = msg;
            // ShowDialog blocks until the user dismisses the report, after which the form is
            // closed and disposed.
            err.ShowDialog();
            err.Close();
            err.Dispose();
        }
    }
}
