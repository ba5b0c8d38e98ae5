using System;
using System.Threading;

namespace DAL
{
  public static class Retries
  {
    // Tries the action again while it throws an exception whose message holds messagePart, waiting
    // delayMs, then backoff times as long, until tries run out; other exceptions are thrown at once.
    public static void Retry(Action action, string messagePart, int delayMs, int tries, double backoff)
    {
      for (int attempt = 1; ; attempt++)
      {
        try
        {
          action();
          return;
        }
        catch (Exception ex) when (attempt < tries && ex.Message.Contains(messagePart))
        {
          Thread.Sleep(delayMs);
          delayMs = (int)(delayMs * backoff);
        }
      }
    }
  }
}
