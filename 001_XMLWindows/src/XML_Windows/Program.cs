using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using xml.core.Maps;

namespace XML_Windows
{
    static class Program
    {
        /// <summary>
        /// XML_Windows.exe start-url [output-folder]: readies the database, takes the saved map whose
        /// start URL is the first argument (else saves a new one) and opens the Spider window on it.
        /// The output folder defaults to the current folder and ends with a separator, because the
        /// writers join file names straight onto it.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("usage: XML_Windows.exe start-url [output-folder]");
                return 1;
            }
            new DAL().InitialiseDatabase();

            string userId = Helpers.getUserId();
            xml.indexer.Maps.MapController maps = new xml.indexer.Maps.MapController();
            MapSummary saved = new xml.indexer.EditorManager().GetMaps(userId).FirstOrDefault(m => m.StartUrl == args[0]);
            MapSettings map = saved != null ? maps.GetMap(userId, saved.MapId) : new MapSettings { StartUrl = args[0] };
            if (saved == null) maps.SaveMap(userId, map);
            map.OutputFolder = Path.GetFullPath(args.Length > 1 ? args[1] : ".").TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;

            Application.Run(new Spider { Map = map });
            return 0;
        }
    }
}
