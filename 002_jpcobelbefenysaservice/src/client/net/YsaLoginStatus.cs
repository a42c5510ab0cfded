/*
 * Outcomes of a login attempt; update code here goes on only when it gets LOGIN_OK.
 */
namespace jp.co.belbefen.ysa.service.client.net
{
    public enum YsaLoginStatus {
        LOGIN_OK = 0,
        LOGIN_FAILD = 1,
        CAN_NOT_USE_SERIAL = 2,
        SERVER_NOT_RESPONSE = 3
    }
}
