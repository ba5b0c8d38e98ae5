/*
 * Builds plain-text error reports and either posts them to an error server or appends them to a
 * per-project log file. Report is the one formatter both paths share: project, machine, source and
 * message lines, then any extra lines. When asked to send, ErrorLogger.LogToFile sends first,
 * through a reporter whose address comes from IXMENEX_ERROR_URL, so a failed send throws before
 * anything is written to the log.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

namespace ErrorReporter
{
  // Sends error reports to the error server by HTTP POST; a send that fails throws.
  public class ErrorReporter
  {
    private readonly string _projectName;
    private readonly string _serverUrl;

    // serverUrl null: the address in the environment variable IXMENEX_ERROR_URL.
    public ErrorReporter(string projectName, string serverUrl)
    {
      _projectName = projectName;
      _serverUrl = serverUrl;
    }

    public void SendError(string source, Exception ex, string[] additionalInfo)
    {
      SendMessage(source, ErrorLogger.Describe(ex), additionalInfo);
    }

    public void SendMessage(string source, string message, string[] additionalInfo)
    {
      Send(ErrorLogger.Report(_projectName, source, message, additionalInfo));
    }

    internal void Send(string report)
    {
      // A null Proxy makes the client connect directly, and UTF8 sets how the posted text is
      // encoded.
      using (var client = new WebClient { Proxy = null, Encoding = Encoding.UTF8 })
        client.UploadString(_serverUrl ?? Environment.GetEnvironmentVariable("IXMENEX_ERROR_URL"), report);
    }
  }

  // Appends reports to <local application data>/Ixmenex/Logs/<project>.log; sendReport also sends them.
  public static class ErrorLogger
  {
    public static void LogToFile(string projectName, Exception ex, string[] additionalInfo, bool sendReport)
    {
      LogToFile(projectName, null, ex, additionalInfo, sendReport);
    }

    public static void LogToFile(string projectName, string source, Exception ex, string[] additionalInfo, bool sendReport)
    {
      LogToFile(projectName, source, Describe(ex), additionalInfo, sendReport);
    }

    public static void LogToFile(string projectName, string source, string message, string[] additionalInfo, bool sendReport)
    {
      string report = Report(projectName, source, message, additionalInfo);
      if (sendReport) new ErrorReporter(projectName, null).Send(report);
      string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Ixmenex", "Logs");
      Directory.CreateDirectory(folder);
      // Each entry starts with a local timestamp line, and the report already ends in a newline,
      // so the added newline leaves a blank line between entries.
      File.AppendAllText(Path.Combine(folder, projectName + ".log"), $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}{Environment.NewLine}{report}{Environment.NewLine}");
    }

    internal static string Describe(Exception ex)
    {
      // Only the outer exception's type, message and stack trace are written, so inner exceptions
      // do not appear.
      return $"{ex.GetType().FullName}: {ex.Message}{Environment.NewLine}{ex.StackTrace}";
    }

    internal static string Report(string projectName, string source, string text, string[] additionalInfo)
    {
      // A null source still yields a bare "Source: " line, because concatenating null adds
      // nothing.
      var lines = new List<string> { "Project: " + projectName, "Machine: " + Environment.MachineName, "Source: " + source, text };
      if (additionalInfo != null) lines.AddRange(additionalInfo);
      return string.Join(Environment.NewLine, lines) + Environment.NewLine;
    }
  }
}
