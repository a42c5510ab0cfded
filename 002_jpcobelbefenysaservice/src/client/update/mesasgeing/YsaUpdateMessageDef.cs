/*
 * Names the three update message types as the strings "upload", "download" and "request".
 */
namespace jp.co.belbefen.ysa.service.client.update.mesasgeing
{
    public static class YsaUpdateMessageDef
    {
        public static string MSG_TYPE_UPLOAD = "upload";
        public static string MSG_TYPE_DOWNLOAD = "download";
        public static string MSG_TYPE_REQUEST = "request";
    }
}
