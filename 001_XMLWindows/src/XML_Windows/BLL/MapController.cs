/*
 * Handles a user's map records through the data layer: creating or updating maps, reading, listing
 * and deleting them, saving a session into a map, and updating a map's indexed time, message or
 * email.
 */
using System;
using System.Collections.Generic;
using xml.core.Maps;
using XML_Windows.data;

namespace XML_Windows.BLL
{
    class MapController
    {
        data.DAL dal = new data.DAL();


        public void UpdateLastIndexed(string UserId, long MapId)
        {
            dal.UpdateLastIndexed(UserId, MapId);
        }

        /// <summary>
        /// A MapId of 0 marks a new map: the id returned by the insert is written back into the
        /// passed object, and either branch returns that id.
        /// </summary>
        public long SaveMap(string UserID, MapSettings map)
        {
            if (map.MapId == 0)
            {
                map.MapId = dal.xml_AddMap(UserID, map);
            }
            else
            {
                dal.xml_UpdateMap(UserID, map);
            }
            return map.MapId;
        }

        public bool DeleteMap(string UserId, long MapId)
        {
            return dal.xml_DeleteMap(UserId, MapId);
        }

       

        /// <summary>
        /// The map is always fetched from the data layer, since map is still null when checked.
        /// </summary>
        public MapSettings GetMap(string UserId, long MapId)
        {
            MapSettings map = null;

            if (map == null)
            {
                map = dal.xml_GetMap(UserId, MapId);
            }
            return map;
        }
        public void UpdateMapSpiderComplete()
        {

        }

        /// <summary>
        /// Any exception from the data layer is caught and dropped here, so the caller gets no sign
        /// that the update failed.
        /// </summary>
        public void UpdateMapMessage(long SpiderSessionID, string message)
        {
             

            try
            {
                dal.UpdateMapMessage(SpiderSessionID, message);

            }
            catch (Exception e)
            {
                string s = e.Message;
            }

        }
        public void UpdateMapTitleOLD(long SpiderSessionID, string Title)
        {
        }
        /// <summary>
        /// As with the message update, failures are caught and not passed on.
        /// </summary>
        public void UpdateMapEmail2(string SpiderSessionID, string Email)
        {
            
            try
            {
                dal.UpdateMapEmail(SpiderSessionID, Email);
            }
            catch(Exception e)
            {
                string s = e.Message;
            }
        }


        /// <summary>
        /// Returns the data layer's result for copying the session into a map for this user.
        /// </summary>
        public bool SaveSessionToMap(string UserId, Guid SessionGuid)
        {
            return dal.xml_SaveMapFromSession(UserId, SessionGuid);
        }

        public List<MapSummary> GetMaps(string UserId)
        {
           return dal.xml_GetMaps(UserId);
        }

    }
}
