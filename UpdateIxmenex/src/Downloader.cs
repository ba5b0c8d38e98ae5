/*
 * Makes sure the update package for the configured current version is present on this machine.
 * Under a per-machine update lock it loads or creates the version record. Only when the record's
 * status is FolderCreated does it fetch the change log synchronously and then start the zip
 * download asynchronously through WebClient. WebClient progress, WebClient completion and unzip
 * progress all come back through ReportProgress, which sets Status and raises ProgressChanged. A
 * failure or a cancel goes through ResetDownload, which deletes the partial files and marks the
 * version Invalid so that the next call starts over.
 */
using DAL;
using DAL.Models;
using System;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Runtime.CompilerServices;
using System.Threading;
using Zipper;

namespace UpdateIxmenex
{
  public class Downloader
  {
    #region Events

    public delegate void ProgressChangedEventHandler(ProgressChangedEventArgs args);

    public event ProgressChangedEventHandler ProgressChanged;

    public delegate void DownloadCompleteEventHandler(string version);

    public event DownloadCompleteEventHandler DownloadComplete;

    public Exception Error { get; set; }

    public enum ProgressStatuses
    {
      Idle,
      Checking,
      Downloading,
      Unzipping,
      Complete,
      Error
    }

    public ProgressStatuses Status { get; set; }

    #endregion Events

    /// <summary>
    /// Status is set before anything else so that IsBusy sees the new state at once. On Complete
    /// the version is marked Valid and DownloadComplete fires before ProgressChanged. For example,
    /// Unzipping with a time of "2 min" gives the text "Unzipping - 2 min", and Error gives "Error:
    /// " followed by Error's message.
    /// </summary>
    private void ReportProgress(ProgressStatuses newStatus, int percent = 0, string timeRemaining = null)
    {
      Status = newStatus;

      switch (Status)
      {
        case ProgressStatuses.Complete:
          _uv.SetStatus(UpdateVersion.Statuses.Valid);
          DownloadComplete?.Invoke(_uv.Version);
          break;
      }

      string status = (Status == ProgressStatuses.Error) ? $"Error: {Error?.Message}" : Status.ToString();
      if (timeRemaining != null) status += $" - {timeRemaining}";
      ProgressChanged?.Invoke(new ProgressChangedEventArgs(percent, status));
    }

    private WebClient __downloader;

    /// <summary>
    /// The setter moves both handlers from the old client to the new one, so only the current
    /// WebClient reports to this object. Synchronized makes the swap lock on the instance.
    /// </summary>
    private WebClient _downloader
    {
      get { return __downloader; }

      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        DownloadProgressChangedEventHandler progressHandler = downloader_DownloadProgressChanged;
        AsyncCompletedEventHandler completedHandler = downloader_DownloadFileCompleted;
        if (__downloader != null)
        {
          __downloader.DownloadProgressChanged -= progressHandler;
          __downloader.DownloadFileCompleted -= completedHandler;
        }

        __downloader = value;
        if (__downloader != null)
        {
          __downloader.DownloadProgressChanged += progressHandler;
          __downloader.DownloadFileCompleted += completedHandler;
        }
      }
    }

    public Downloader()
    {
      _unZipper = new UnZipWithProgress();
      // Both settings apply to the whole process, not just this downloader: TLS 1.2 for
      // ServicePointManager, and no default proxy.
      ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
      WebRequest.DefaultWebProxy = null;
      _downloader = new WebClient();
      _downloader.Proxy = null;

      ReportProgress(ProgressStatuses.Idle);
    }

    public bool IsBusy()
    {
      // If we are not in some sort of working condition then return false
      var busyStates = new System.Collections.Generic.List<ProgressStatuses>() { ProgressStatuses.Checking, ProgressStatuses.Downloading, ProgressStatuses.Unzipping };
      return busyStates.Any(bs => bs == Status);
    }

    /// <summary>
    /// Probes by taking the lock and releasing it straight away, so the answer can be out of date
    /// as soon as it returns.
    /// </summary>
    static public bool CanGetLock()
    {
      bool ok = SetLock();
      if (ok) ReleaseLock();
      return ok;
    }

    /// <summary>
    /// Differs from ReleaseLock only in passing true as the last argument to Lock.ReleaseLock.
    /// </summary>
    static public void ClearLock()
    {
      Lock.ReleaseLock(Lock.LockTypes.Updating, Environment.MachineName, true);
    }

