/*
 * Creates, upgrades and queries the local SQLite store behind the indexer. InitialiseDatabase is
 * the entry point: it first makes sure the base tables and a single tbl_System row exist, then
 * applies numbered schema upgrades. Each upgrade step stamps the stored version, so later starts
 * skip it. The remaining methods read or write the single tbl_System row or query tbl_Spider_Urls
 * through connections from the indexer's shared CreateDatabase. Progress messages go out through
 * the Notify event.
 */
using System;
using System.Data.SQLite;
using System.Data;
using System.Data.Common;
using System.IO;
using xml.core;
using Microsoft.Practices.EnterpriseLibrary.Data;
using xml.indexer.Connection;
using XML_Windows.data;

namespace XML_Windows
{
    class DAL
    {

        /// <summary>
        /// Raised with short progress text during initialisation, upgrades and backups; with no
        /// subscribers the messages are dropped.
        /// </summary>
        public event NotifyEvent Notify;

        /// <summary>
        /// File path of the database, used here only as the source file that backups copy.
        /// </summary>
        string Path = Helpers.AppDataPath + "\\data.sqllite";

        private void doNotify(String notification)
        {
            if (Notify != null)
            {
                Notify(notification);
            }
        }

        public void InitialiseDatabase()
        {
            // The short sleeps after each message leave subscribers time to show it before the
            // next step starts.
            doNotify("Initialising database");System.Threading.Thread.Sleep(250);
            // Must run before doUpgrades, because the upgrade steps read and write tbl_System,
            // which is created and seeded here.
            CheckCreateTables();
            doNotify("Checking upgrades");System.Threading.Thread.Sleep(250);
            doUpgrades();
        }
        public void setConfig()
        {
        }

        /// <summary>
        /// Returns the SessionGuid of the newest tbl_Spider_Urls row for the map, or "" when the
        /// query yields no row.
        /// </summary>
        public String getLastSession(long mapId)
        {
            Database db = xml.indexer.Connection.DAL.CreateDatabase();
            string sql = "SELECT SessionGuid FROM tbl_Spider_Urls WHERE MapId = @MapID AND DateAdded = (SELECT MAX(DateAdded) FROM tbl_Spider_Urls WHERE MapId = @MapID) LIMIT 1";
            System.Data.Common.DbCommand cmd = db.GetSqlStringCommand(sql);
            db.AddInParameter(cmd, "@MapId", DbType.Int64, mapId);
            Object result = db.ExecuteScalar(cmd);
            if (result == null)
            {
                return "";
            }
            else
            {
                return result.ToString();
            }
        }

        /// <summary>
        /// If the Instance value does not parse as a GUID, TryParse leaves newId as Guid.Empty and
        /// that is returned.
        /// </summary>
        public static Guid getInstance()
        {
            Guid newId;
            Guid.TryParse((string)xml.indexer.Connection.DAL.CreateDatabase().ExecuteScalar(CommandType.Text, "SELECT Instance FROM tbl_System"),out newId);  
            return newId ;
        }

