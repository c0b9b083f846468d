using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using XML_Windows.FTP;
using Xunit;

namespace XML_Windows.Tests
{
    /// <summary>
    /// An FTP server (pyftpdlib, user u/p, root Dir/ftp) and an SSH server (sshd, user xmlsftp,
    /// working in Dir/sftp) on 127.0.0.1, started for the tests; sshd needs root, to add the user.
    /// </summary>
    public sealed class Servers : IDisposable
    {
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "ftptest-" + Guid.NewGuid().ToString("N"));
        public readonly int FtpPort = FreePort(), SshPort = FreePort();
        readonly Process ftp, sshd;

        static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        static Process Start(string file, string args)
        {
            var p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            p.BeginOutputReadLine();
            p.BeginErrorReadLine();
            return p;
        }

        static bool Listening(int port)
        {
            try { using (new TcpClient("127.0.0.1", port)) return true; } catch (SocketException) { return false; }
        }

        public Servers()
        {
            Directory.CreateDirectory(Path.Combine(Dir, "ftp"));
            File.WriteAllText(Path.Combine(Dir, "sshd_config"), "ListenAddress 127.0.0.1\nPort " + SshPort + "\nHostKey " + Dir + "/key\nPidFile " + Dir + "/sshd.pid\n" +
                "PasswordAuthentication yes\nAllowUsers xmlsftp\nSubsystem sftp internal-sftp\n");
            Start("/bin/sh", "-c \"(id xmlsftp || useradd -m xmlsftp) && echo xmlsftp:xmlsftp-test | chpasswd && mkdir -p /run/sshd " + Dir + "/sftp && chown xmlsftp " + Dir + "/sftp && ssh-keygen -q -t ed25519 -N '' -f " + Dir + "/key\"").WaitForExit();
            ftp = Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " + FtpPort + " -w -d " + Dir + "/ftp -u u -P p");
            sshd = Start("/usr/sbin/sshd", "-D -e -f " + Dir + "/sshd_config");
            ProgramTests.Until(() => Listening(FtpPort) && Listening(SshPort));
        }

        public void Dispose()
        {
            ftp.Kill();
            sshd.Kill();
            Directory.Delete(Dir, true);
        }
    }

    public class FtpTests : IClassFixture<Servers>
    {
        readonly Servers s;
        public FtpTests(Servers servers) { s = servers; }

        ftpProvider Provider(string type)
        {
            return type == "SFTP" ? new ftpProvider(type, "127.0.0.1", s.SshPort, "xmlsftp", "xmlsftp-test") : new ftpProvider(type, "127.0.0.1", s.FtpPort, "u", "p");
        }

        /// <summary>A new name, as the server of the given type sees it and as it lies on disk.</summary>
        string[] NewPath(string type)
        {
            string name = Guid.NewGuid().ToString("N");
            string local = Path.Combine(s.Dir, type == "SFTP" ? "sftp" : "ftp", name);
            return new[] { type == "SFTP" ? local : "/" + name, local };
        }

        string LocalFile(string text)
        {
            string f = Path.Combine(s.Dir, Guid.NewGuid().ToString("N"));
            File.WriteAllText(f, text);
            return f;
        }

        [Theory]
        [InlineData("FTP")]
        [InlineData("SFTP")]
        [InlineData("sftp")]
        public void UploadWritesAndOverwrites(string type)
        {
            var f = NewPath(type);
            Provider(type).upload(f[0], LocalFile("<urlset/>"));
            Assert.Equal("<urlset/>", File.ReadAllText(f[1]));
            Provider(type).upload(f[0], LocalFile("new"));
            Assert.Equal("new", File.ReadAllText(f[1]));
        }

        [Theory]
        [InlineData("FTP", new[] { "sub" })]
        [InlineData("SFTP", new[] { ".", "..", "sub" })]
        public void CreateDirectoryAndListOnlyDirectories(string type, string[] listed)
        {
            var d = NewPath(type);
            var p = Provider(type);
            p.createDirectory(d[0]);
            p.createDirectory(d[0] + "/sub");
            p.upload(d[0] + "/sitemap.xml", LocalFile("x"));
            Assert.True(Directory.Exists(Path.Combine(d[1], "sub")));
            Assert.Equal(listed, p.getDirectory(d[0]).OrderBy(n => n, StringComparer.Ordinal));
            Assert.ThrowsAny<Exception>(() => p.getDirectory(d[0] + "/missing"));
        }

        [Theory]
        [InlineData("FTP", false)]
        [InlineData("SFTP", true)]
        public void DeleteRemovesFile(string type, bool missingThrows)
        {
            var f = NewPath(type);
            var p = Provider(type);
            p.upload(f[0], LocalFile("x"));
            p.delete(f[0]);
            Assert.False(File.Exists(f[1]));
            var e = Record.Exception(() => p.delete(f[0]));
            Assert.Equal(missingThrows, e != null);
        }

        [Fact]
        public void FtpCallsCloseTheirConnections()
        {
            var d = NewPath("FTP");
            var p = Provider("FTP");
            p.createDirectory(d[0]);
            p.upload(d[0] + "/a", LocalFile("x"));
            p.getDirectory(d[0]);
            Assert.ThrowsAny<Exception>(() => p.getDirectory(d[0] + "/missing"));
            p.delete(d[0] + "/a");
            Assert.DoesNotContain(IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections(), c => c.RemoteEndPoint.Port == s.FtpPort && c.State == TcpState.Established);
        }
    }
}
