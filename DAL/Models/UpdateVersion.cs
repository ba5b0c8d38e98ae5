/*
 * Keeps a site version's folder and its update_versions row in step. The public constructor
 * creates both, and GetByVersion rebuilds an object from the row alone without touching the disk.
 * SetStatus writes the database before the field, and Delete removes the row, then the folder.
 * Every path and server address is derived from settings read through a ten-minute cache, so a
 * changed versions folder or update URL can take up to ten minutes to show here.
 */
using System;
using System.IO;

namespace DAL.Models
{
  // A version of the site kept in its own folder, with its row in update_versions.
  public class UpdateVersion
  {
    public enum Statuses
    {
      FolderCreated,
      Valid,
      Invalid
    }

    public string Version { get; }
    public Statuses Status { get; private set; }

    private UpdateVersion(string version, Statuses status)
    {
      Version = version;
      Status = status;
    }

    // Creates the version's folder and its row, as FolderCreated.
    public UpdateVersion(string version) : this(version, Statuses.FolderCreated)
    {
      Directory.CreateDirectory(GetFolderName());
      Db.Execute("INSERT INTO update_versions (version, status) VALUES (@version, @status)",
        "version", version, "status", Status.ToString());
    }

    public static UpdateVersion GetByVersion(string version)
    {
      var status = (string)Db.Execute("SELECT status FROM update_versions WHERE version = @version", "version", version);
      // A missing row gives null, while a status text that is not one of the enum names makes
      // Enum.Parse throw.
      return status == null ? null : new UpdateVersion(version, (Statuses)Enum.Parse(typeof(Statuses), status));
    }

    public void SetStatus(Statuses status)
    {
      Db.Execute("UPDATE update_versions SET status = @status WHERE version = @version",
        "status", status.ToString(), "version", Version);
      Status = status;
    }

    // Deletes the row and the folder.
    public void Delete()
    {
      Db.Execute("DELETE FROM update_versions WHERE version = @version", "version", Version);
      if (Directory.Exists(GetFolderName())) Directory.Delete(GetFolderName(), true);
    }

    private static SystemSettings Settings => SystemSettings.GetCachedSystemSettings(10);

    public string GetFolderName() => Path.Combine(Settings.VersionsFolder, Version);
    public string ZipFileName() => Path.Combine(GetFolderName(), Version + ".zip");
    public string ChangeLogFileName() => Path.Combine(GetFolderName(), "changelog.txt");
    public Uri ZipUri() => ServerUri(Version + ".zip");
    public Uri ChangeLogUri() => ServerUri(Version + ".changelog.txt");
    /// <summary>
    /// TrimEnd keeps a single slash between the parts: an UpdateUrl of base/ with version 1.0 gives
    /// base/1.0.zip, and so does base with no slash.
    /// </summary>
    private static Uri ServerUri(string file) => new Uri($"{Settings.UpdateUrl.TrimEnd('/')}/{file}");
  }
}
