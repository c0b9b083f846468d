/*
 * Uploads, deletes, creates directories and lists subdirectory names on one FTP server through
 * FluentFTP, using the host, port and credentials kept from construction. Each public operation
 * opens its own connection through createClient and disposes it before returning, so no connection
 * is shared between calls. Upload and getDirectory pass failures on to the caller, while delete
 * and createDirectory write the exception to the console and return normally.
 */
using FluentFTP;
using System;
using System.Collections.Generic;

namespace XML_Windows.FTP
{
    public class ftpClient:iFtpClient
    {
        private string host;
        private string user;
        private string pass;
        private int _port; 
        
        public ftpClient(string hostIP, int port, string userName, string password)
        {
            host = hostIP;
            user = userName;
            pass = password;
            _port = port;
        }

        /// <summary>
        /// Port is set in the initializer before AutoConnect runs, so the connection uses the
        /// configured port; the caller owns the returned, already connected client and must dispose
        /// it.
        /// </summary>
        private FtpClient createClient()
        {
            FtpClient client = new FluentFTP.FtpClient(host, user, pass)
            {
                Port = _port
            };

            client.AutoConnect();

            return client;
        }

        public void download(string remoteFile, string localFile)
        {
           
        }

        /// <summary>
        /// Overwrite replaces any existing remote file of the same name. The connected client is
        /// disposed when the call ends, whether or not the upload succeeds.
        /// </summary>
        public void upload(string remoteFile, string localFile)
        {
            try
            {

                // The connection is opened before the local file, so a missing localFile still
                // connects first; both usings dispose in reverse order either way.
                using (FluentFTP.FtpClient client = createClient())
                using (System.IO.FileStream fileStream = System.IO.File.OpenRead(localFile))
                {
                    client.UploadStream(fileStream, remoteFile, FtpRemoteExists.Overwrite);
                }
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public void delete(string deleteFile)
        {
            // createClient sits outside the try, so a failure to connect reaches the caller, while
            // a failed delete is only logged.
            FtpClient client = createClient();

            try
            {
                client.DeleteFile(deleteFile);
            }
            catch (Exception e)
            {
               
                // The exception is swallowed here, so the caller cannot tell whether the file was
                // deleted.
                Console.WriteLine(e.ToString());
            }
            finally
            {
                client.Dispose();
            }
        }

        public void createDirectory(string newDirectory)
        {
            // As in delete, a connect failure propagates but a failed CreateDirectory is only
            // logged.
            FtpClient client = createClient();

            try
            {
                client.CreateDirectory(newDirectory);
            }

            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
            finally
            {
                client.Dispose();
            }
        }

        public List<string> getDirectory(string directory)
        {
            // Stays empty when the directory holds no subdirectories.
            List<string> list = new List<string>();
            FtpClient client = createClient();

            try
            {
                foreach(var item in client.GetListing(directory))
                {
                    // Files and links are skipped, and only the bare entry name, without its path,
                    // is kept.
                    if(item.Type == FtpObjectType.Directory)
                    {
                        list.Add(item.Name);
                    }
                }
            }

            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                client.Dispose();
            }
           return list;
        }
    }
}