    public void DownloadCurrentVersionIfMissing()
    {
      // The busy check runs before the lock is taken, so a second call on the same instance fails
      // without touching the lock.
      if (IsBusy()) throw new Exception("Download already in progress on this machine.");
      if (!SetLock()) throw new Exception("Unable to secure lock for download. Is there another instance of Ixmenex running on this machine?");

      try
      {
        ReportProgress(ProgressStatuses.Checking);
        _ss = SystemSettings.GetCachedSystemSettings(10);

        try
        {
          _uv = UpdateVersion.GetByVersion(_ss.CurrentVersion);
        }
        catch (Exception ex)
        {
          ErrorHandling.ReportError("Downloader - DownloadCurrentVersionIfMissing", ex, new System.Collections.Generic.List<string> { "Unable to access license on internet." });
          Error = ex;
          ReportProgress(ProgressStatuses.Error);
          ReleaseLock();
          return;
        }

        // A missing record is created new. An Invalid record, left by ResetDownload after a failed
        // attempt, is deleted and recreated so it can be tried again.
        if (_uv == null) _uv = new UpdateVersion(_ss.CurrentVersion);
        if (_uv.Status == UpdateVersion.Statuses.Invalid)
        {
          _uv.Delete();
          _uv = new UpdateVersion(_ss.CurrentVersion);
        }

        switch (_uv.Status)
        {
          case UpdateVersion.Statuses.FolderCreated:
            // The lock stays held here and is released later in downloader_DownloadFileCompleted
            // once the async download ends.
            DownloadAndUnzip(); // start the process off
            break;
          default:
            ReportProgress(ProgressStatuses.Idle);
            ReleaseLock();
            break;
        }
      }
      catch (Exception ex)
      {
        ResetDownload(ex);
        ReleaseLock();
      }
    }

    private static bool SetLock()
    {
      // Passes a five-minute TimeSpan and this machine's name to Lock.GetLock.
      return Lock.GetLock(Lock.LockTypes.Updating, new TimeSpan(0, 5, 0), Environment.MachineName);
    }

    private static void ReleaseLock()
    {
      Lock.ReleaseLock(Lock.LockTypes.Updating, Environment.MachineName, false);
    }

    public void CancelAnyDownload()
    {
      if (!IsBusy()) return;
      // Cancelling makes WebClient raise DownloadFileCompleted with Cancelled set, and that
      // handler resets again and releases the lock.
      if (_downloader != null) if (_downloader.IsBusy) _downloader.CancelAsync();
      ResetDownload(new Exception("Download cancelled by Ixmenex."));
    }

    private void ResetDownload(Exception ex)
    {
      Error = ex;
      ReportProgress(ProgressStatuses.Error);

      Action<string> deleteAndRetry = (fn) => {
        Retries.Retry(() => { FileUtils.DeleteFile(fn); }, "is being used", 1000, 5, 1.5);
      };

      // get rid of files if they exist
      if (_uv != null)
      {
        deleteAndRetry(_uv.ZipFileName());
        deleteAndRetry(_uv.ChangeLogFileName());
        // The Invalid status makes the next DownloadCurrentVersionIfMissing delete and recreate
        // the record.
        _uv.SetStatus(UpdateVersion.Statuses.Invalid);
      }

      ErrorHandling.LogToFile("Downloader - ResetDownload", ex, null);
    }

    private void DownloadAndUnzip()
    {
      DownloadChangeLog();
      // If the synchronous change-log fetch throws, the zip download never starts and the caller's
      // catch resets the download and releases the lock.
      _downloader.DownloadFileAsync(_uv.ZipUri(), _uv.ZipFileName());
    }

    private void DownloadChangeLog()
    {
      _downloader.DownloadFile(_uv.ChangeLogUri(), _uv.ChangeLogFileName());
    }

    private void downloader_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
    {
      ReportProgress(ProgressStatuses.Downloading, e.ProgressPercentage);
    }

    private void downloader_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
    {
      if (e.Error != null || e.Cancelled)
      {
        // On a cancel e.Error is null, so this falls back to the exception that CancelAnyDownload
        // stored in Error.
        ResetDownload(e.Error ?? Error);
        ReleaseLock();
      }
      else
      {
        try
        {
          UnZip();
          _uv.SetStatus(UpdateVersion.Statuses.Valid);
          ReportProgress(ProgressStatuses.Complete, 100);
        }
        catch (Exception ex)
        {
          ResetDownload(ex);
        }
        // Reached after both a successful and a failed unzip.
        ReleaseLock();
      }
    }

    private UnZipWithProgress __unZipper;
    /// <summary>
    /// Uses the same handler-swapping pattern as _downloader, for the unzipper's Progress event.
    /// </summary>
    private UnZipWithProgress _unZipper
    {
      get { return __unZipper; }

      [MethodImpl(MethodImplOptions.Synchronized)]
      set
      {
        UnZipWithProgress.ProgressEventHandler progressHandler = _unzipper_Progress;
        if (__unZipper != null)
          __unZipper.Progress -= progressHandler;

        __unZipper = value;
        if (__unZipper != null)
          __unZipper.Progress += progressHandler;
      }
    }

    private void UnZip()
    {
      string folderName = _uv.GetFolderName();
      string zipFile = _uv.ZipFileName();
      _unZipper.UnZip(zipFile, folderName);
    }

    private void _unzipper_Progress(ProgressChangedEventArgs arg)
    {
      // UserState carries the time-remaining text that ReportProgress appends to the status
      // string.
      ReportProgress(ProgressStatuses.Unzipping, arg.ProgressPercentage, (string)arg.UserState);
    }

    private UpdateVersion _uv;
    private SystemSettings _ss;
  }
}
