/*
 * Sends one queued message to the server over HttpWebRequest and records the outcome as a success
 * result on the message or as a returned error-coded exception. HandleMessage builds each attempt
 * from the owner's URLs, session id, proxy and cookies. It writes the body gzip-compressed or as a
 * multipart form, and reads the response through ReadResponseStream, which handles gzip. Failed
 * statuses and web exceptions are mapped to ErrorCodes, and the code then decides whether to
 * resend: timeouts and bad gateways spend one retry, two error cases get special handling, and any
 * other failure stops at once.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Text;
using ResponseWare.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using NLog;

namespace ResponseWare
{
    internal class RWRequestObject
    {
        private static Logger logger = LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Supplies the URLs, session id, proxy, cookies and JSON converters for each request, and
        /// receives the queue flag cleared on a closed-polling reply.
        /// </summary>
        private ResponseWareServer _owner     = null;

        public RWRequestObject(ResponseWareServer owner)
        {
            _owner = owner;
        }

        private string ReadResponseStream(WebResponse webResponse)
        {
            string content = null;
            // The header comparison ignores case, and a missing header falls to the plain branch.
            if (String.Compare(webResponse.Headers["Content-Encoding"], "gzip", true) == 0)
            {
                GZipStream compressStream = new GZipStream(webResponse.GetResponseStream(), CompressionMode.Decompress);
                StreamReader streamReader = new StreamReader(compressStream);
                content = streamReader.ReadToEnd();
                compressStream.Close();
                webResponse.GetResponseStream().Close();
            }
            else
            {
                StreamReader streamReader = new StreamReader(webResponse.GetResponseStream());
                content = streamReader.ReadToEnd();
                webResponse.GetResponseStream().Close();
            }
            return content;
        }

        private void WriteFormRequestStream(WebRequest webRequest, string body, Dictionary<string, byte[]> multiPartData)
        {
            // The boundary comes from the current tick count, giving a value like
            // ----------638000000000000000 that is unlikely to occur in the JSON or image bytes.
            string formDataBoundary = "----------" + DateTime.Now.Ticks;
            // Each part starts with a line break, which also ends the previous part's content, as
            // multipart framing needs.
            byte[] beginBoundary = System.Text.Encoding.UTF8.GetBytes("\r\n--" + formDataBoundary + "\r\n");
            byte[] endBoundary = System.Text.Encoding.UTF8.GetBytes("\r\n--" + formDataBoundary + "--\r\n");
            byte[] boundaryBytes = Encoding.ASCII.GetBytes("--" + formDataBoundary + "\r\n");
            // This replaces the application/json content type set in HandleMessage. It must come
            // before GetRequestStream, since headers cannot change once the stream is open.
            webRequest.ContentType = "multipart/form-data; boundary=" + formDataBoundary;
            Stream postDataStream = webRequest.GetRequestStream();
            string jsonFormDataTemplate = "Content-Disposition: form-data; name=\"{0}\"\r\n\r\n{1}";
            string jsonFormData = string.Format(jsonFormDataTemplate, "json", body);
            byte[] jsonContents = System.Text.Encoding.UTF8.GetBytes(jsonFormData);
            postDataStream.Write(beginBoundary, 0, beginBoundary.Length);
            postDataStream.Write(jsonContents, 0, jsonContents.Length);
            // Every image part is named by its dictionary key, labelled image/jpeg and given the
            // same file name, and its bytes are copied in 2048-byte blocks.
            foreach (string imageName in multiPartData.Keys)
            {
                int bytesRead = 0;
                byte[] buffer = new byte[2048];
                string formItemTemplate = "Content-Disposition: form-data; name=\"{0}\"; filename=\"{1}\" \r\nContent-Type: image/jpeg\r\n\r\n";
                string formitem = string.Format(formItemTemplate, imageName, "hotspotimage.jpg");
                byte[] formitembytes = System.Text.Encoding.UTF8.GetBytes(formitem);
                postDataStream.Write(beginBoundary, 0, beginBoundary.Length);
                postDataStream.Write(formitembytes, 0, formitembytes.Length);
                using (MemoryStream stream = new MemoryStream(multiPartData[imageName]))
                {
                    while ((bytesRead = stream.Read(buffer, 0, buffer.Length)) != 0)
                    {
                        postDataStream.Write(buffer, 0, bytesRead);
                    }
                }
            }
            // The closing boundary ends in -- so the server knows no parts follow.
            postDataStream.Write(endBoundary, 0, endBoundary.Length);
            postDataStream.Close();
        }

        private void WriteRequestStream(WebRequest webRequest, string body)
        {
            byte[] byteArray = null;
            // A null body writes nothing, leaving the request with no content.
            if (body == null)
            {
                return;
            }
            // The header is set by HandleMessage only for a non-empty, non-multipart body, so only
            // those bodies are compressed here.
            if (webRequest.Headers["Content-Encoding"] == "gzip")
            {
                byteArray = System.Text.Encoding.UTF8.GetBytes(body);
                GZipStream compressStream = new GZipStream(webRequest.GetRequestStream(), CompressionMode.Compress);
                compressStream.Write(byteArray, 0, byteArray.Length);
                compressStream.Close();
                webRequest.GetRequestStream().Close();
            }
            else
            {
                Stream postDataStream = webRequest.GetRequestStream();
                byteArray = System.Text.Encoding.UTF8.GetBytes(body);
                postDataStream.Write(byteArray, 0, byteArray.Length);
                postDataStream.Close();
            }
        }


        public ResponseWareException HandleMessage(LorvoniaCommMessage message)
        {
            HttpWebRequest httpWebRequest = null;
            HttpWebResponse httpWebResponse = null;
            String body = null;

            ResponseWareException failure = null;

            // Loops until the message has a result or its retries run out. With RetryCount already
            // 0 nothing is sent, Result stays null and null is returned.
            while (message.RetryCount > 0 && message.Result == null)
            {
                failure = null;

                // A new request is built on every attempt because an HttpWebRequest cannot be sent
                // twice; {session} in the message URI becomes the owner's session id.
                if (message.UseBaseUrl)
                    httpWebRequest = (HttpWebRequest)WebRequest.Create(_owner._baseUrl + message.Uri.Replace("{session}", _owner.SessionId));
                else
                    httpWebRequest = (HttpWebRequest)WebRequest.Create(_owner._instructorLegacyUrl + message.Uri.Replace("{session}", _owner.SessionId));

                try
                {
                    // The timeout limits the wait for both the request stream and the response.
                    httpWebRequest.Timeout = ResponseWareServer.DEFAULT_TIMEOUT;
                    httpWebRequest.Method = message.Method;
                    httpWebRequest.Proxy = _owner._proxy;
                    httpWebRequest.ContentType = "application/json";
                    httpWebRequest.Accept = "application/json";
                    httpWebRequest.Headers.Add("Api-Version", message.Version);

                    httpWebRequest.Headers.Add("Accept-Encoding", "gzip");
                    httpWebRequest.Headers.Add("Application-Id", "YOUR-APPLICATION-ID");
                    httpWebRequest.Headers.Add("Application-Secret", ResponseWareServer.GetSecret());

                    // Copy cookies from server
                    if (_owner._cookies != null)
                    {
                        // HttpWebRequest has no cookie container by default, so cookies could not
                        // be attached without creating one.
                        if (httpWebRequest.CookieContainer == null)
                        {
                            httpWebRequest.CookieContainer = new CookieContainer();
                        }
                        foreach (Cookie cookie in _owner._cookies)
                        {

                            // Each stored cookie is copied with path / and the domain taken from
                            // this request's URI, and registered under the base URL.
                            httpWebRequest.CookieContainer.Add(new Uri(_owner._baseUrl + "/"), new Cookie(cookie.Name, cookie.Value, "/", _owner.ExtractDomainFromURL(httpWebRequest.RequestUri)));
                        }
                    }

                    try
                    {
                        logger.Trace("Sending message " + message.type);

                        body = message.GetMessageBody();

                        if (!string.IsNullOrEmpty(body))
                        {
                            logger.Trace("BODY : " + body);
                            // A multipart form is written as it is, so only the plain body is said to be zipped
                            if (!message.IsMultiPartFileRequest) httpWebRequest.Headers.Add("Content-Encoding", "gzip");
                        }

                        if (message.IsMultiPartFileRequest)
                        {
                            WriteFormRequestStream(httpWebRequest, body, message.GetMultiPartFileData);
                        }
                        else
                        {
                            WriteRequestStream(httpWebRequest, body);
                        }

                        // GetResponse throws a WebException for error statuses, so failed replies
                        // arrive through the catch below with the response attached.
                        httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse();

                        if (message.CanHandleBody)
                        {
                            body = ReadResponseStream(httpWebResponse);
                            message.HandleBody(body);
                        }

                        logger.Trace("Sent message " + message.type);
                    }
                    catch (WebException SendException)
                    {
                        logger.Trace("Send failure " + message.type);
                        // The response is null when no reply came, such as on a connection
                        // failure. A timeout is recorded now, and any other error is decided from
                        // the status code below.
                        httpWebResponse = (HttpWebResponse)SendException.Response;
                        if (SendException.Status == WebExceptionStatus.Timeout)
                        {
                            failure = new ResponseWareException(ErrorCodes.TIME_OUT);
                        }
                    }

                    // A missing response without a recorded timeout is reported as UNKNOWN_ERROR.
                    if (httpWebResponse == null)
                    {
                        if (failure == null)
                        {
                            failure = new ResponseWareException(ErrorCodes.UNKNOWN_ERROR);
                        }
                    }
                    else
                    {
                        // A 400 reply carries a JSON error body that GetErrorResult turns into a
                        // specific code. A body that is not valid JSON makes DeserializeObject
                        // throw, and the general catch below reports UNKNOWN_ERROR.
                        if (httpWebResponse.StatusCode == HttpStatusCode.BadRequest)
                        {
                            body = ReadResponseStream(httpWebResponse);
                            logger.Trace("Got " + httpWebResponse.StatusCode + " with body:\n" + body);

                            if (message.CanHandleBody)
                            {
                                message.HandleBody(body);
                            }

                            // Parse the JSON error
                            LorvoniaCommEvent eventData = (LorvoniaCommEvent)JsonConvert.DeserializeObject(
                                body,
                                typeof(LorvoniaCommEvent),
                                new JsonConverter[] { _owner.responsewareJsonConverter, _owner.jsonDateConverter });

                            failure = ResponseWareException.GetErrorResult(eventData);
                        }
                        else if (httpWebResponse.StatusCode < HttpStatusCode.OK || httpWebResponse.StatusCode >= HttpStatusCode.MultipleChoices)
                        {
                            switch (httpWebResponse.StatusCode)
                            {
                                case HttpStatusCode.RequestTimeout:
                                    failure = new ResponseWareException(ErrorCodes.TIME_OUT);
                                    break;
                                case HttpStatusCode.MethodNotAllowed:
                                    failure = new ResponseWareException(ErrorCodes.BAD_REQUEST);
                                    break;
                                case HttpStatusCode.Unauthorized:
                                    failure = new ResponseWareException(ErrorCodes.UNAUTHORIZED);
                                    break;
                                case HttpStatusCode.InternalServerError:
                                    failure = new ResponseWareException(ErrorCodes.INTERNAL_ERROR);
                                    break;
                                case HttpStatusCode.ProxyAuthenticationRequired:
                                    failure = new ResponseWareException(ErrorCodes.PROXY_AUTHENTICATION_FAILED);
                                    break;
                                case HttpStatusCode.RequestEntityTooLarge:
                                    failure = new ResponseWareException(ErrorCodes.VALIDATION_ERROR);
                                    break;
                                case HttpStatusCode.BadGateway:
                                    failure = new ResponseWareException(ErrorCodes.BAD_GATEWAY);
                                    break;
                                default:
                                    failure = new ResponseWareException(ErrorCodes.UNKNOWN_ERROR);
                                    break;
                            }
                        }
                    }
                    // An unread answer keeps its connection until closed
                    httpWebResponse?.Close();
                    // Success is recorded only when no failure was set, whether or not the message
                    // reads the reply body.
                    if (failure == null)
                    {
                        message.Result = ResponseWareResult.CreateSuccess();
                    }
                }
                catch (WebException ex)
                {
                    // Catches WebExceptions raised outside the inner block, such as while reading
                    // a 400 reply body.
                    switch (ex.Status)
                    {
                        case WebExceptionStatus.NameResolutionFailure:
                            failure = new ResponseWareException(ErrorCodes.NAME_RESOLUTION_FAILED);
                            break;
                        case WebExceptionStatus.ProxyNameResolutionFailure:
                            failure = new ResponseWareException(ErrorCodes.PROXY_RESOLUTION_FAILED);
                            break;
                        case WebExceptionStatus.Timeout:
                            failure = new ResponseWareException(ErrorCodes.TIME_OUT);
                            break;
                        default:
                            failure = new ResponseWareException(ErrorCodes.UNKNOWN_ERROR);
                            break;
                    }
                }
                catch (Exception ex)
                {
                    failure = new ResponseWareException(ErrorCodes.UNKNOWN_ERROR);
                    logger.Error(ex, "Exception occurred while handling ResponseWare message '" + message.type + "'");
                }

                if (failure != null)
                {
                    logger.Error(failure, "Error sending " + message.type);

                    // Timeouts and bad gateways spend one retry and loop again; for example,
                    // RetryCount 3 and three timeouts mean three attempts and a returned TIME_OUT.
                    if (failure.FailureCode == ErrorCodes.TIME_OUT || failure.FailureCode == ErrorCodes.BAD_GATEWAY)
                    {
                        message.RetryCount = message.RetryCount - 1;
                    }
                    else if (failure.FailureCode != ErrorCodes.BAD_GATEWAY)
                    {
                        if (failure.FailureCode == ErrorCodes.POLLING_CLOSED)
                        {
                            // For these two message types a closed poll counts as success and
                            // clears the owner's waiting flag. The loop then ends because Result
                            // is set, and this POLLING_CLOSED failure is what the method returns.
                            if (message is ClosePollingMessage || message is PresentationModeMessage)
                            {
                                message.Result = ResponseWareResult.CreateSuccess();
                                _owner._waitingForQueueClear = false;

                                continue;
                            }
                        }

                        // The question is resent without its html at the cost of one retry; for
                        // example, RetryCount 3 and a 413 reply give a second attempt with
                        // RetryCount 2.
                        if (failure.FailureCode == ErrorCodes.VALIDATION_ERROR && message is StartQuestionPollingMessage)
                        {
                            StartQuestionPollingMessage tempMessage = (StartQuestionPollingMessage)message;
                            tempMessage.question.html = null;
                            message.RetryCount = message.RetryCount - 1;
                        }
                        else
                        {
                            // Any other failure ends the loop at once, and that failure is
                            // returned.
                            message.RetryCount = 0;
                        }
                    }
                }
            }
            return failure;
        }

    }
}
