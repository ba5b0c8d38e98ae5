/*
 * Drives a Downloader end to end against the database and a small HTTP server on a free loopback
 * port. It checks the progress statuses the downloader reports, the files it leaves, the
 * update_versions status and the Updating lock. Tests run one at a time because they share static
 * state: the server reads _zip and Flowing, and each constructor resets the settings row, the
 * versions folder, the lock and the zip.
 */
using DAL;
using DAL.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace UpdateIxmenex.Tests
{
  public class DownloaderTests
  {
    private static readonly string Folder = Path.Combine(Path.GetTempPath(), "ixmenex-test-versions");
    private static readonly string Url = StartUpdateServer();
    private static byte[] _zip;
    private static readonly ManualResetEventSlim Flowing = new ManualResetEventSlim(true);

    public DownloaderTests()
    {
      // Each test writes the same settings, version 1.0 at this server and folder, so a cached
      // copy read earlier stays right.
      Db.Execute("DELETE FROM update_versions; DELETE FROM system_settings");
      Db.Execute("INSERT INTO system_settings VALUES (@version, @url, @folder)", "version", "1.0", "url", Url, "folder", Folder);
      if (Directory.Exists(Folder)) Directory.Delete(Folder, true);
      Downloader.ClearLock();
      _zip = MakeZip("index.html", "css/site.css");
    }

    internal static byte[] MakeZip(params string[] names)
    {
      var bytes = new MemoryStream();
      // ToArray comes after the archive is disposed, because disposing writes the central
      // directory that the zip needs.
      using (var zip = new ZipArchive(bytes, ZipArchiveMode.Create))
        foreach (string name in names)
          using (var writer = new StreamWriter(zip.CreateEntry(name).Open())) writer.Write("new " + name);
      return bytes.ToArray();
    }

    // Serves version 1.0's change log and _zip (404 when null); while Flowing is reset, the zip stops after its first bytes.
    private static string StartUpdateServer()
    {
      // Port 0 lets the system pick a free port, and the probe is stopped so HttpListener can take
      // that port.
      var probe = new TcpListener(IPAddress.Loopback, 0);
      probe.Start();
      string url = $"http://127.0.0.1:{((IPEndPoint)probe.LocalEndpoint).Port}/";
      probe.Stop();
      var listener = new HttpListener();
      listener.Prefixes.Add(url);
      listener.Start();
      byte[] changeLog = MakeZip("changes");
      Task.Run(() =>
      {
        while (true)
        {
          HttpListenerContext context = listener.GetContext();
          string path = context.Request.Url.AbsolutePath;
          byte[] body = path == "/1.0.changelog.txt" ? changeLog : path == "/1.0.zip" ? _zip : null;
          // Exceptions while answering, such as writing to a closed connection, are swallowed so
          // the loop keeps serving.
          try
          {
            if (body == null) context.Response.StatusCode = 404;
            else
            {
              context.Response.ContentLength64 = body.Length;
              // Ten bytes are written and flushed first, so the download visibly starts; for the
              // zip, Flowing.Wait then holds back the rest for up to 10 seconds.
              context.Response.OutputStream.Write(body, 0, 10);
              context.Response.OutputStream.Flush();
              if (body == _zip) Flowing.Wait(10000);
              context.Response.OutputStream.Write(body, 10, body.Length - 10);
            }
            context.Response.Close();
          }
          catch (Exception) { }
        }
      });
      return url;
    }

    private static bool WaitFor(Func<bool> condition)
    {
      // Polls every 100 ms up to 300 times, about 30 seconds, then returns the condition's last
      // value.
      for (int i = 0; i < 300 && !condition(); i++) Thread.Sleep(100);
      return condition();
    }

    private static List<string> Run(Downloader downloader)
    {
      var statuses = new List<string>();
      // Only the first word of each status text is kept, and the list is locked in case events
      // arrive concurrently.
      downloader.ProgressChanged += e => { lock (statuses) statuses.Add(((string)e.UserState).Split(' ')[0]); };
      downloader.DownloadCurrentVersionIfMissing();
      WaitFor(() => !downloader.IsBusy());
      return statuses;
    }

    [Fact]
    public void MissingVersionDownloadsUnzipsAndCompletes()
    {
      var downloader = new Downloader();
      string completed = null;
      downloader.DownloadComplete += version => completed = version;

      List<string> statuses = Run(downloader);

      // Distinct collapses repeated reports of the same status while keeping first-seen order.
      Assert.Equal(new[] { "Checking", "Downloading", "Unzipping", "Complete" }, statuses.Distinct());
      Assert.Equal("1.0", completed);
      Assert.Equal("new css/site.css", File.ReadAllText(Path.Combine(Folder, "1.0", "css", "site.css")));
      Assert.Equal(UpdateVersion.Statuses.Valid, UpdateVersion.GetByVersion("1.0").Status);
      Assert.True(WaitFor(Downloader.CanGetLock));

      Run(downloader);
      Assert.Equal(Downloader.ProgressStatuses.Idle, downloader.Status);
    }

    [Theory]
    [InlineData(false, "404")]
    [InlineData(true, "Central Directory")]
    public void MissingOrCorruptZipEndsInErrorAndRemovesTheFiles(bool corrupt, string message)
    {
      // A null _zip makes the server answer 404, while twenty zero bytes have no zip central
      // directory.
      _zip = corrupt ? new byte[20] : null;
      var downloader = new Downloader();
      Run(downloader);
      Assert.Equal(Downloader.ProgressStatuses.Error, downloader.Status);
      Assert.Contains(message, downloader.Error.Message);
      Assert.Empty(Directory.GetFiles(Path.Combine(Folder, "1.0")));
      Assert.Equal(UpdateVersion.Statuses.Invalid, UpdateVersion.GetByVersion("1.0").Status);
      Assert.True(WaitFor(Downloader.CanGetLock));
    }

    [Fact]
    public void HeldLockStopsTheDownloadUntilCleared()
    {
      Assert.True(Lock.GetLock(Lock.LockTypes.Updating, TimeSpan.FromMinutes(5), Environment.MachineName));
      Assert.ThrowsAny<Exception>(() => new Downloader().DownloadCurrentVersionIfMissing());
      Assert.False(Downloader.CanGetLock());
      Downloader.ClearLock();
      Assert.True(Downloader.CanGetLock());
    }

    [Fact]
    public void CancelRemovesTheFilesAndInvalidatesTheVersion()
    {
      // While Flowing is reset, the server stalls the zip after 10 bytes, keeping the download in
      // Downloading until it is cancelled; Set then lets the server thread finish.
      Flowing.Reset();
      var downloader = new Downloader();
      downloader.DownloadCurrentVersionIfMissing();
      Assert.True(WaitFor(() => downloader.Status == Downloader.ProgressStatuses.Downloading));

      downloader.CancelAnyDownload();
      Flowing.Set();

      // Checked without waiting, so the cancel is expected to have reached Error by the time it
      // returns.
      Assert.Equal(Downloader.ProgressStatuses.Error, downloader.Status);
      Assert.Empty(Directory.GetFiles(Path.Combine(Folder, "1.0")));
      Assert.Equal(UpdateVersion.Statuses.Invalid, UpdateVersion.GetByVersion("1.0").Status);
    }
  }
}
