/*
 * Uploads JPEG image data to a content service in two steps and hands back either a file id or a
 * download URL. Initialize sets up one shared instance from a base URL and an IRequestHandler,
 * replacing any earlier one, and Terminate clears it. UploadImage first posts a JSON description
 * holding the SHA-256 hash and byte length of the data. When the reply carries a file id and an
 * upload URL, it then PUTs the raw bytes to that URL with an image/jpeg content type.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Drawing.Imaging;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Security.Policy;
using System.Text;
using NLog;
using Newtonsoft.Json;
using BelviTroApi.Models;

namespace BelviTroApi.Servers
{
    public class ContentServer
    {
        public const string AUTHENTICATION_EXCEPTION = "AUTHENTICATION_EXCEPTION";
        private static NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();
        static private ContentServer _instance;
        private const string UPLOAD_IMAGE_URI = "/content/files/upload";

        private string _url;
        private IRequestHandler requestHandler;

        public static ContentServer Instance
        {
            get { return _instance; }
        }

        public static void Initialize(string url, IRequestHandler requestHandler)
        {
            if (string.IsNullOrEmpty(url))
            {
                throw new ArgumentException("url is required to use the ContentServer");
            }

            _instance = new ContentServer(url, requestHandler);
        }

        public static void Terminate()
        {
            _instance = null;
        }

        public string ImageUploadURL
        {
            get { return ApiRequestHandler.ConstructUri(_url, "/images/"); }
        }

        private ContentServer(string url, IRequestHandler serverHandler)
        {
            _url = url;
            requestHandler = serverHandler;
        }


        /// <summary> Uploads the image. </summary>
        /// <param name="name">The name.</param>
        /// <param name="fileData">The byte[]</param>
        public string UploadImage(string name, byte[] fileData, bool getUrl = false)
        {
            // fileData is hashed before the try block, so a null array throws before anything is
            // logged or sent.
            var sha256 = SHA256.Create();
            string fileId = null;
            string downloadUrl = null;
            UploadFileRequest request = UploadFileRequest.PrepJPG();
            // The 32-byte digest becomes a 64-character lowercase hex string through HexString.
            request.hash = HexString(sha256.ComputeHash(fileData));
            request.contentLength = fileData.Length;

            UploadFileResponse response = null;
            string bodyString = null;
            try
            {
                bodyString = JsonConvert.SerializeObject(request);
                response = JsonConvert.DeserializeObject<UploadFileResponse>(
                    requestHandler.Request(ApiRequestHandler.ConstructUri(_url, UPLOAD_IMAGE_URI), "POST", "01", bodyString));
                fileId = response.fileId;
                downloadUrl = response.downloadUrl;
            }
            catch (Exception e)
            {
                logger.Error(e, "Error uploading image description");
                throw (e);
            }

            // The byte upload is skipped when the service returns no file id or an empty upload
            // URL, and the method still returns what the reply held.
            if (fileId != null && !string.IsNullOrEmpty(response.uploadUrl))
            {
                InternalUploadFile(response.uploadUrl, fileData);
            }

            // getUrl chooses the return value: downloadUrl when true, fileId otherwise. Either may
            // be null if the reply lacked it.
            if (getUrl)
            {
                return(downloadUrl); 
            }
            else
            {
                return fileId;
            }

        }

        /// <summary>
        /// Errors from the PUT are logged and rethrown, so a failed byte upload reaches the caller
        /// of UploadImage even though the description step succeeded.
        /// </summary>
        [ExcludeFromCodeCoverage]
        private void InternalUploadFile(string uploadUrl, byte[] fileData)
        {
            try
            {
                WebClient client = new WebClient();
                client.Headers[HttpRequestHeader.ContentType] = "image/jpeg";
                client.UploadData(uploadUrl, "PUT", fileData);
            }
            catch (Exception e)
            {
                logger.Error(e, "Error uploading image");
                throw (e);
            }
        }


        /// <summary>
        /// Writes two lowercase hex digits per byte, so 0x0A gives "0a" and the initial capacity of
        /// Length*2 is exact.
        /// </summary>
        private static string HexString(byte[] ba)
        {
            StringBuilder hex = new StringBuilder(ba.Length * 2);
            foreach (byte b in ba)
                hex.AppendFormat("{0:x2}", b);
            return hex.ToString();
        }
    }
}
