/*
 * Keeps a site crawler's data in a local SQLite file and exposes it as one class of SQL methods.
 * Each method builds an IDbCommand through the shared DataBase object, binds values with
 * addInParameter and runs it as a scalar, non-query or reader call. InitialiseDatabase has to run
 * before the rest, because it creates the tables and leaves exactly one tbl_System row, and
 * several readers of that row throw when it is missing. Page and image rows carry the SessionGuid
 * of their last write, and the soft-delete methods mark rows whose session differs. Those marks
 * are only correct after the current crawl has added or updated every row it found. Grid screens
 * load DataSets whose edited rows go back through saveDataSet and touch only the User*, Exclude,
 * Frequency and Priority columns, so a re-crawl leaves those edits in place.
 */
using xml.core;
using System; using System.Data;  using System.Collections.Generic;
using System.IO; using System.Reflection;
using System.Net; using System.Web.Security;
using xml.core.lorvotiaLegacy.data;
using xml.core.Url;
using System.Security.Cryptography;
using System.Net.Http;
using Newtonsoft.Json;
using xml.core.Maps;
using System.Xml.Serialization;

namespace XML_Windows.data
{
    /// <summary>
    /// Data access for the crawler's local SQLite file: schema creation, crawl writes for pages,
    /// images and links, grid editing, export reads and saved site settings. Most statements are
    /// built fresh on each call, but strCommandtext is a field that CheckCreateTables uses.
    /// </summary>
    class DAL : ORM
    {
        /// <summary>
        /// File that backup copies. The name is joined with a backslash, so this is a Windows path
        /// under Helpers.AppDataPath.
        /// </summary>
        string Path = Helpers.AppDataPath + "\\data_v3-1.sqllite";

        /// <summary>
        /// Single shared database object. Every method in the class gets its commands and
        /// parameters from it.
        /// </summary>
        DataBase db = new DataBase(new ProviderSQLite());
      

        /// <summary>
        /// Shared SQL text. CheckCreateTables leaves its last statement here.
        /// </summary>
        string strCommandtext;
        #region "housekeeping"

        /// <summary>
        /// Raised only through doNotify, with progress text from InitialiseDatabase and doBackup.
        /// </summary>
        public event  NotifyEvent Notify;

        /// <summary>
        /// Sends a progress message to subscribers.
        /// </summary>
        private void doNotify(string notification)
        {
            // With no subscribers the event is null, so without this check a call made before
            // anyone subscribes would throw NullReferenceException.
            if (Notify != null)
            {
                Notify(notification);

            }

        }
        /// <summary>
        /// Runs the steps in a fixed order. CheckCreateTables creates tbl_System and its row before
        /// doUpgrades calls getVersion, which reads that row. With the two 250 ms sleeps, this
        /// method blocks its caller for at least half a second.
        /// </summary>
        public void InitialiseDatabase()
        {
            doNotify("Initialising database");
            // Blocks the calling thread for 250 ms after the notification is raised.
            System.Threading.Thread.Sleep(250);
            CheckCreateTables();

            doNotify("Checking upgrades");
            System.Threading.Thread.Sleep(250);
            doUpgrades();

        }

        public void setConfig()
        {


        }

        /// <summary>
        /// Returns the session of a map's newest crawl, or an empty string if no row matches.
        /// </summary>
        public String getLastSession(long mapId)
        {
            // The subquery finds the newest DateAdded for the map, and the outer query returns a
            // session stamped with that time. When several rows share that exact time, LIMIT 1
            // returns one of them and SQLite picks which one. Both uses of @MapID bind to the same
            // parameter.
            string strSQL = "SELECT SessionGuid FROM tbl_Spider_Urls WHERE MapId = @MapID " +
                                   "AND DateAdded = (SELECT MAX(DateAdded) FROM tbl_Spider_Urls WHERE MapId = @MapID) LIMIT 1";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, mapId);

            // executeScalar gives null when no row matches, which becomes the empty string below.
            // A matching row whose SessionGuid is NULL comes back as DBNull, and DBNull.ToString()
            // is also the empty string, so callers can't tell the two cases apart.
            object result = db.executeScalar(cmd);
            if (result == null)
            {
                return "";
            }

            return result.ToString();
        }
    
        /// <summary>
        /// Reads the Instance guid written by CheckCreateTables.
        /// </summary>
        public Guid getInstance()
        {
            string strSQL = "SELECT Instance FROM tbl_System";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);

            Guid result;
            // A missing row gives a null string, and text that isn't a guid fails to parse. In
            // both cases TryParse returns false and result stays Guid.Empty, so this method never
            // throws on bad data.
            Guid.TryParse((string)db.executeScalar(cmd), out result);

