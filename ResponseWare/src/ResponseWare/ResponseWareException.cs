/*
 * Exception carrying an ErrorCodes value, with a message built from that code's name. For example,
 * SESSION_IN_USE yields "ResponseWare SESSION_IN_USE exception". GetErrorResult turns the type
 * string of a server error event into one of these exceptions.
 */
using System;

namespace ResponseWare
{
  public class ResponseWareException : Exception
  {
    internal ErrorCodes _FailureCode;

    /// <summary>
    /// The base Exception gets no message here; Message is overridden instead.
    /// </summary>
    public ResponseWareException(ErrorCodes ErrorCode)
    {
      this._FailureCode = ErrorCode;
    }

    public ErrorCodes FailureCode
    {
      get
      {
        return this._FailureCode;
      }
    }

    public override string Message
    {
      get
      {
        // Enum ToString gives the member name, or the bare number for a value with no named
        // member.
        return "ResponseWare " + this._FailureCode.ToString() + " exception";
      }
    }

    /// <summary>
    /// A null event maps to VALIDATION_ERROR, and any type string not listed maps to UNKNOWN_ERROR.
    /// Matching is exact and case-sensitive, so "session_in_use" becomes UNKNOWN_ERROR. Three names
    /// change on the way: CONVERTER_ERROR becomes INTERNAL_ERROR, POLLING_CURRENTLY_OPEN becomes
    /// POLLING_IS_OPEN, and OVER_LIMIT_ERROR becomes RESERVED_LIMIT_EXCEEDED.
    /// </summary>
    internal static ResponseWareException GetErrorResult(LorvoniaCommEvent errorResponse)
    {
      ResponseWareException wareException;
      if (errorResponse == null)
      {
        wareException = new ResponseWareException(ErrorCodes.VALIDATION_ERROR);
      }
      else
      {
        switch (errorResponse.type)
        {
          case "CONVERTER_ERROR":
            wareException = new ResponseWareException(ErrorCodes.INTERNAL_ERROR);
            break;
          case "VALIDATION_ERROR":
            wareException = new ResponseWareException(ErrorCodes.VALIDATION_ERROR);
            break;
          case "POLLING_CLOSED":
            wareException = new ResponseWareException(ErrorCodes.POLLING_CLOSED);
            break;
          case "POLLING_CURRENTLY_OPEN":
            wareException = new ResponseWareException(ErrorCodes.POLLING_IS_OPEN);
            break;
          case "SESSION_NOT_FOUND":
            wareException = new ResponseWareException(ErrorCodes.SESSION_NOT_FOUND);
            break;
          case "SESSION_IN_USE":
            wareException = new ResponseWareException(ErrorCodes.SESSION_IN_USE);
            break;
          case "SESSION_NOT_AVAILABLE":
            wareException = new ResponseWareException(ErrorCodes.SESSION_NOT_AVAILABLE);
            break;
          case "OVER_LIMIT_ERROR":
            wareException = new ResponseWareException(ErrorCodes.RESERVED_LIMIT_EXCEEDED);
            break;
          case "PARTICIPANT_NOT_IN_SESSION":
            wareException = new ResponseWareException(ErrorCodes.PARTICIPANT_NOT_IN_SESSION);
            break;
          case "INVALID_STATE":
            wareException = new ResponseWareException(ErrorCodes.INVALID_STATE);
            break;
          case "COMPLETED_WITH_ERRORS":
            wareException = new ResponseWareException(ErrorCodes.COMPLETED_WITH_ERRORS);
            break;
          default:
            wareException = new ResponseWareException(ErrorCodes.UNKNOWN_ERROR);
            break;
        }
      }
      return wareException;
    }
  }
}
