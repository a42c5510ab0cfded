/*
 * Declares a progress callback with the same signature as the one in the net namespace, and the
 * results of the update check and update runs.
 */
using System.Security.Principal;
using System.Windows.Forms;
using Ionic.Zip;
using log4net;

using jp.co.belbefen.ysa.service.client.net;
using jp.co.belbefen.ysa.service.client.update.action;
using jp.co.belbefen.ysa.service.commons.module;
using jp.co.belbefen.ysa.service.commons.utils;


namespace jp.co.belbefen.ysa.service.client.update
{
    public delegate void ReportProgress(int progressPar, string message);
    public enum YsaUpdateServiceResult {
        OK, REBOOT, CONTINUE, SHUTDOWN, UPDATE
    }
}
