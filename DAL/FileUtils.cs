/*
 * Deletes the file only when it exists, so an absent path is not an error.
 */
using System.IO;

namespace DAL
{
  public static class FileUtils
  {
    public static void DeleteFile(string path)
    {
      if (File.Exists(path)) File.Delete(path);
    }
  }
}