            return result;

           
        }

        /// <summary>
        /// Reports whether the crawl table holds more than ten rows, counted across all maps.
        /// </summary>
        public bool hasUrls()
        {
            string strCommandtext = "SELECT Count(*) FROM tbl_Spider_Urls";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strCommandtext);

            // The cast needs SQLite's COUNT to come back as Int64. The threshold is strict: 10
            // rows give false and 11 rows give true.
            if((long)db.executeScalar(cmd) > 10)
            {
                return true;
            }
            else
            {
                return false;
            }

        }

      
        
        /// <summary>
        /// Returns the schema version stored in tbl_System, with 1 as the fallback.
        /// </summary>
        public long getVersion()
        {
            string strSQL = "SELECT Version FROM tbl_System";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            long result = 1;
            try
            {
                // If there is no row, executeScalar returns null and ToString throws, so the catch
                // returns 1. If the value is present but not numeric (a NULL becomes ""), TryParse
                // sets result to 0 and 0 is returned, not 1.
                long.TryParse(db.executeScalar(cmd).ToString(), out result);
                return result;
            }
            catch (Exception)
            {

                return 1;
            }
        }

        /// <summary>
        /// Has no WHERE clause, so it sets Version on every tbl_System row. CheckCreateTables keeps
        /// that table to a single row. SQLite matches [Version] to the declared [version] column
        /// because identifiers ignore case.
        /// </summary>
        public void updateVersion(long version)
        {
            string strSQL = "UPDATE tbl_System SET [Version] = " + version.ToString();
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.executeNonQuery(cmd);
        }

        /// <summary>
        /// Has no WHERE clause, so every tbl_System row gets the address. CheckCreateTables keeps
        /// that table to one row.
        /// </summary>
        public void RegisterEmail(string Email)
        {
            string strSQL = "UPDATE tbl_System SET [RegisteredEmail] = @Email";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@Email", System.Data.DbType.String, Email);
            db.executeNonQuery(cmd);

        }

        /// <summary>
        /// Reports whether tbl_System holds a non-blank RegisteredEmail.
        /// </summary>
        public bool hasRegisteredEmail()
        {
            string strSQL = "SELECT RegisteredEmail FROM tbl_System";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            // A NULL column comes back as DBNull, whose ToString is "", so an address that was
            // never set counts as not registered. With no tbl_System row at all, executeScalar
            // returns null and ToString throws, so InitialiseDatabase must have run first.
            if(String.IsNullOrWhiteSpace(db.executeScalar(cmd).ToString()))
            {
                return false;
            }
            else
            {
                return true;
            }

        }

        

        /// <summary>
        /// File.Copy is called without overwrite, so it throws IOException if destination already
        /// exists. Any copy failure reaches the caller as an exception.
        /// </summary>
        public void backup(String destination)
        {
            System.IO.File.Copy(Path
, destination);
        }

        /// <summary>
        /// Copies the database to a timestamped file next to it and returns true. Failures come out
        /// of backup as exceptions, not as a false result.
        /// </summary>
        bool doBackup()

        {
            doNotify("Making backup");
            // Builds the name as bak_ followed by year, month, day, hour, minute and second joined
            // by dashes, with the .sqllite extension.
            string destination = Helpers.AppDataPath + "\\bak_" + DateTime.Now.ToString("yyyy-MM-dd-hh-mm-ss")+ ".sqllite";

            

            backup(destination);

            return true;
        }


        void doUpgrades()

        {
            long currentVersion =  getVersion();

           
        }
        /// <summary>
        /// Every CREATE uses IF NOT EXISTS, so running this again on an existing file does nothing
        /// to those tables. A column added to a definition here won't appear in a database that
        /// already has the table. The method ends by making sure tbl_System holds exactly one row.
        /// </summary>
        void CheckCreateTables()
        {
            // Image rows found on pages. There is no primary key, so nothing in the schema stops
            // two rows with the same ImageId. Updates and the grid save find rows by ImageId, and
            // PageId links to the UrlId of the page in tbl_Spider_Urls.
            strCommandtext = @"CREATE TABLE IF NOT EXISTS  [tbl_Images] (
								[PageId]	varchar(36),
								[ImageId]	varchar(36),
								[isInternal]	bit,
								[SessionGuid]	varchar(36),
								[CreatingSession]	nvarchar(36),
								[MapId]	int,
								[Url]	nvarchar(512),
								[Exclude]	bit,
								[DateModified]	varchar(50),
								[ImageTitle]	nvarchar(255),
								[ImageAlt]	nvarchar(512),
								[ImageLocation]	nvarchar(256),
								[UserImageTitle]	nvarchar(255),
								[userImageAlt]	nvarchar(255),
								[userImageLocation]	nvarchar(255),
								[UserImageLicence]	nvarchar(255),
								[ResponseCode]	int,
								[ResponseDescription]	nvarchar(256),
								[DateAdded]	NUMERIC DEFAULT CURRENT_TIMESTAMP,
								[DateUpdated]	NUMERIC DEFAULT CURRENT_TIMESTAMP,
								[StatusId]	BLOB,
								[isSitemap]	bit,
								[isDeleted]	bit DEFAULT 0)";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strCommandtext);
            db.executeNonQuery(cmd);

            // MapId is declared INTEGER PRIMARY KEY, which makes it SQLite's rowid, so the value
            // is assigned on insert. xml_AddMap reads it back through MapGuid.
            strCommandtext = @"CREATE TABLE IF NOT EXISTS  [tbl_Maps] (
								[MapId] INTEGER PRIMARY KEY ,
								[MapGuid] varchar(36) NULL,
								[Root] [varchar](255)   NULL,
								[UserId] varchar(36) NULL,
								[MapName] [varchar](50) NULL,
								[DateIndexed] [varchar](50) NULL,
								[DateAdded] [varchar](50)  DEFAULT CURRENT_TIMESTAMP,
								[settings] [text] NULL,
								[DateUpdated] [varchar](50)  DEFAULT CURRENT_TIMESTAMP,
								[Deleted] [bit] DEFAULT 0)";
            cmd = db.createCommand(System.Data.CommandType.Text, strCommandtext);
            db.executeNonQuery(cmd);

            // The primary key is the (Parent, Child) pair. That is why the INSERT OR REPLACE in
            // xml_RelationshipsUpdate leaves one row per link, and MapId is not part of the key.
            strCommandtext = @"CREATE TABLE IF NOT EXISTS  [tbl_Relationships](
								SessionGuid[varchar](36),
								[MapId][int] NOT NULL,
								[Parent] [GUID] NmOT NULL,
								[Child] [GUID] NOT NULL,
								DateAdded[varchar](20) DEFAULT CURRENT_TIMESTAMP,
								DateUpdated[varchar](20) DEFAULT CURRENT_TIMESTAMP,
								Deleted[bit],
								PRIMARY KEY(Parent, Child))";
            cmd = db.createCommand(System.Data.CommandType.Text, strCommandtext);
            db.executeNonQuery(cmd);

            // One row per crawled URL, found by UrlId. There is no primary key. The User* columns
            // hold grid edits, kept apart from the crawled values that the update methods
            // overwrite. Frequency and Priority start as the text 'default'.
            strCommandtext = @"CREATE TABLE IF NOT EXISTS  [tbl_Spider_Urls] (
								[UrlId]	varchar(36),
								[UrlTypeId]	INTEGER,
								[isInternal]	bit,
								[SessionGuid]	varchar(36),
								[CreatingSession]	nvarchar(36),
								[MapId]	int,
								[PageUrl]	nvarchar(512),
								[FileSize]	INTEGER,
								[Exclude]	bit,
								[Frequency]	varchar(12) DEFAULT 'default',
								[Priority]	varchar(7) DEFAULT 'default',
								[PageModified]	varchar(50),
								[ManualDate]	bit,
								[PageTitle]	nvarchar(255),
								[PageDescription]	nvarchar(512),
								[PageKeywords]	NUMERIC,
								[PageAuthor]	nvarchar(255),
								[PageH1]	nvarchar(256),
								[PageH2]	nvarchar(256),
								[GeoLocation]	nvarchar(256),
								[UserPageModified]	varchar(50),
								[UserPageTitle]	nVarChar(255),
								[UserPageDescription]	nvarChar(255),
								[UserPageAuthor]	nvarChar(255),
								[ResponseCode]	int,
								[ResponseDescription]	nvarchar(256),
								[ManualMeta]	INTEGER,
								[DateAdded]	NUMERIC DEFAULT CURRENT_TIMESTAMP,
								[DateUpdated]	NUMERIC DEFAULT CURRENT_TIMESTAMP,
								[StatusId]	BLOB,
								[isSitemap]	bit,
								[isDeleted]	bit DEFAULT 0)";
            cmd = db.createCommand(System.Data.CommandType.Text, strCommandtext);
            db.executeNonQuery(cmd);



            // Settings row for the whole installation: version, instance guid and registered
            // email. The code below keeps it to a single row.
            strCommandtext = @"CREATE TABLE IF NOT EXISTS  [tbl_System] (
                               [version]  INTEGER DEFAULT 0,
                               [Instance] VarChar (36)  NULL,
                               [MaxUrlId] INTEGER DEFAULT 0,
                               [Settings] Text  NULL
                             , RegisteredEmail [varchar](256))";
            cmd = db.createCommand(System.Data.CommandType.Text, strCommandtext);
            db.executeNonQuery(cmd);

            strCommandtext = "SELECT COUNT (*) FROM [tbl_System]";
            cmd = db.createCommand(System.Data.CommandType.Text, strCommandtext);
            // The (long) cast needs COUNT to come back from SQLite as Int64.
            long systemCount = (long)db.executeScalar(cmd);

            // On a new file, inserts the one row with Version 1, a new Instance guid and empty
            // Settings. The guid is concatenated into the SQL, and Guid.ToString gives only hex
            // digits and dashes.
            if (systemCount == 0)
            {

                strCommandtext = @"INSERT INTO [tbl_System] 
                                ( [Version], [Instance], [Settings] )
                        VALUES  ( 1,  '" + Guid.NewGuid().ToString() + "'  , '')";
                cmd = db.createCommand(System.Data.CommandType.Text, strCommandtext);
                db.executeNonQuery(cmd);


            }
            else
            {
                // When there are extra rows, this keeps those that share the Instance of whichever
                // row LIMIT 1 returns. For example, instances A, B, A with A picked first leave
                // both A rows. Rows with a NULL Instance are also kept, because NULL <> value is
                // not true.
                if (systemCount > 1)
                {
                    strCommandtext = "DELETE FROM tbl_system WHERE Instance <> (SELECT [INSTANCE] FROM tbl_System LIMIT 1)";
                    cmd = db.createCommand(System.Data.CommandType.Text, strCommandtext);
                    db.executeNonQuery(cmd);
                }
            }



        }

        #endregion

        #region "scanning and spidering"
        /// <summary>
        /// Returns the instance guid as raw text, unlike getInstance. With no tbl_System row,
        /// executeScalar returns null and ToString throws.
        /// </summary>
        public string xml_GetInstanceId()
        {
            string strSQL = "SELECT Instance ";
            strSQL += " FROM tbl_System ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            return db.executeScalar(cmd).ToString();
        }

        /// <summary>
        /// Soft-deletes every relationship of the map not written by the given session. The
        /// guid is bound as-is, while xml_RelationshipsUpdate stores SessionGuid.ToString(), so
        /// this compares against the provider's binding of a Guid.
        /// </summary>
        public void xml_RelationshipsDelete(Guid SessionGuid, long mapId)
        {
            string strSQL = "";
            strSQL += " UPDATE tbl_Relationships SET deleted = 1 WHERE SessionGuid <> @SessionGuid AND MapId = @MapId ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            // A row whose SessionGuid is NULL is never matched, because NULL <> value is not true,
            // so such rows keep their deleted value.
            db.addInParameter(cmd, "@SessionGuid", System.Data.DbType.String, SessionGuid);
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, mapId);
            db.executeNonQuery(cmd);
        }

        /// <summary>
        /// Stores one parent-to-child link for the current session with deleted cleared. Guids are
        /// bound as their ToString text.
        /// </summary>
        public void xml_RelationshipsUpdate(Guid SessionGuid, long mapId, Guid parent, Guid child)
        {
            string strSQL = "";
            // Because of the (Parent, Child) primary key, an existing link causes SQLite to delete
            // the old row and insert this one. The link takes the new session, map and DateAdded,
            // and DateUpdated falls back to its column default on the new row.
            strSQL += " INSERT OR REPLACE INTO tbl_Relationships (SessionGuid, MapId, Parent,Child, DateAdded, deleted) ";
            strSQL += " values (@SessionGuid, @MapId, @Parent,@Child, @DateAdded, 0)";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@SessionGuid", System.Data.DbType.String, SessionGuid.ToString());
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, mapId);
            db.addInParameter(cmd, "@Parent", System.Data.DbType.String, parent.ToString());
            db.addInParameter(cmd, "@Child", System.Data.DbType.String, child.ToString());
            // DateAdded is the local time of this call. It is not kept from the earlier row, so
            // after a recrawl it shows the last sighting, not the first.
            db.addInParameter(cmd, "@DateAdded", System.Data.DbType.DateTime, DateTime.Now);

            db.executeNonQuery(cmd);
        }



        /// <summary>
        /// Soft-deletes the map's pages that the given session has not written. xml_AddUrl,
        /// xml_UpdateUrlPart and xml_UpdateUrlFull each stamp SessionGuid, and the update methods
        /// also clear isDeleted, so this has to run after the crawl has touched every page it
        /// found.
        /// </summary>
        public void xml_UpdateUrlsDeleted(long MapId, Guid SessionGuid)
        {
            string strSQL = "";
            strSQL += "    UPDATE  tbl_Spider_Urls SET ";
            strSQL += "       isDeleted = true , DateUpdated = @DateUpdated  ";
            // The isDeleted = false test leaves rows that are already deleted alone, so their
            // DateUpdated keeps the time they were first marked. Rows where isDeleted or
            // SessionGuid is NULL don't match either.
            strSQL += "  WHERE MapId = @MapId AND SessionGuid <> @SessionGuid AND isDeleted = false ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@DateUpdated", System.Data.DbType.DateTime, DateTime.Now);
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, MapId);
            db.addInParameter(cmd, "@SessionGuid", System.Data.DbType.String, SessionGuid);

            db.executeNonQuery(cmd);


        }

        public void xml_PurgeOldUrlsOLD(long MapId)
        {
            string strSQL = "";


            // The limit is midnight at the start of the current local day. A call at 15:30
            // compares against 00:00 of the same day, so only rows last updated before today
            // qualify.
            DateTime limit = new DateTime(DateTime.Now.Year,DateTime.Now.Month, DateTime.Now.Day,0,0,0);

            strSQL = "  DELETE FROM  tbl_Spider_Urls ";
            strSQL += "  WHERE MapId = @MapId AND isDeleted = 99  AND  DateUpdated < @DateUpdated ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, MapId);
            db.addInParameter(cmd, "@DateUpdated", System.Data.DbType.DateTime, limit);


            db.executeNonQuery(cmd);
        }

        /// <summary>
        /// Lists the user's maps with Deleted = 0. Root is aliased StartUrl, and that is the name
        /// the column has in the rows passed to CreateEntityList.
        /// </summary>
        public List<MapSummary> xml_GetMapsSimple(string UserId)
        {
            string strSQL = "SELECT UserId, MapId, Root as StartUrl ";
            strSQL += " FROM tbl_Maps ";
            strSQL += " WHERE deleted = 0 AND UserId = @UserId";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId);

            using (IDataReader rd = db.executeReader(cmd))
            {
                return CreateEntityList<xml.core.Maps.MapSummary>(rd);
            }
                
        }


        /// <summary>
        /// Builds a MapUrl list of the map's rows that are not deleted, converting each column by
        /// hand.
        /// </summary>
        public List<MapUrl> xml_GetExistingUrlsOLD(long MapId)
        {
            string strSQL = "" +
               " SELECT UrlId, PageUrl, UrlTypeId  " +
               " FROM   tbl_Spider_Urls " +
               " WHERE isDeleted = false  AND  MapId =  @MapID ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, MapId);

            using (IDataReader rd = db.executeReader(cmd))
            {
                List<MapUrl> result = new List<MapUrl>();

                while (rd.Read())
                {
                    MapUrl url = new MapUrl();
                    // new Guid throws FormatException when UrlId is not guid text, for example an
                    // empty string from a NULL column.
                    url.UrlId = new Guid(rd["UrlId"].ToString());
                    // Convert.ToInt32 throws InvalidCastException on a NULL UrlTypeId. Any number
                    // that converts is cast to the enum even if the enum does not name it.
                    url.UrlTypeId = (UrlTypeId)Convert.ToInt32(rd["UrlTypeId"]);
                    url.PageUrl = rd["PageUrl"].ToString();
                    result.Add(url);
                }

                return result;
            }


        }

        /// <summary>
        /// Builds a lookup from lowercased page URL to UrlId for one map, so the crawler can choose
        /// between insert and update.
        /// </summary>
        public Dictionary<string,Guid> xml_GetExistingUrls(long MapId)
        {
            string strSQL = "";
            strSQL += " SELECT UrlId,  PageUrl  ";
            strSQL += " FROM   tbl_Spider_Urls ";
            // There is no isDeleted filter, so soft-deleted pages are found too. Updating one
            // through xml_UpdateUrlPart or xml_UpdateUrlFull sets isDeleted back to 0.
            strSQL += " WHERE   MapId =  @MapID ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, MapId);
            Dictionary<string,Guid> result = new Dictionary<string, Guid>();
            using (IDataReader rd = db.executeReader(cmd))
            {

               

                while (rd.Read())
                {
                   // Keys are lowercased, so two stored URLs that differ only in case, such as
                   // "/About" and "/about", give the same key. The second Add then throws
                   // ArgumentException. Callers must lowercase URLs before they look them up.
                   result.Add(rd["PageUrl"].ToString().ToLower(), new Guid(rd["UrlId"].ToString()));
                }

              
            }

            return result;
        }

        /// <summary>
        /// Builds a lookup of a map's existing images keyed by their page and URL, giving the
        /// ImageId, so an image already stored for a page can be updated instead of inserted again.
        /// </summary>
        public Dictionary<string,Guid> xml_GetExistingImages(long MapId)
        {
            string strSQL = "";
            strSQL += " SELECT PageId, Url, ImageId  ";
            strSQL += " FROM   tbl_Images ";
            strSQL += " WHERE   MapId =  @MapID ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, MapId);

            Dictionary<string, Guid> result = new Dictionary<string, Guid>();
            using (IDataReader rd = db.executeReader(cmd))
            {

                

                while (rd.Read())
                {
                    // The key is the lowercased PageId, a dash, then the lowercased image URL.
                    // PageId "abc" with Url "/Img.PNG" gives "abc-/img.png". A duplicate key, from
                    // the same image stored twice on a page, makes Add throw.
                    string key = rd["pageId"].ToString().ToLower() + "-" + rd["Url"].ToString().ToLower();
                    result.Add(key, new Guid(rd["ImageId"].ToString()));
                }

               
            }

            return result;
        }

        /// <summary>
        /// Inserts a newly found page and returns true when a row was written. Exclude, Frequency,
        /// Priority and the User* columns keep their defaults until the grid edits them.
        /// </summary>
        public bool xml_AddUrl(Guid sessionGUId, long MapId, pageUrlResponse Url)
        {
            string strSQL = @"    INSERT INTO  tbl_Spider_Urls ";
            strSQL += @"         (CreatingSession, SessionGuid, MapId, UrlId,   PageUrl , UrlTypeId,isSitemap, isInternal, PageModified ,PageTitle ,  ";
            strSQL += @"          PageDescription, PageKeywords, PageAuthor, PageH1, PageH2, FileSize, ResponseCode ,  dateAdded,dateUpdated) ";
            strSQL += @"    VALUES ";
            strSQL += @"         (@CreatingSession,  @SessionGuid, @MapId, @UrlId,  @PageUrl ,@UrlTypeId,@isSitemap, @isInternal, @PageModified ,@PageTitle , ";
            strSQL += @"         @PageDescription, @PageKeywords, @PageAuthor , @PageH1, @PageH2,  @FileSize, @ResponseCode,   @dateAdded,@dateUpdated  ) ; ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            // CreatingSession and SessionGuid both start as the current session. Later updates
            // change only SessionGuid, so CreatingSession keeps the crawl that first found the
            // page.
            db.addInParameter(cmd, "@CreatingSession", System.Data.DbType.String, sessionGUId);
            db.addInParameter(cmd, "@SessionGuid", System.Data.DbType.String, sessionGUId);
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, MapId);
            db.addInParameter(cmd, "@UrlId", System.Data.DbType.String, Url.pageId);
            db.addInParameter(cmd, "@PageUrl", System.Data.DbType.String, Url.Url);
            db.addInParameter(cmd, "@UrlTypeId", System.Data.DbType.Int64, Url.Type);
            db.addInParameter(cmd, "@isSitemap", System.Data.DbType.Boolean, Url.sitemap);
            db.addInParameter(cmd, "@isInternal", System.Data.DbType.Boolean, Url.isInternal);

            DateTime PageModified;
            // DateTime.TryParse uses the current culture. A null or unparsable DateModified is
            // stored as NULL, not as DateTime.MinValue.
            if (DateTime.TryParse(Url.DateModified, out PageModified))
            {
                db.addInParameter(cmd, "@PageModified", System.Data.DbType.DateTime, PageModified);
            }
            else
            {
                db.addInParameter(cmd, "@PageModified", System.Data.DbType.DateTime, DBNull.Value);
            }
            string bit = Url.getAttribute("title");
            Console.WriteLine(bit);
            db.addInParameter(cmd, "@PageTitle", System.Data.DbType.String, bit);
            db.addInParameter(cmd, "@PageDescription", System.Data.DbType.String, Url.getAttribute("description"));
            // PageKeywords has NUMERIC affinity. SQLite stores text that reads as a number as a
            // number and keeps any other text as text.
            db.addInParameter(cmd, "@PageKeywords", System.Data.DbType.String, Url.getAttribute("keywords"));
            db.addInParameter(cmd, "@PageAuthor", System.Data.DbType.String, Url.getAttribute("author"));
            db.addInParameter(cmd, "@PageH1", System.Data.DbType.String, Url.getAttribute("h1"));
            db.addInParameter(cmd, "@PageH2", System.Data.DbType.String, Url.getAttribute("h2"));
            db.addInParameter(cmd, "@FileSize", System.Data.DbType.Int64, Url.pageSize);
            db.addInParameter(cmd, "@ResponseCode", System.Data.DbType.Int64, Url.responseCode);

            // One captured time goes into both dateAdded and dateUpdated, so a new row starts with
            // the two equal.
            DateTime now = DateTime.Now;
            db.addInParameter(cmd, "@dateAdded", System.Data.DbType.DateTime, now);
            db.addInParameter(cmd, "@dateUpdated", System.Data.DbType.DateTime, now);

            return db.executeNonQuery(cmd) > 0;

        }

        /// <summary>
        /// Light refresh of a page already known. It restamps the session, isInternal,
        /// PageModified, ResponseCode and DateUpdated and clears isDeleted. Title, description,
        /// keywords, author, headings, FileSize and isSitemap keep their stored values. Returns
        /// false when no row has the UrlId.
        /// </summary>
        public bool xml_UpdateUrlPart(Guid sessionGUId, pageUrlResponse Url)
        {
            string strSQL = "";
            strSQL += "    UPDATE  tbl_Spider_Urls SET ";
            strSQL += "       SessionGuid = @SessionGuid, ";
            strSQL += "       isInternal = @isInternal, ";
            strSQL += "       PageModified = @PageModified  ,";
            strSQL += "       ResponseCode = @ResponseCode, ";
            strSQL += "       Dateupdated = @date,";
            strSQL += "       isDeleted = 0";
            strSQL += "  WHERE UrlId = @UrlId ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@SessionGuid", System.Data.DbType.String, sessionGUId);
            db.addInParameter(cmd, "@isInternal", System.Data.DbType.Boolean, Url.isInternal);

            DateTime PageModified;
            if (DateTime.TryParse(Url.DateModified, out PageModified))
            {
                db.addInParameter(cmd, "@PageModified", System.Data.DbType.DateTime, PageModified);
            }
            else
            {
                db.addInParameter(cmd, "@PageModified", System.Data.DbType.DateTime, DBNull.Value);
            }

            db.addInParameter(cmd, "@ResponseCode", System.Data.DbType.Int64, Url.responseCode);
            db.addInParameter(cmd, "@date", System.Data.DbType.DateTime, DateTime.Now);
            db.addInParameter(cmd, "@UrlId", System.Data.DbType.String, Url.pageId.ToString());

            return db.executeNonQuery(cmd) > 0;
        }

        /// <summary>
        /// Full refresh of a page already known. It also rewrites isSitemap, the meta attributes,
        /// the headings and FileSize. The User* columns, Exclude, Frequency and Priority are not in
        /// the SET list, so grid edits survive a recrawl.
        /// </summary>
        public bool xml_UpdateUrlFull(Guid sessionGUId, pageUrlResponse Url)
        {
            string strSQL = "";
            strSQL += "    UPDATE  tbl_Spider_Urls SET ";
            strSQL += "       SessionGuid = @SessionGuid, ";
            strSQL += "       isSitemap = @isSitemap, ";
            strSQL += "       isInternal = @isInternal, ";
            strSQL += "       PageModified = @PageModified  ,";
            strSQL += "       PageTitle = @PageTitle ,";
            strSQL += "       PageDescription = @PageDescription ,";
            strSQL += "       PageKeywords = @PageKeywords ,";
            strSQL += "       PageAuthor = @PageAuthor ,";
            strSQL += "       PageH1 = @PageH1 ,";
            strSQL += "       PageH2 = @PageH2 ,";
            strSQL += "       FileSize = @FileSize,";
            strSQL += "       ResponseCode = @ResponseCode, ";
            strSQL += "       Dateupdated = @date,";
            strSQL += "       isDeleted = 0";
            strSQL += "  WHERE UrlId = @UrlId ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@SessionGuid", System.Data.DbType.String, sessionGUId);
            db.addInParameter(cmd, "@isSitemap", System.Data.DbType.Boolean, Url.sitemap);
            db.addInParameter(cmd, "@isInternal", System.Data.DbType.Boolean, Url.isInternal);

            DateTime PageModified;
            if(DateTime.TryParse(Url.DateModified, out PageModified))
            {
                db.addInParameter(cmd, "@PageModified", System.Data.DbType.DateTime, PageModified);
            }
            else
            {
                db.addInParameter(cmd, "@PageModified", System.Data.DbType.DateTime, DBNull.Value);
            }
           
            db.addInParameter(cmd, "@PageTitle", System.Data.DbType.String, Url.getAttribute("title"));
            db.addInParameter(cmd, "@PageDescription", System.Data.DbType.String, Url.getAttribute("description"));
            db.addInParameter(cmd, "@PageKeywords", System.Data.DbType.String, Url.getAttribute("keywords"));
            db.addInParameter(cmd, "@PageAuthor", System.Data.DbType.String, Url.getAttribute("author"));
            db.addInParameter(cmd, "@PageH1", System.Data.DbType.String, Url.getAttribute("h1"));
            db.addInParameter(cmd, "@PageH2", System.Data.DbType.String, Url.getAttribute("h2"));
            db.addInParameter(cmd, "@FileSize", System.Data.DbType.Int64, Url.pageSize);
            db.addInParameter(cmd, "@ResponseCode", System.Data.DbType.Int64, Url.responseCode);
            db.addInParameter(cmd, "@date", System.Data.DbType.DateTime, DateTime.Now);
            db.addInParameter(cmd, "@UrlId", System.Data.DbType.String, Url.pageId.ToString());

            return db.executeNonQuery(cmd) > 0;
        }

        /// <summary>
        /// Inserts an image found on page ParentId and returns true when a row was written.
        /// DateAdded comes from the column default and isDeleted starts at 0.
        /// </summary>
        public bool xml_AddImage(long mapId, Guid SessionGuid, Guid ParentId, htmlimage image)
        {
            string strSQL = @"    INSERT INTO  tbl_Images ";
            strSQL += @"         ( PageId, ImageId,  isInternal, SessionGuid, CreatingSession, MapId, Url,  ImageTitle ,   ";
            strSQL += @"          ImageAlt, ResponseCode, ResponseDescription, isSitemap, DateUpdated) ";
            strSQL += @"    VALUES ";
            strSQL += @"         (@PageId, @ImageId,  @isInternal, @SessionGuid, @CreatingSession, @MapId, @Url,  @Title ,   ";
            strSQL += @"          @Alt, @ResponseCode, @ResponseDescription, @isSitemap, @DateUpdated) ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@PageId", System.Data.DbType.String, ParentId);
            // A new ImageId is made on every call, so inserting the same image twice gives two
            // rows. xml_GetExistingImages then throws on the duplicate key. Callers check that
            // lookup first and use xml_UpdateImage for images it already contains.
            db.addInParameter(cmd, "@ImageId", System.Data.DbType.String, Guid.NewGuid());
            db.addInParameter(cmd, "@isInternal", System.Data.DbType.Boolean, image.isInternal);
            db.addInParameter(cmd, "@SessionGuid", System.Data.DbType.String, SessionGuid);
            db.addInParameter(cmd, "@CreatingSession", System.Data.DbType.String, SessionGuid);
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, mapId);
            db.addInParameter(cmd, "@Url", System.Data.DbType.String, image.Url);
            db.addInParameter(cmd, "@Title", System.Data.DbType.String, image.title);
            db.addInParameter(cmd, "@Alt", System.Data.DbType.String, image.alt);
            db.addInParameter(cmd, "@ResponseCode", System.Data.DbType.Int32, image.responseCode);

            db.addInParameter(cmd, "@ResponseDescription", System.Data.DbType.String, image.responseDescription);

            db.addInParameter(cmd, "@isSitemap", System.Data.DbType.Boolean, image.sitemap);

            db.addInParameter(cmd, "@DateUpdated", System.Data.DbType.DateTime, DateTime.Now);


            return db.executeNonQuery(cmd) > 0;



        }

        /// <summary>
        /// Updates one image row found by ImageId alone. It restamps the session, sitemap and
        /// internal flags, title, alt and DateUpdated, and clears isDeleted. Url, response fields
        /// and user edits stay as they were.
        /// </summary>
        public bool xml_UpdateImage(long mapId, Guid SessionGuid, Guid ParentId, Guid ImageId, htmlimage image)
        {
            string strSQL = "";
            strSQL += "    UPDATE  tbl_Images SET ";
            strSQL += "       SessionGuid = @SessionGuid, ";
            strSQL += "       isSitemap = @isSitemap, ";
            strSQL += "       isInternal = @isInternal, ";
            strSQL += "       ImageTitle = @Title ,";
            strSQL += "       ImageAlt = @Alt ,";
            strSQL += "       Dateupdated = @date,";
            strSQL += "       isDeleted = 0";
            strSQL += "  WHERE ImageId = @ImageId ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@SessionGuid", System.Data.DbType.String, SessionGuid);
            db.addInParameter(cmd, "@isSitemap", System.Data.DbType.Boolean, image.sitemap);
            db.addInParameter(cmd, "@isInternal", System.Data.DbType.Boolean, image.isInternal);
            db.addInParameter(cmd, "@Title", System.Data.DbType.String, image.title);
            db.addInParameter(cmd, "@Alt", System.Data.DbType.String, image.alt);
            db.addInParameter(cmd, "@date", System.Data.DbType.DateTime, DateTime.Now);
            db.addInParameter(cmd, "@ImageId", System.Data.DbType.String, ImageId);

            return db.executeNonQuery(cmd) > 0;
        }
        #endregion

        #region "Interface and Editing"

       

        /// <summary>
        /// Loads the map's internal sitemap pages with UrlTypeId 1 and a response below 300,
        /// ordered by URL, into a DataSet for grid editing. The table is named tbl_Spider_Urls.
        /// </summary>
        internal DataSet GetPages(long MapID)
        {
            string strSQL = " SELECT * ";
            strSQL += "  FROM tbl_Spider_Urls ";
            strSQL += " WHERE  tbl_Spider_Urls.MapId =  @MapId AND isSitemap = 1 AND  tbl_Spider_Urls.UrlTypeId = 1 AND tbl_Spider_Urls.isInternal = true AND ";
            strSQL += "         tbl_Spider_Urls.ResponseCode < 300 ";
            strSQL += " ORDER BY PageUrl ASC";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int32, MapID);
            using (IDataReader rd = db.executeReader(cmd))
            {
                // The reader's schema builds typed columns before loading. Each column takes its
                // .NET type, uniqueness, null rule and auto-increment flag from the database, not
                // from types guessed from the data.
                DataTable schemaTable = rd.GetSchemaTable();
                DataTable dataTable = new DataTable();
                List<DataColumn> pk = new List<DataColumn>();

                // When the provider returns no schema, the table starts with no columns and Load
                // below creates them from the reader.
                if (schemaTable != null)
                {
                    foreach (DataRow dataRow in schemaTable.Rows)
                    {
                        DataColumn dataColumn = new DataColumn(Convert.ToString(dataRow["ColumnName"]), (Type)dataRow["DataType"]);
                        dataColumn.Unique = (bool)dataRow["IsUnique"];
                        dataColumn.AllowDBNull = (bool)dataRow["AllowDBNull"];
                        dataColumn.AutoIncrement = (bool)dataRow["IsAutoIncrement"];
                        pk.Add(dataColumn);
                        dataTable.Columns.Add(dataColumn);
                    }
                }

                // Load matches reader columns to the columns defined above by name. Loaded rows
                // have the Unchanged state, so only grid edits mark rows Modified for UpdateUrls.
                dataTable.Load(rd);
                DataSet ds = new DataSet { Tables = { dataTable } };
                ds.Tables[0].TableName = "tbl_Spider_Urls";

                return ds;
            }

        }

        public DataSet GetImages(long MapID)
        {
            // The inner join drops images whose page row is missing. PageImage joins the page URL
            // and the image URL with a newline (CHAR(10)), for example "/p" and "/i.png" give "/p"
            // then "/i.png" on the next line. Sorting on it groups each page's images together.
            string strSQL = " SELECT tbl_Images.*, tbl_Spider_Urls.PageUrl || CHAR(10) || tbl_Images.Url as PageImage";
            strSQL += " FROM tbl_Images INNER JOIN tbl_Spider_Urls ON tbl_Images.PageId = tbl_Spider_Urls.UrlId ";
            strSQL += " WHERE tbl_Spider_Urls.MapId =  @MapID AND tbl_Images.isSitemap = true ";
            strSQL += " ORDER BY PageImage";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int32, MapID);
           
            DataTable results = new DataTable();
            using (IDataReader rd = db.executeReader(cmd))
            {
               results.Load(rd);
            };
            DataSet ds = new DataSet { Tables = { results } };
            ds.Tables[0].TableName = "tbl_Spider_Urls";

            DataColumnCollection columns = ds.Tables[0].Columns;
            // DefaultValue applies only to rows added to the table later. Loaded rows with NULL
            // title, alt or location stay DBNull.
            columns["ImageTitle"].DefaultValue = "";
            columns["ImageAlt"].DefaultValue = "";
            columns["ImageLocation"].DefaultValue = "";

            return ds;
        }

        /// <summary>
        /// Broken links with a response code of 400 or more, each paired with every page that links
        /// to it, so one bad URL can appear once for each parent.
        /// </summary>
        internal DataSet getErrors(long MapID)
        {
            string strSQL = " SELECT tbl_Spider_Urls.*, Parent.PageUrl  as ParentUrl";
            // The second join to tbl_Spider_Urls, aliased Parent, gives the linking page's URL.
            // There is no filter on tbl_Relationships.Deleted, so soft-deleted links still produce
            // rows.
            strSQL += " FROM  tbl_Spider_Urls INNER JOIN tbl_Relationships ON tbl_Spider_Urls.UrlId = tbl_Relationships.child ";
            strSQL += "       INNER JOIN tbl_Spider_Urls as Parent ON tbl_Relationships.Parent = Parent.UrlId  ";
            strSQL += " WHERE  tbl_Spider_Urls.MapId =  @MapID  ";
            strSQL += "     AND tbl_Spider_Urls.ResponseCode >= 400  ";
            strSQL += " ORDER BY ParentUrl";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, MapID);
           
            DataTable results = new DataTable();
            using (IDataReader rd = db.executeReader(cmd))
            {
                results.Load(rd);
            };
            DataSet ds = new DataSet { Tables = { results } };
            ds.Tables[0].TableName = "tbl_Spider_Urls";

            return ds;
        }

        /// <summary>
        /// Lists the pages and other linked URLs of types 1 and 3 under one parent whose response
        /// is 300 or above. Unlike the overload above, this takes in redirects as well as errors.
        /// </summary>
        internal DataSet getErrors(long MapID, String ParentId)
        {
            string strSQL = " SELECT tbl_Spider_Urls.*";
            strSQL += " FROM  tbl_Relationships INNER JOIN tbl_Spider_Urls ON  tbl_Relationships.Child = tbl_Spider_Urls.UrlId ";
            // Parent holds Guid.ToString() text. SQLite compares text case-sensitively by default,
            // so ParentId has to be in that same lowercase hyphenated form to match.
            strSQL += " WHERE  tbl_Spider_Urls.MapId =  @MapID AND  tbl_Relationships.Parent = @ParentId AND tbl_Spider_Urls.UrlTypeId IN (1, 3) ";
            strSQL += "     AND tbl_Spider_Urls.ResponseCode >= 300    ";
            strSQL += " ORDER BY tbl_Spider_Urls.PageUrl";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, MapID);
            db.addInParameter(cmd, "@ParentId", System.Data.DbType.String, ParentId);

            DataTable results = new DataTable();
            using (IDataReader rd = db.executeReader(cmd))
            {
                results.Load(rd);
            };
            DataSet ds = new DataSet { Tables = { results } };
            ds.Tables[0].TableName = "tbl_Spider_Urls";

            return ds;
        }

        /// <summary>
        /// Writes grid edits of images back to tbl_Images. Only Exclude and the three user columns
        /// change, and ImageID picks the row.
        /// </summary>
        internal void UpdateImages(DataSet ds)
        {
            string update;
           


            update = "UPDATE tbl_Images SET";
            update += "     Exclude = @Exclude,";
            update += "     UserImageTitle =  @UserImageTitle  , ";
            update += "     UserImageAlt =  @UserImageAlt ,";
            update += "     UserImageLocation = @UserImageLocation ";
            
            
            update += " WHERE ImageID = @ImageID";

            IDbCommand updateCommand = db.createCommand(System.Data.CommandType.Text, update);
            db.addInParameterColumn(updateCommand, "@Exclude", System.Data.DbType.Boolean, "Exclude");
            db.addInParameterColumn(updateCommand, "@UserImageTitle", System.Data.DbType.String, "UserImageTitle");
            db.addInParameterColumn(updateCommand, "@UserImageAlt", System.Data.DbType.String, "UserImageAlt");
            db.addInParameterColumn(updateCommand, "@UserImageLocation", System.Data.DbType.String, "UserImageLocation");
            db.addInParameterColumn(updateCommand, "@ImageID", System.Data.DbType.String, "ImageID");
          
            // Only an update command is passed, with null insert and delete commands. Unlike
            // UpdateUrls, there is no HasChanges check before this call.
            db.saveDataSet(ds, null, updateCommand, null);

        }

        /// <summary>
        /// Writes grid edits of pages back to tbl_Spider_Urls. Only Exclude, Frequency, Priority
        /// and the user columns change, and UrlId picks the row.
        /// </summary>
        internal void UpdateUrls(DataSet ds)
        {

            // Returns before any command is built when the grid changed nothing.
            if (!ds.HasChanges())
                return;

            string update;

            update = @"UPDATE tbl_Spider_Urls SET";
            update += @"     Exclude = @Exclude";
            update += @"    , Userpagemodified = @pagemodified";
            update += @"    , Frequency = @Frequency";
            update += @"    , Priority = @Priority";
            update += @"    , UserPageTitle = @PageTitle  ";
            update += @"    , UserPageDescription = @PageDescription";
            update += @"    , UserPageAuthor = @PageAuthor";
            update += @"     , DateUpdated = @date";
            update += " WHERE UrlID = @UrlID";

            IDbCommand updateCommand = db.createCommand(System.Data.CommandType.Text, update);
            db.addInParameterColumn(updateCommand, "@Exclude", System.Data.DbType.Boolean, "Exclude");
            db.addInParameterColumn(updateCommand, "@pagemodified", System.Data.DbType.String, "Userpagemodified");
            db.addInParameterColumn(updateCommand, "@Frequency", System.Data.DbType.String, "Frequency");
            db.addInParameterColumn(updateCommand, "@Priority", System.Data.DbType.String, "Priority");
            db.addInParameterColumn(updateCommand, "@PageTitle", System.Data.DbType.String, "UserPageTitle");
            db.addInParameterColumn(updateCommand, "@PageDescription", System.Data.DbType.String, "UserPageDescription");
            db.addInParameterColumn(updateCommand, "@PageAuthor", System.Data.DbType.String, "UserPageAuthor");

            // @date is a fixed value, not bound to a column, so every row saved in one call gets
            // the same DateUpdated, the time this method ran.
            db.addInParameter(updateCommand, "@date", System.Data.DbType.DateTime, DateTime.Now);
            db.addInParameterColumn(updateCommand, "@UrlID", System.Data.DbType.String, "UrlId");
            db.saveDataSet(ds, null, updateCommand, null);

        }
        #endregion
        #region "reading database for export"
        /// <summary>
        /// Selects the pages to export. It uses the same filters as GetPages plus Exclude being
        /// NULL or false, with no UrlTypeId filter, ordered by the crawled PageTitle.
        /// </summary>
        internal IDataReader GetAllUrlsForExport(long MapId)
        {
            string strSQL = "";
            strSQL += " SELECT tbl_Spider_Urls.*";
            strSQL += "  FROM  tbl_Spider_Urls  ";
            strSQL += " WHERE   MapId =  @MapID AND ";
            strSQL += "         ResponseCode < 300 AND";
            strSQL += "         isSitemap = true AND";
            strSQL += "         isInternal = true AND";
            strSQL += "         (Exclude IS  NULL OR Exclude = false)";
            strSQL += " ORDER BY PageTitle ASC";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, MapId);

            // Returns the open reader. The caller owns it and must read and dispose it.
            return db.executeReader(cmd);

        }

        /// <summary>
        /// Copies one tbl_Images row from the reader into an htmlimage. Every NULL column becomes
        /// "", because DBNull.ToString() returns the empty string.
        /// </summary>
        public htmlimage populateImageFromRd(IDataReader rd)
        {
            htmlimage image = new htmlimage() { 
                alt = rd["imagealt"].ToString(), 
                title = rd["imagetitle"].ToString(), 
                Location = rd["imagelocation"].ToString(), 
                userAlt = rd["userimagealt"].ToString(), 
                userTitle = rd["userimagetitle"].ToString(), 
                userLocation = rd["userimagelocation"].ToString(), 
                License = rd["userImagelicence"].ToString(), 
                pageId = rd["pageid"].ToString() 
            };
           

            // Url is set after the object initializer, so it is kept apart from the fields set
            // above.
            image.Url = rd["url"].ToString();

            return image;
        }

        /// <summary>
        /// Reads the exportable images of a map into a list: response below 300, sitemap, internal
        /// and not excluded. There is no join to pages, so an image is included even when its page
        /// is excluded or soft-deleted. The order is whatever SQLite returns.
        /// </summary>
        internal List<htmlimage> GetImagesForExport(long MapId)
        {
            string strSQL = "";
            strSQL += " SELECT tbl_Images.*";
            strSQL += "  FROM  tbl_Images  ";
            strSQL += " WHERE   MapId =  @MapID AND ";
            strSQL += "         ResponseCode < 300 AND";
            strSQL += "         isSitemap = true AND";
            strSQL += "         isInternal = true AND";
            strSQL += "         (Exclude IS  NULL OR Exclude = false)";
            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, MapId);

            List<htmlimage> result = new List<htmlimage>();

            // All rows are read before returning, so the reader is closed and callers get a plain
            // list.
            using (IDataReader rd = db.executeReader(cmd))
            {
                while (rd.Read())
                {
                    htmlimage img = populateImageFromRd(rd);  

                    result.Add(img);
                }

            }

            return result;

        }

        #endregion

      
        /// <summary>
        /// Turns an XML string into ObjectType. Parse failures are not reported: the caller gets a
        /// fresh default instance.
        /// </summary>
        public static ObjectType DeSerialiseSettings<ObjectType>(string XmlString) where ObjectType : new()
        {
            // The new instance gives XmlSerializer its runtime type and is also the fallback. For
            // example, malformed XML returns new ObjectType() with its default values.
            ObjectType deSerializedXML = new ObjectType();
            XmlSerializer xs = new XmlSerializer(deSerializedXML.GetType());
            StringReader stringReader = new StringReader(XmlString);
            try
            {
                // The catch below swallows any exception, so malformed XML gives the same result
                // as an empty object.
                deSerializedXML = (ObjectType)xs.Deserialize(stringReader);
            }
            catch (Exception)
            { }
            finally
            {
                stringReader.Close();
            }

            return deSerializedXML;
        }



        /// <summary>
        /// Reads at most one map row from the reader into MapSettings. It returns null when the
        /// reader has no rows, and ignores any rows after the first.
        /// </summary>
        MapSettings PopulateMap(IDataReader rd)
        {
            MapSettings result = null;

            if (rd.Read())
            {
                result = new MapSettings();
                String tmpvalue = rd["settings"].ToString();
               

                // Settings text starting with "<" is read as XML, and any other text as JSON.
                // xml_AddMap and xml_UpdateMap both write JSON.
                if (tmpvalue.StartsWith("<"))
                {
                    result = DeSerialiseSettings<MapSettings>(tmpvalue);
                }
                else
                {
                    result = JsonConvert.DeserializeObject<MapSettings>(tmpvalue);
                }
                // MapId and UserId come from the columns, overriding whatever the settings text
                // held. The cast needs SQLite's INTEGER to come back as Int64.
                result.MapId = (long)rd["MapId"];
                result.UserId = rd["UserId"].ToString();

                DateTime tmp;
                // When the text does not parse, TryParse leaves tmp as DateTime.MinValue, and that
                // value is stored.
                DateTime.TryParse(rd["DateUpdated"].ToString(), out tmp);
                result.DateUpdated = tmp;


                // A NULL DateIndexed, meaning the map was never indexed, leaves LastIndexed at the
                // value MapSettings gives it. Text that does not parse sets it to
                // DateTime.MinValue.
                object tmpObj = rd["DateIndexed"];
                if (tmpObj != null && tmpObj != DBNull.Value)
                {
                    DateTime.TryParse(rd["DateIndexed"].ToString(), out tmp);
                    result.LastIndexed = tmp;
                }


            }
            return result;
        }
        public void UpdateMapPostIndexOLD(string UserId, long MapId, string mapMessage)
        {
            string strSQL = " UPDATE tbl_Maps SET ";
            strSQL += "     DateIndexed = @date, ";
            strSQL += "      Message = @Message, ";
            strSQL += "     Settings.modify( 'replace value of (/MapSettings/Title/text())[1] with sql:variable(\"@Title\") ' )";
            strSQL += " WHERE MapId = @MapID AND UserID = @UserId ";


            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);

            db.addInParameter(cmd, "@date", System.Data.DbType.DateTime, DateTime.Now);
            db.addInParameter(cmd, "@Message", System.Data.DbType.String, mapMessage);
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, MapId);
            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId);

            db.executeNonQuery(cmd);

        }

        /// <summary>
        /// Stamps the map as indexed at the current local time. The row must match both MapId and
        /// UserId, so another user's map with the same id is not changed.
        /// </summary>
        public void UpdateLastIndexed(string UserId, long MapId)
        {
            string strSQL = " UPDATE tbl_Maps SET DateIndexed = @date WHERE MapId = @MapID AND UserID = @UserId ";


            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);

            db.addInParameter(cmd, "@date", System.Data.DbType.DateTime, DateTime.Now);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, MapId);
            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId);

            db.executeNonQuery(cmd);
        }


        public void UpdateMapTitleOLD(long spiderSessionID, string Title)
        {
            string strSQL = "  UPDATE tbl_Spider_sessions";
            strSQL += " SET Settings.modify( 'replace value of (/MapSettings/Title/text())[1] with sql:variable(\"@Title\") ' )";
            strSQL += " WHERE SpiderSessionId = @SpiderSessionId  ";


            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@SpiderSessionId ", System.Data.DbType.Int64, spiderSessionID);
            db.addInParameter(cmd, "@Title", System.Data.DbType.String, Title);

            db.executeNonQuery(cmd);
        }

        /// <summary>
        /// Sets Message on the tbl_Spider_sessions row with the given numeric id.
        /// </summary>
        public void UpdateMapMessage(long spiderSessionID, string Message)
        {
            string strSQL = "  UPDATE tbl_Spider_sessions";
            strSQL += " SET Message = @Message";
            strSQL += " WHERE SpiderSessionId = @SpiderSessionId  ";


            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@SpiderSessionId ", System.Data.DbType.Int64, spiderSessionID);
            db.addInParameter(cmd, "@Message", System.Data.DbType.String, Message);

            db.executeNonQuery(cmd);
        }

        /// <summary>
        /// Sets Email on every tbl_Spider_sessions row whose SessionGuid equals the given text.
        /// </summary>
        public void UpdateMapEmail(string SessionGuid, string Email)
        {
            string strSQL = "  UPDATE tbl_Spider_sessions";
            strSQL += " SET Email = @Email";
            strSQL += " WHERE SessionGuid = @SessionGuid";


            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@SessionGuid", System.Data.DbType.String, SessionGuid);
            db.addInParameter(cmd, "@Email", System.Data.DbType.String, Email);

            db.executeNonQuery(cmd);
        }



        /// <summary>
        /// Stores a new map: the whole MapSettings as JSON in settings, with MapName and StartUrl
        /// also copied into their own columns. Then it returns the MapId that SQLite assigned.
        /// </summary>
        public long xml_AddMap(string UserId, MapSettings Map)
        {

            string settings = JsonConvert.SerializeObject(Map);
            string strSQL = " INSERT INTO tbl_Maps (UserId, MapGuid, MapName, [Settings], [Root])";
            strSQL += "             VALUES (@UserId, @MapGuid, @MapName, @Settings, @Root);";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            // The new MapGuid is the only value this method knows that identifies the new row,
            // because the INSERT does not return the rowid. It is used for the lookup below.
            Guid MapGuid = Guid.NewGuid();

            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId.ToString());
            db.addInParameter(cmd, "@MapGuid", System.Data.DbType.String, MapGuid.ToString());
            db.addInParameter(cmd, "@MapName", System.Data.DbType.String, Map.MapName);
            db.addInParameter(cmd, "@Settings", System.Data.DbType.String, settings);
            db.addInParameter(cmd, "@Root", System.Data.DbType.String, Map.StartUrl);
            db.executeNonQuery(cmd);



            // Reads the id back through the guid. The JSON saved above still holds the MapId the
            // caller passed in, but PopulateMap replaces it from the column on every read.
            strSQL = " SELECT MapId FROM tbl_Maps WHERE MapGuid = @MapGuid;";

            IDbCommand cmd2 = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd2, "@MapGuid", System.Data.DbType.String, MapGuid.ToString());
            return (long)db.executeScalar(cmd2);

        }
        /// <summary>
        /// Soft-deletes a map by setting Deleted, and returns false when no map matches that id and
        /// user. Its URL, image and relationship rows are left in place.
        /// </summary>
        public bool xml_DeleteMap(string UserId, long MapId)
        {
            string strSQL = "";
            strSQL += " UPDATE tbl_Maps SET Deleted = 1 WHERE MapId = @MapID AND UserId = @UserId ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapID", System.Data.DbType.Int64, MapId);
            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId);

            return db.executeNonQuery(cmd) > 0;
        }
        /// <summary>
        /// Rewrites the name, root, settings JSON and DateUpdated of the map with Map.MapId, only
        /// when UserId owns it. Returns false when nothing matched. DateIndexed is left alone.
        /// </summary>
        public bool xml_UpdateMap(string UserId, MapSettings Map)
        {

            // The JSON includes MapId and every other serialized property. PopulateMap later
            // replaces MapId and UserId from the columns.
            string settings = JsonConvert.SerializeObject(Map);

            string strSQL = " UPDATE tbl_Maps SET";
            strSQL += "     MapName = @MapName, ";
            strSQL += "     Root = @Root, ";
            strSQL += "     settings = @settings,";
            strSQL += "     dateupdated = @date";
            strSQL += " WHERE UserId = @UserId AND  MapID = @MapId";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@MapName", System.Data.DbType.String, Map.MapName);
            db.addInParameter(cmd, "@Root", System.Data.DbType.String, Map.StartUrl);
            db.addInParameter(cmd, "@settings", System.Data.DbType.String, settings);
            db.addInParameter(cmd, "@date", System.Data.DbType.DateTime, DateTime.Now);
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, Map.MapId);
            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId.ToString());
            return db.executeNonQuery(cmd) > 0;

        }

        /// <summary>
        /// Counts UrlTypeId 1 rows across all of the user's maps. It has no Deleted or isDeleted
        /// filter, so deleted maps and soft-deleted URLs are counted too.
        /// </summary>
        public long xml_GetUrlCount(string UserId)
        {

            string strSQL = " SELECT COUNT(*) FROM tbl_Spider_Urls INNER JOIN tbl_Maps ON tbl_Spider_Urls.MapId = tbl_Maps.MapId";
            strSQL += " WHERE UrlTypeId = 1 AND UserId = @UserId ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);

            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId.ToString());


            return (long)db.executeScalar(cmd);

        }

        /// <summary>
        /// Counts every map row of the user. Maps soft-deleted by xml_DeleteMap are included,
        /// unlike in xml_GetMaps.
        /// </summary>
        public long xml_GetMapCount(string UserId)
        {

            string strSQL = " SELECT COUNT(*) FROM tbl_Maps";
            strSQL += " WHERE UserId = @UserId ";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);



            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId);


            return (long)db.executeScalar(cmd);

        }
        /// <summary>
        /// Returns the user's map, or null when the id does not exist or belongs to someone else.
        /// Soft-deleted maps are still returned.
        /// </summary>
        public MapSettings xml_GetMap(string UserId, long mapid)
        {
            string strSQL = " SELECT * FROM tbl_Maps";
            strSQL += " WHERE UserId = @UserId AND  MapID = @MapId";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId);
            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, mapid);



            using (IDataReader rd = db.executeReader(cmd))
            {
                return PopulateMap(rd);
            }
        }
        /// <summary>
        /// Same as the overload above but with no owner check, so any user's map with that id is
        /// returned.
        /// </summary>
        public MapSettings xml_GetMap(long mapid)
        {
            string strSQL = " SELECT * FROM tbl_Maps";
            strSQL += " WHERE   MapID = @MapId";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);

            db.addInParameter(cmd, "@MapId", System.Data.DbType.Int64, mapid);


            using (IDataReader rd = db.executeReader(cmd))
            {
                return PopulateMap(rd);
            }
        }

        /// <summary>
        /// Runs the same query as xml_GetMapsSimple: the user's maps that are not deleted, with
        /// Root aliased StartUrl.
        /// </summary>
        public List<MapSummary> xml_GetMaps(string UserId)
        {
            string strSQL = "SELECT UserId, MapId, Root as StartUrl FROM tbl_Maps WHERE deleted = 0 AND UserId = @UserId";

            IDbCommand cmd = db.createCommand(System.Data.CommandType.Text, strSQL);
            db.addInParameter(cmd, "@UserId", System.Data.DbType.String, UserId);


            using (IDataReader rd = db.executeReader(cmd))
            {
                return CreateEntityList<MapSummary>(rd);
            }
        }

      
        public bool xml_SaveMapFromSession(string UserId, Guid Guid)
        {
            IDbCommand cmd = db.createCommand(System.Data.CommandType.StoredProcedure, "usp_SaveMapFromSession");

            db.addInParameter(cmd, "@UserID", System.Data.DbType.String, UserId.ToString());
            db.addInParameter(cmd, "@SEssionguid", System.Data.DbType.String, Guid.ToString());



            return db.executeNonQuery(cmd) > 0;
        }
    }
}
