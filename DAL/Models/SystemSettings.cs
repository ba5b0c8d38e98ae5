using System;

namespace DAL.Models
{
  // The site's settings row.
  public class SystemSettings
  {
    private static SystemSettings _cached;
    private static DateTime _readAt;

    public string CurrentVersion { get; private set; }
    // The update server's base address, where each version's zip and change log are.
    public string UpdateUrl { get; private set; }
    // The folder that each version gets a folder in.
    public string VersionsFolder { get; private set; }

    // Reads the row again when the copy in hand is older than the given minutes.
    public static SystemSettings GetCachedSystemSettings(int minutes)
    {
      if (_cached == null || DateTime.Now - _readAt > TimeSpan.FromMinutes(minutes))
      {
        var row = (string[])Db.Execute("SELECT ARRAY[current_version, update_url, versions_folder] FROM system_settings LIMIT 1");
        if (row == null) throw new InvalidOperationException("The system_settings table has no row.");
        _cached = new SystemSettings { CurrentVersion = row[0], UpdateUrl = row[1], VersionsFolder = row[2] };
        _readAt = DateTime.Now;
      }
      return _cached;
    }
  }
}
