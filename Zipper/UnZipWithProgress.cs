using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;

namespace Zipper
{
  public class UnZipWithProgress
  {
    public delegate void ProgressEventHandler(ProgressChangedEventArgs args);

    // After each entry: the percent done, and the time remaining as text in UserState.
    public event ProgressEventHandler Progress;

    // Extracts every entry into the folder, overwriting files that are there.
    public void UnZip(string zipFile, string folder)
    {
      var watch = Stopwatch.StartNew();
      using (ZipArchive zip = ZipFile.OpenRead(zipFile))
      {
        int total = zip.Entries.Count, done = 0;
        foreach (ZipArchiveEntry entry in zip.Entries)
        {
          string path = Path.Combine(folder, entry.FullName);
          Directory.CreateDirectory(Path.GetDirectoryName(path));
          if (entry.Name != "") entry.ExtractToFile(path, true);
          done++;
          var remaining = TimeSpan.FromTicks(watch.Elapsed.Ticks * (total - done) / done);
          Progress?.Invoke(new ProgressChangedEventArgs(done * 100 / total, $"{remaining:hh\\:mm\\:ss} remaining"));
        }
      }
    }
  }
}