        public static bool hasUrls()
        {
            // True only for more than ten rows: with ten or fewer rows, or an empty table, the
            // result is false.
            if((Int64)xml.indexer.Connection.DAL.CreateDatabase().ExecuteScalar(CommandType.Text, "SELECT Count(*) FROM tbl_Spider_Urls") > 10)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Any exception, such as the null result from ToString when tbl_System has no row, yields
        /// 1. A value that does not parse makes TryParse set version to 0, so 0 is returned.
        /// </summary>
        public Int64 getVersion()
        {
            Database db = xml.indexer.Connection.DAL.CreateDatabase();
            Int64 version=1;
            try
            {
                Int64.TryParse(db.ExecuteScalar(CommandType.Text, "SELECT Version FROM tbl_System").ToString(), out version);
                return version;
            }
            catch (Exception)
            {
                return 1;
            }
        }
        public void updateVersion(Int64 version)
        {
            Database db = xml.indexer.Connection.DAL.CreateDatabase();
            // Applies to every row of tbl_System, which CheckCreateTables keeps at a single row.
            string sql = "UPDATE tbl_System SET [Version] = " + version.ToString();
            db.ExecuteNonQuery(CommandType.Text, sql);
        }

        public void RegisterEmail(string Email)
        {
            Database db = xml.indexer.Connection.DAL.CreateDatabase();
            string sql = "UPDATE tbl_System SET [RegisteredEmail] = @Email";
            System.Data.Common.DbCommand cmd = db.GetSqlStringCommand(sql);
            db.AddInParameter(cmd, "@Email", DbType.String, Email);
            db.ExecuteNonQuery(cmd);
        }

        public bool hasRegisteredEmail()
        {
            Database db = xml.indexer.Connection.DAL.CreateDatabase();
            string sql = "SELECT RegisteredEmail FROM tbl_System";
            // A NULL column comes back as DBNull, whose ToString is empty, so an unset email reads
            // as not registered.
            if (String.IsNullOrWhiteSpace(db.ExecuteScalar(CommandType.Text, sql).ToString()))
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        #region BackUp methods        
        public void backup(String destination) {
            // File.Copy without overwrite throws if the destination already exists.
            File.Copy(Path, destination);
        }

        /// <summary>
        /// Always returns true, so the caller's backupDone flag is set after the first copy.
        /// </summary>
        private bool doBackup()
        {
            doNotify("Making backup");
            // The name is unique only to the second, on a 24-hour clock.
            string BackupPath =  Helpers.AppDataPath + "\\bak_" + DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss") + ".sqllite";
            backup(BackupPath);
            return true;
        }
        #endregion

        private void doUpgrades()
        {
            // Each step is guarded by the version read once at the start, so a database at version
            // 1 runs steps 2 and 3 in order within the same call.
            string SQL ="";
            bool backupDone = false;

            //Get data variables
            Database db = xml.indexer.Connection.DAL.CreateDatabase();
            
            //check current version of manager files
            Int64 currentVersion = getVersion();
            //Create backup file
            if (currentVersion < 1)
            {
                //Create backup file
                if (!backupDone)
                {
                    // backupDone limits a run to at most one backup, taken before the first step
                    // that changes the schema.
                    backupDone = doBackup();
                }
                doNotify("Applying update 1");
                // CheckCreateTables creates tbl_Maps first, so this statement only has an effect
                // if that table is missing.
                SQL = @"CREATE TABLE IF NOT EXISTS [tbl_Maps](
	                        [MapId] INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT
	                    
                        );";
                db.ExecuteNonQuery(CommandType.Text, SQL);
                // updateVersion runs only after the statement succeeds, so if a step throws, the
                // stored version stays lower and the step runs again on the next start.
                updateVersion(1);
            }
            if (currentVersion < 2)
            {
                //Create backup file
                if (!backupDone)
                {
                    backupDone = doBackup();
                }
                doNotify("Applying update 2");
                // The composite primary key allows each Parent and Child pair only once.
                SQL = @"CREATE TABLE IF NOT EXISTS [tbl_Relationships](
                            SessionGuid [varchar](36),
                            [MapId] [int] NOT NULL,
                            [Parent] [GUID] NOT NULL , 
                            [Child] [GUID] NOT NULL,
	                        DateAdded [varchar](20) DEFAULT CURRENT_TIMESTAMP,
                            DateUpdated [varchar](20) DEFAULT CURRENT_TIMESTAMP,
                            Deleted [bit],
                            PRIMARY KEY(Parent,Child)
                        ); ";
                db.ExecuteNonQuery(CommandType.Text, SQL);
                updateVersion(2);
            }
            if (currentVersion < 3)
            {
                //Create backup file
                if (!backupDone)
                {
                    backupDone = doBackup();
                }
                doNotify("Applying update 3");
                // SQLite raises an error when adding a column that already exists, so this step
                // depends on the version stamp to run only once.
                SQL = @"ALTER TABLE [tbl_System] 
                            ADD RegisteredEmail [varchar](256) ";
                db.ExecuteNonQuery(CommandType.Text, SQL);
                updateVersion(3);
            }
        }

  

