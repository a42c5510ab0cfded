/*
 * Callback type that reports a progress percentage together with a status message.
 */
using log4net;
using log4net.Config;


namespace jp.co.belbefen.ysa.service.client.net
{
    public delegate void ReportProgress(int progressPar, string message);
}
