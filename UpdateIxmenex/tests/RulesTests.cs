/*
 * Checks the database Updating lock, Retries.Retry and UnZipWithProgress against their stated
 * rules. The lock test opens and closes with a forced release, so no lock row carries over between
 * tests.
 */
using DAL;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using Xunit;
using Zipper;

namespace UpdateIxmenex.Tests
{
  public class RulesTests
  {
    private const Lock.LockTypes Updating = Lock.LockTypes.Updating;

    [Fact]
    public void LockHasOneHolderUntilReleasedForcedOrExpired()
    {
      TimeSpan minutes = TimeSpan.FromMinutes(5);
      Lock.ReleaseLock(Updating, "", true);
      Assert.True(Lock.GetLock(Updating, minutes, "a"));
      // A second take by the same owner also fails, because the conflict update runs only once the
      // held lock has expired.
      Assert.False(Lock.GetLock(Updating, minutes, "a"));
      Assert.False(Lock.GetLock(Updating, minutes, "b"));

      Lock.ReleaseLock(Updating, "b", false);
      Assert.False(Lock.GetLock(Updating, minutes, "b"));
      Lock.ReleaseLock(Updating, "b", true);
      Assert.True(Lock.GetLock(Updating, minutes, "b"));

      Thread.Sleep(50);
      // After 50 ms, a 10 ms timeout counts b's lock as expired, so a takes it over.
      Assert.True(Lock.GetLock(Updating, TimeSpan.FromMilliseconds(10), "a"));
      Lock.ReleaseLock(Updating, "a", false);
      Assert.True(Lock.GetLock(Updating, minutes, "b"));
      Lock.ReleaseLock(Updating, "", true);
    }

    [Fact]
    public void RetryRepeatsOnlyMatchingMessagesUntilTriesRunOut()
    {
      int calls = 0;
      // The action fails twice and then succeeds, so calls reaches 3; both waits are 1 ms, since
      // (int)(1 * 1.5) is 1.
      Retries.Retry(() => { if (++calls < 3) throw new IOException("file is being used"); }, "is being used", 1, 5, 1.5);
      Assert.Equal(3, calls);

      calls = 0;
      // On the fourth try attempt < tries is false, so that failure is thrown, after four calls.
      Assert.Throws<IOException>(() => Retries.Retry(() => { calls++; throw new IOException("is being used"); }, "is being used", 1, 4, 2));
      Assert.Equal(4, calls);

      calls = 0;
      Assert.Throws<InvalidOperationException>(() => Retries.Retry(() => { calls++; throw new InvalidOperationException("other"); }, "is being used", 1, 4, 2));
      Assert.Equal(1, calls);
    }

    [Fact]
    public void UnZipOverwritesAndReportsProgressToHundred()
    {
      string folder = Path.Combine(Path.GetTempPath(), "ixmenex-test-unzip"), zipFile = folder + ".zip";
      Directory.CreateDirectory(folder);
      File.WriteAllText(Path.Combine(folder, "1"), "old");
      File.WriteAllBytes(zipFile, DownloaderTests.MakeZip("1", "2", "b/3", "4"));
      var percents = new List<int>();
      string remaining = null;
      var unZipper = new UnZipWithProgress();
      unZipper.Progress += e => { percents.Add(e.ProgressPercentage); remaining = (string)e.UserState; };

      unZipper.UnZip(zipFile, folder);

      // Four entries give 25, 50, 75 and 100; the b folder is created before b/3 is extracted.
      Assert.Equal(new[] { 25, 50, 75, 100 }, percents);
      Assert.EndsWith("remaining", remaining);
      Assert.Equal("new 1", File.ReadAllText(Path.Combine(folder, "1")));
    }
  }
}
