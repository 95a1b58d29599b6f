/*
 * Outcome of a server operation: a success flag, a failure code and the causing exception, if any.
 * CreateFailure logs each failure through NLog before returning it, while CreateSuccess logs
 * nothing.
 */
using NLog;
using System;

namespace ResponseWare
{
  public class ResponseWareResult
  {
    private static Logger logger = LogManager.GetCurrentClassLogger();
    public bool Success = true;
    /// <summary>
    /// Keeps UNKNOWN_ERROR on a success, so it means something only when Success is false.
    /// </summary>
    public ErrorCodes Failure = ErrorCodes.UNKNOWN_ERROR;
    public Exception Exception = null;

    internal static ResponseWareResult CreateSuccess()
    {
      return new ResponseWareResult()
      {
        Success = true
      };
    }
    private static string  GetExceptionText(Exception exception)
    {
      string exceptionText = null;
      if (exception != null)
      {
        exceptionText = "Exception '" + exception.Message + "' occured at:\r\n" + exception.StackTrace;
        if (exception.InnerException != null)
        {
          exceptionText += "\r\nCaused by:\r\n" + GetExceptionText(exception.InnerException);
        }
      }
      return exceptionText;
    }

    internal static ResponseWareResult CreateFailure(
      ErrorCodes Failure,
      Exception RootException)
    {
      // With an exception, the logger also records its details; with a null root only the code
      // name is logged, e.g. "ResponseWareServer failure SESSION_NOT_FOUND".
      if (RootException != null)
        ResponseWareResult.logger.Error(RootException, "ResponseWareServer failure " + Enum.GetName(typeof(ErrorCodes), Failure));
      else
        ResponseWareResult.logger.Error("ResponseWareServer failure " + Enum.GetName(typeof(ErrorCodes), Failure));
      return new ResponseWareResult()
      {
        Success = false,
        Failure = Failure,
        Exception = RootException
      };
    }
  }
}