        /// <summary>
        /// Creates the system, map and URL tables if they are absent and brings tbl_System to
        /// exactly one row.
        /// </summary>
        private void CheckCreateTables()
        {
            //Get data variables
            Database db = xml.indexer.Connection.DAL.CreateDatabase();

            //create the system table
            string SQL = @"CREATE TABLE IF NOT EXISTS [tbl_System] (
                               [version]  INTEGER DEFAULT 0,
                               [Instance] VarChar (36)  NULL,
                               [MaxUrlId] INTEGER DEFAULT 0,
                               [Settings] Text  NULL
                             )";
            db.ExecuteNonQuery(CommandType.Text, SQL);

            //populate 
            SQL = "SELECT COUNT (*) FROM [tbl_System]";
            // COUNT(*) comes back from SQLite as a 64-bit integer, hence the Int64 cast.
            Int64 result  = (Int64) db.ExecuteScalar(CommandType.Text, SQL);

            if (result == 0)
            {
                // A new database starts at version 1 with a fresh instance GUID, so its first
                // doUpgrades skips step 1 and applies steps 2 and 3.
                SQL = @"INSERT INTO [tbl_System] 
                                ( [Version], [Instance], [Settings] )
                        VALUES  ( 1,  '" + Guid.NewGuid().ToString() + @"'  , '')";
                db.ExecuteNonQuery(CommandType.Text, SQL);
            }
            else if (result > 1)
            {
                //remove extra rows
                SQL = "DELETE FROM tbl_system WHERE Instance <> (SELECT [INSTANCE] FROM tbl_System LIMIT 1)";
                db.ExecuteNonQuery(CommandType.Text, SQL);
            }

            // MapId as INTEGER PRIMARY KEY is SQLite's rowid alias, so inserts without a MapId get
            // one assigned.
            SQL = @"CREATE TABLE IF NOT EXISTS [tbl_Maps] (
	                        [MapId] INTEGER PRIMARY KEY ,
                              [MapGuid] varchar(36) NULL,
	                        [Root] [varchar](255)   NULL,
	                        [UserId] varchar(36) NULL,
	                        [MapName] [varchar](50) NULL,
	                        [DateIndexed] [varchar](50) NULL,
	                        [DateAdded] [varchar](50)  DEFAULT CURRENT_TIMESTAMP,
	                        [settings] [text] NULL,
	                        [DateUpdated] [varchar](50)  DEFAULT CURRENT_TIMESTAMP,
	                        [Deleted] [bit] DEFAULT 0
                        )";
            db.ExecuteNonQuery(CommandType.Text, SQL);

            // Url and parent ids are stored as 36-character strings, and the date columns are text
            // defaulted to the current timestamp.
            SQL = @"CREATE TABLE IF NOT EXISTS [tbl_Spider_Urls]
                        (
                            [SessionGuid] [varchar](36) NULL,
	                        [UrlId]  [varchar](36)  ,
	                        [ParentId]   [varchar](36) ,
	                        [MapId] [int]  NULL,
	                        [UrlTypeId] [int]  NULL,
	                        [PageUrl] [nvarchar](512)  NULL,
	                        [Exclude] [bit] NULL,
	                        [Frequency] [varchar](12)  DEFAULT 'default',
	                        [Priority] [varchar](7)   DEFAULT 'default',
	                        [DateModified] [varchar](50) NULL,
	                        [ManualDate] [bit] NULL,
	                        [PageTitle] [nvarchar](255) NULL,
	                        [PageDescription] [nvarchar](512) NULL,
	                        [PageAuthor] [nvarchar](255) NULL,
	                        [GeoLocation] [nvarchar](255) NULL,
	                        [License] [nvarchar](255) NULL,
	                        [FileSize] [int] NULL,
	                        [ManualMeta] [bit] NULL,
	                        [StatusId] [int] NULL,
	                        [DateDownloaded] [varchar](50) NULL,
	                        [ErrorMessage] [nvarchar](128) NULL,
	                        [JobStatus] [int] NULL,
	                        [DateAdded] [varchar](50)  DEFAULT CURRENT_TIMESTAMP,
	                        [DateUpdated] [varchar](50)  DEFAULT CURRENT_TIMESTAMP,
	                        [Depth] [int]  NULL
                        )";
            db.ExecuteNonQuery(CommandType.Text, SQL);
        }
    }
}
