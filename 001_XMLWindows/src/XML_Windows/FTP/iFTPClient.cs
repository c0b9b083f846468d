/*
 * Operations shared by both protocol clients, so ftpProvider can hold either one behind a single
 * field.
 */
using System.Collections.Generic;

namespace XML_Windows.FTP
{
    public interface iFtpClient
    {
        void upload(string remoteFile, string localFile);
        void delete(string deleteFile);
        void createDirectory(string newDirectory);
        List<string> getDirectory(string directory);
    }
}
