/*
 * Offers the same operations as ftpClient over SFTP through SSH.NET, using password authentication
 * built from the stored host, port, user and password. Each public call connects anew through
 * createClient inside its try block and disposes the client in finally. Unlike ftpClient, every
 * failure, including a failed connect, is passed on to the caller. getDirectory returns only the
 * names of subdirectories.
 */
using FluentFTP;
using Renci.SshNet;
using Renci.SshNet.Sftp;
using System;
using System.Collections.Generic;
using System.IO;

namespace XML_Windows.FTP
{
    public class sftpClient:iFtpClient
    {
        private string host;
        private string user;
        private string pass;
        private bool _passive;
        private bool _SSL;
        private int _port;
        private bool _SFTP;
        private Stream ftpStream = null;
        int bufferSize = 2048;
        public sftpClient(string hostIP, int port, string userName, string password)
        {
            host = hostIP;
            user = userName;
            pass = password;
            _port = port;
        }


        /// <summary>
        /// The user name is given both to ConnectionInfo and to the password method; Connect throws
        /// when the server cannot be reached or rejects the login, so any client returned here is
        /// connected.
        /// </summary>
        private SftpClient createClient()
        {
            ConnectionInfo connection = new ConnectionInfo(host,
                    _port, user,
                    new PasswordAuthenticationMethod(user, pass));

            SftpClient client = new SftpClient(connection);
            client.Connect();
            return client;
        }

        public void download(string remoteFile, string localFile)
        {
        }

        public void upload(string remoteFile, string localFile)
        {
            // The client starts as null so that finally skips Dispose when createClient threw
            // before the assignment.
            SftpClient client = null;

            try
            {
               client = createClient();

                // The local file is opened only after connecting, and the using closes it before
                // the client is disposed in finally.
                using (System.IO.FileStream fileStream = System.IO.File.OpenRead(localFile))
                {
                    client.UploadFile(fileStream, remoteFile);
                }
            }
            catch (Exception e)
            {
                throw e;
            }

            finally
            {
                if (client != null) client.Dispose();
            }
        }

        public void delete(string deleteFile)
        {
            SftpClient client = null;

            try
            {
                client = createClient();
                // Connecting and deleting share one try, so the caller gets an exception from
                // either step.
                client.DeleteFile(deleteFile);
            }

            catch (Exception e)
            {
                throw e;
            }

            finally
            {
                if (client != null) client.Dispose();
            }

     
        }

        public void createDirectory(string newDirectory)
        {
            SftpClient client = null;

            try
            {
                client = createClient();
                client.CreateDirectory(newDirectory);
            }

            catch (Exception e)
            {
                throw e;
            }

            finally
            {
                if (client != null) client.Dispose();
            }
        }

        public List<string> getDirectory(string directory)
        {
            List<string> list = new List<string>();
            SftpClient client = null;

            try
            {
                client = createClient();
                // SSH.NET does not filter out the "." and ".." entries a server returns, and these
                // count as directories, so they can appear in the result.
                foreach (SftpFile item in client.ListDirectory(directory))
                {
                    // Files and links are dropped, and Name holds the bare entry name without the
                    // directory path.
                    if (item.IsDirectory)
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
                if (client != null) client.Dispose();
            }

            return list;
        }
    }
}
