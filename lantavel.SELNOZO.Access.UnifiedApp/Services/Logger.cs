/*
 * Builds a tagged line for the info, warning and error levels from the given message, stamped with
 * local time in round-trip format.
 */
using System;

using lantavel.SELNOZO.Access.UnifiedApp.Models;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
  class Logger : Singleton<Logger>
  {
    public Logger() { }

    public void Info(string message)
    {
      message = $"UnifiedApp | INFO |{DateTime.Now:o}| {message} ";
    }

    public void Warn(string message)
    {
      message = $"UnifiedApp | WARN |{DateTime.Now:o}| {message} ";
    }

    public void Error(string message)
    {
      message = $"UnifiedApp | ERROR |{DateTime.Now:o}| {message} ";
    }
  }
}
