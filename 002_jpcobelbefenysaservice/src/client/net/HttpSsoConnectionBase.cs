/*
 * Gathers facts about the local machine's network: its host name, whether Windows reports a
 * connection, and the first usable adapter. GetAvailableNetworkList keeps adapters that are up and
 * are neither loopback nor tunnel, wrapping each one in SystemNetworkInfo. GetAvailableNetworkInfo
 * walks that list in the order the OS returns it. It copies the first entry with a non-empty IP
 * address and a non-null physical address into a YsaNetworkInfo, or returns null.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Diagnostics;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Windows.Forms;
using log4net;
using jp.co.belbefen.ysa.service.client.sys;
namespace jp.co.belbefen.ysa.service.client.net {
    /// <summary>
    /// SSOのHTTP通信を処理するクラス
    /// </summary>
    public class HttpSsoConnectionBase {
        /// <summary>
        /// Imported from wininet.dll, so this check depends on the Windows API. It returns the
        /// connected state and writes connection flags to lpdwFlags.
        /// </summary>
        [DllImport("wininet.dll")]
        private extern static bool InternetGetConnectedState(out int lpdwFlags, int dwReserved);
        public HttpSsoConnectionBase() { }
        /// <summary>
        /// 自身のコンピュータ名獲得
        /// </summary>
        public string GetLocalComputerName() {
            return Dns.GetHostName();
        }
        public bool IsNetworkAvailable() {
            int flags;
            // The flags output is discarded; only the boolean result is used.
            return InternetGetConnectedState(out flags, 0);
        }
        /// <summary>
        /// 使用可能なネットワークアダプタの取得
        /// </summary>
        /// <returns>使えるネットワークアダプタの情報が返る</returns>
        public List<SystemNetworkInfo> GetAvailableNetworkList() {
            NetworkInterface[] networkInterfaces = NetworkInterface.GetAllNetworkInterfaces();
            List<SystemNetworkInfo> list = new List<SystemNetworkInfo>();
            foreach (NetworkInterface adapter in networkInterfaces) {
                // OSが認識している接続が有効になっていて
                // ループバック インターフェイスではないとき
                if (
                    adapter.OperationalStatus == OperationalStatus.Up
                    && adapter.NetworkInterfaceType != NetworkInterfaceType.Loopback
                    && adapter.NetworkInterfaceType != NetworkInterfaceType.Tunnel
                    ) {
                    // Tunnel adapters are excluded as well as loopback ones.
                    list.Add(new SystemNetworkInfo(adapter));
                }
            }
            return list;
        }
        /// <summary>
        /// 使用可能なネットワークアダプタ情報の取得
        /// </summary>
        /// <returns></returns>
        public YsaNetworkInfo GetAvailableNetworkInfo() {
            List<SystemNetworkInfo> list = this.GetAvailableNetworkList();
            foreach (SystemNetworkInfo info in list) {
                logger.Debug(info.toString());
                // ipアドレスが存在しない場合があるため、無い場合は処理しない。
                if (info.IpAddress != null && !info.IpAddress.Equals("")) {
                    // The IP test repeats the outer one. The new condition is a non-null
                    // PhysicalAddress, so an adapter with an IP but no MAC is skipped and the loop
                    // moves on.
                    if (info.IpAddress != null && info.PhysicalAddress != null) {
                        YsaNetworkInfo yInfo = new YsaNetworkInfo();
                        // The computer name is the DNS host name, not a property of the adapter.
                        yInfo.ComputerName = GetLocalComputerName();
                        yInfo.IpAddress = info.IpAddress;
                        yInfo.PhysicalAddress = info.PhysicalAddress;
                        return yInfo;
                    }
                }
            }
            // null means no adapter qualified, for example when only loopback is up.
            return null;
        }
        private static readonly ILog logger = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);
    }
}
