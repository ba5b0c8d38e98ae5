/*
 * Static helpers that label every log or report with "UpdateIxmenex". Each turns the optional list
 * of extra strings into an array, keeping null as null. The LogToFile overloads pass it to
 * ErrorLogger for file logging. ReportError and SendMessage pass it to a shared ErrorReporter that
 * is created on first use and then reused.
 */
using ErrorReporter;
using System;
using System.Collections.Generic;

namespace UpdateIxmenex
{
  internal static class ErrorHandling
  {
    /// <summary>
    /// Created by whichever of ReportError or SendMessage runs first, then shared by both.
    /// </summary>
    static private ErrorReporter.ErrorReporter _errorSender;

    // Log the specified exception
    static public void LogToFile(Exception ex, List<string> additionalInfo = null)
    {
      string[] addInfo = (additionalInfo != null) ? additionalInfo.ToArray() : null;
      ErrorLogger.LogToFile("UpdateIxmenex", ex, addInfo, false);
    }

    static public void LogToFile(string source, Exception ex, List<string> additionalInfo = null)
    {
      string[] addInfo = (additionalInfo != null) ? additionalInfo.ToArray() : null;
      ErrorLogger.LogToFile("UpdateIxmenex", source, ex, addInfo, false);
    }

    static public void LogToFile(string source, string message, List<string> additionalInfo = null)
    {
      string[] addInfo = (additionalInfo != null) ? additionalInfo.ToArray() : null;
      ErrorLogger.LogToFile("UpdateIxmenex", source, message, addInfo, false);
    }

    static public void ReportError(string source, Exception ex, List<string> additionalInfo = null)
    {
      if (_errorSender == null) _errorSender = new ErrorReporter.ErrorReporter("UpdateIxmenex", null);
      string[] addInfo = (additionalInfo != null) ? additionalInfo.ToArray() : null;
      _errorSender.SendError(source, ex, addInfo);
    }

    static public void SendMessage(string source, string msg, List<string> additionalInfo = null)
    {
      if (_errorSender == null) _errorSender = new ErrorReporter.ErrorReporter("UpdateIxmenex", null);
      string[] addInfo = (additionalInfo != null) ? additionalInfo.ToArray() : null;
      _errorSender.SendMessage(source, msg, addInfo);
    }
  }
}
