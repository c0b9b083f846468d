/*
 * Saves crawled page results from a JSON stream in a folder to the data layer, and also wraps the
 * data layer's read, bulk-save, export and image-download calls for the editor. SaveUrls loads the
 * map's known URLs and images into the dictionaries below, then feeds each streamed page to
 * savePageUrl, which writes the page and hands its links to SaveChild and its images to SaveImage.
 * Those three methods choose insert or update from the dictionaries, so they depend on SaveUrls
 * having filled them first. Every write in one run carries the same session GUID, which the two
 * data-layer calls after the loop receive along with the map id.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Data;

using System.IO;
using System.Net.Http;
using xml.core;
using xml.core.Maps;
using xml.core.Services;
using xml.core.Url;
using XML_Windows.data;

namespace XML_Windows.BLL
{
    class EditorManager
    {
        /// <summary>
        /// A single data-layer instance serves every call made through this manager.
        /// </summary>
        DAL dal = new DAL();
        /// <summary>
        /// Maps a lowercased URL to its page id; SaveUrls replaces it, and the save methods add to
        /// it as new URLs are inserted.
        /// </summary>
        Dictionary<string, Guid> existingUrls = new Dictionary<string, Guid>();
        /// <summary>
        /// Keyed by "&lt;parent guid&gt;-&lt;lowercased image url&gt;", so the same image on two
        /// pages gives two entries.
        /// </summary>
        Dictionary<string, Guid> existingImages = new Dictionary<string, Guid>();
        Dictionary<string, Guid> processedUrls = new Dictionary<string, Guid>();
        /// <summary>
        /// One static client is shared by every instance and every download.
        /// </summary>
        static System.Net.Http.HttpClient httpClient = new System.Net.Http.HttpClient();

        public static string GetInstanceId()
        {
            DAL dal = new DAL();
            return dal.xml_GetInstanceId();
        }

        public List<MapSummary> GetMaps(string UserId)
        {
            return dal.xml_GetMapsSimple(UserId);
        }
        public DataSet GetPages(long MapId)
        {
            return dal.GetPages(MapId);
        }

        public DataSet GetImages(long MapId)
        {
            return dal.GetImages(MapId);
        }

        public DataSet GetErrors(long MapId)
        {
            return dal.getErrors(MapId);
        }
        public DataSet GetErrors(long MapId, string ParentId)
        {
            return dal.getErrors(MapId, ParentId);
        }

        public delegate void update(string message);
        /// <summary>
        /// Raised once per saved page with "SAVE " plus its URL; the null-conditional call lets it
        /// run with no subscribers.
        /// </summary>
        public event update progressUpdate;
        public void SaveUrls(MapSettings map, string folder)
        {
            // Every add and update in this run is stamped with this GUID, and the cleanup calls
            // after the loop receive it too.
            Guid sessionGUID = Guid.NewGuid();

            JsonStreamManager JSM = new JsonStreamManager(folder);

            // Both lookups are reloaded on each run, so entries from an earlier run or map do not
            // carry over.
            existingUrls = dal.xml_GetExistingUrls(map.MapId);
            existingImages = dal.xml_GetExistingImages(map.MapId);
            Indexer.ProcessSitemap processSitemap = new Indexer.ProcessSitemap();

            // Pages are pulled one at a time through currentPage while read stays true;
            // finishReading is called once the loop ends.
            JSM.StartReading();
            while (JSM.read == true)
            {
                pageUrlResponse url = JSM.currentPage;
                // Each page goes to ProcessItem with its map settings before it is written.
                processSitemap.ProcessItem(map, url);
                savePageUrl(map.MapId, sessionGUID, url);
                progressUpdate?.Invoke("SAVE "+url.url);
            }
            JSM.finishReading();

            dal.xml_UpdateUrlsDeleted(map.MapId, sessionGUID);
            dal.xml_RelationshipsDelete(sessionGUID, map.MapId);

        }
        internal void savePageUrl(long MapId, Guid sessionGuid, pageUrlResponse page)
        {
            string lowerUrl = page.url.ToLower();
            if (page.isError == true)
            {
                // Error pages get a title built from the response, for example "404 - Not Found".
                page.addAttribute("title", ((BasicLink)page).responseCode + " - " + ((BasicLink)page).responseDescription);
            }

            if (existingUrls.ContainsKey(lowerUrl))
            {
                page.pageId = existingUrls[page.url.ToLower()];
                dal.xml_UpdateUrlFull(sessionGuid, page);
            }
            else
            {
                page.pageId = Guid.NewGuid();
                dal.xml_AddUrl(sessionGuid, MapId, page);
                // The new id is recorded so that a later page or link with the same URL in this
                // run updates it instead of inserting it again.
                existingUrls.Add(lowerUrl, page.pageId);
            }

            // Children are saved after the page because they need page.pageId as their parent id.
            foreach (htmllink child in page.links)
            {
                SaveChild(MapId, sessionGuid, page.pageId, child);
            }
            foreach (htmlimage image in page.images)
            {
                SaveImage(MapId, sessionGuid, page.pageId, image);
            }
        }

        internal void SaveImage(long mapId, Guid sessionGuid, Guid parentId, htmlimage image)
        {
            Guid urlId;
            string imageDictKey = parentId.ToString() + "-" + image.url.ToLower();
            if (existingImages.ContainsKey(imageDictKey))
            {
                urlId = existingImages[imageDictKey];
                dal.xml_UpdateImage(mapId, sessionGuid, parentId, urlId, image);

            }
            else
            {
                urlId = Guid.NewGuid();

                dal.xml_AddImage(mapId, sessionGuid, parentId, image);
                existingImages.Add(imageDictKey, urlId);
            }
        }

        /// <summary>
        /// Writes one outgoing link of a page and records the parent-to-link relationship,
        /// inserting the link as a new URL when it has not been seen before.
        /// </summary>
        internal void SaveChild(long MapId, Guid sessionGuid, Guid parentId, iUrl url)
        {
            Guid urlId;
            pageUrlResponse purl = getPrFromUrl(url);
            string lowerUrl = url.Url.ToLower();
            if (existingUrls.ContainsKey(url.Url.ToLower()))
            {
                urlId = existingUrls[url.Url.ToLower()];
                // An already-known internal link only gets the relationship below; only external
                // ones get the partial update.
                if (purl.isInternal == false)
                {
                    dal.xml_UpdateUrlPart(sessionGuid, purl);
                }
            }
            else
            {
                urlId = Guid.NewGuid();
                purl.pageId = urlId;
                dal.xml_AddUrl(sessionGuid, MapId, purl);
                existingUrls.Add(lowerUrl, purl.pageId);
            }
            // The relationship is written in both branches, so known and new links are linked to
            // the parent alike.
            dal.xml_RelationshipsUpdate(sessionGuid, MapId, parentId, urlId);
        }
        /// <summary>
        /// Builds a minimal page record from a link: URL, response code, description and internal
        /// flag, typed as a URL; pageId stays at its default until the caller sets it.
        /// </summary>
        internal pageUrlResponse getPrFromUrl(iUrl url)
        {
            pageUrlResponse pr = new pageUrlResponse
            {
                url = url.Url

            };
            ((BasicLink)pr).responseCode = url.responseCode;
            ((BasicLink)pr).responseDescription = url.responseDescription;
            ((BasicLink)pr).isInternal = url.isInternal;
            pr.Type = UrlTypeId.Url;
            return pr;

        }

        public bool SavePages(DataSet ds)
        {
            // The data layer is called only when the DataSet has pending changes; both save
            // methods return true whatever happens.
            if (ds.HasChanges())
            {
                dal.UpdateUrls(ds);
            }
            return true;
        }
        public bool SaveImages(DataSet ds)
        {
            dal.UpdateImages(ds);
            return true;
        }

        /// <summary>
        /// Loads the map settings, its export images and an open reader over all its URLs, then
        /// blocks on the async WriteMaps until it finishes.
        /// </summary>
        internal void writeMaps(long MapId, string outputFolder)
        {
            MapSettings map = dal.xml_GetMap(MapId);

            List<htmlimage> Images = dal.GetImagesForExport(MapId);
            IDataReader ids = null;
            try
            {
                ids = dal.GetAllUrlsForExport(MapId);
                SpiderDesktopProcess p = new xml.core.Services.SpiderDesktopProcess();
                p.WriteMaps(map, outputFolder, Images, ids).Wait();
                return;
            }
            catch (Exception)
            {
                // A bare throw rethrows the exception with its original stack.
                throw;
            }
            finally
            {
                // The reader is closed and disposed even when WriteMaps throws.
                if (ids != null)
                {
                    ids.Close();
                    ids.Dispose();
                }
            }

        }
        public async Task DownloadImageAsync(string OutputFolder, string Filename)
        {
            string outputFile = OutputFolder + Path.GetFileName(Filename);

            HttpResponseMessage response = await httpClient.GetAsync(Filename);
            // A non-success status writes no file and raises no error.
            if (response.IsSuccessStatusCode)
            {
                MemoryStream m = (MemoryStream)await response.Content.ReadAsStreamAsync();
                FileStream file = new FileStream(outputFile, FileMode.Create, FileAccess.Write);
                m.WriteTo(file);

                file.Close();
            }

        }
        public void DownloadImages(string OutputFolder, MapSettings MapSettings, List<MapUrl> Images)
        {
            var options = new ParallelOptions() { MaxDegreeOfParallelism = 5 };
            Parallel.ForEach(Images, options, Image =>
           {
               DownloadImageAsync(OutputFolder, MapSettings.Domain + Image.PageUrl).Wait();
           }
            );
        }



    }
}
