using System;

namespace DAL
{
  // One holder a lock type at a time; a lock older than the timeout may be taken over.
  public static class Lock
  {
    public enum LockTypes
    {
      Updating
    }

    public static bool GetLock(LockTypes type, TimeSpan timeout, string owner)
    {
      return Db.Execute(
        "INSERT INTO locks (lock_type, owner, taken_at) VALUES (@type, @owner, now()) " +
        "ON CONFLICT (lock_type) DO UPDATE SET owner = @owner, taken_at = now() WHERE locks.taken_at < now() - @timeout RETURNING 1",
        "type", type.ToString(), "owner", owner, "timeout", timeout) != null;
    }

    public static void ReleaseLock(LockTypes type, string owner, bool force)
    {
      Db.Execute("DELETE FROM locks WHERE lock_type = @type AND (owner = @owner OR @force)",
        "type", type.ToString(), "owner", owner, "force", force);
    }
  }
}
