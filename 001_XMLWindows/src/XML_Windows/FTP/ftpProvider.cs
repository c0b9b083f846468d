/*
 * Chooses the FTP or SFTP implementation once, in the constructor, and forwards each call to it
 * unchanged, so callers use one type for both protocols.
 */
using System.Collections.Generic;

namespace XML_Windows.FTP
{
    public class ftpProvider
    {
        private iFtpClient client;

        public ftpProvider(string type, string hostIP, int port, string userName, string password)
        {
            // The comparison is exact and case-sensitive: "SFTP" selects sftpClient, while any
            // other value, such as "sftp", "FTP" or null, selects the plain ftpClient.
            if (type == "SFTP")
            {
                client = new sftpClient(hostIP, port, userName, password);
            }

            else
            {
                client = new ftpClient(hostIP, port, userName, password);
            }
        }

        public void upload(string remoteFile, string localFile)
        {
            client.upload(remoteFile, localFile);
        }

        public void delete(string deleteFile)
        {
            client.delete(deleteFile);
        }

        public void createDirectory(string newDirectory)
        {
            client.createDirectory(newDirectory);
        }

        public List<string> getDirectory(string directory)
        {
            return client.getDirectory(directory);
        }

    }
}
