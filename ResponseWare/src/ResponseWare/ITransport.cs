/*
 * Defines the error codes carried by request failures and the contract for the socket transport
 * that the Atmosphere class drives.
 */
using System;
using System.Collections.Generic;
using System.Net;
using QualeNo.ResponseSource.ResponseWare;

namespace ResponseWare
{
    /// <summary>
    /// The values are not contiguous. HandleMessage maps HTTP and web exception statuses onto some
    /// of them and branches on TIME_OUT, BAD_GATEWAY, VALIDATION_ERROR and POLLING_CLOSED.
    /// </summary>
    public enum ErrorCodes
    {
        SUCCESS = 0,
        BAD_REQUEST = 1,
        UNAUTHORIZED = 2,
        INTERNAL_ERROR = 10,
        INVALID_RESPONSE = 11,

        NOT_RESPONSE_WARE_SERVER = 20,
        TIME_OUT = 21,
        NAME_RESOLUTION_FAILED = 22,
        PROXY_RESOLUTION_FAILED = 23,
        PROXY_AUTHENTICATION_FAILED = 24,

        UNKNOWN_ERROR = 50,
        SESSION_NOT_FOUND = 51,
        VALIDATION_ERROR = 52,
        INVALID_API = 60,
        INVALID_STATE = 70,
        COMPLETED_WITH_ERRORS = 80,
        BAD_GATEWAY = 90,

        RESERVED_LIMIT_EXCEEDED = 202,
        SESSION_IN_USE = 204,
        SESSION_NOT_RESERVED = 301,
        SESSION_NOT_AVAILABLE = 402,
        SELF_PACED_SESSION = 450,
        NO_QUESTION_LIST = 451,
        EXISTING_SESSION_DATA = 452,
        NOT_AUTO_LIST = 453,
        QUESTIONLIST_DOES_NOT_MATCH = 455,

        POLLING_CLOSED = 601,
        POLLING_IS_OPEN = 610,

        MESSAGE_TOO_LONG = 701,
        PARTICIPANT_NOT_IN_SESSION = 702,

        COURSE_NOT_FOUND = 801,
        COURSE_NOT_ACTIVE = 802
    }

    /// <summary>
    /// Its events use delegate types nested in Atmosphere, which listens to ReceivedMessage for raw
    /// text chunks and to ConnectionDisruption. Dispose is a plain member rather than IDisposable,
    /// so a using statement cannot manage it.
    /// </summary>
    interface ITransport
    {
        event Atmosphere.ReceivedMessageEventHandler ReceivedMessage;
        event Atmosphere.ConnectionDisruptionEventHandler ConnectionDisruption;
        event Atmosphere.ParsingErrorEventHandler ParsingError;
        bool IsConnected { get; }
        DateTime LastMessage { get; }
        string Name { get; }
        bool OpenConnection(Uri url, List<Cookie> cookies);
        void CloseConnection();
        bool TestConnection();
        void SendMessage(string data);
        void Dispose();
    }

}
