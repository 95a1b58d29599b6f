/*
 * Bodies for requesting and answering a file upload. PrepJPG sets the name and content type of a
 * JPEG and leaves hash and length for the caller.
 */
namespace BelviTroApi.Models
{
    public class UploadFileRequest
    {
        public string name;
        public string contentType;
        public string hash;
        public int contentLength;

        public static UploadFileRequest PrepJPG()
        {
            return new UploadFileRequest { name = "image.jpg", contentType = "image/jpeg" };
        }
    }

    public class UploadFileResponse
    {
        public string fileId;
        public string downloadUrl;
        public string uploadUrl;
    }
}
