/*
 * Copies one network interface's name, description, type, speed, MAC address and unicast IP
 * addresses into plain strings, then renders them as one comma-separated line. The constructor
 * reads everything once, so the object is a snapshot and later changes to the interface are not
 * reflected. toString joins six fields in a fixed order, ending with the first IP address.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Text;

namespace jp.co.belbefen.ysa.service.client.net
{
    /// <summary>
    /// ネットワーク情報クラスを格納するクラス  
    /// </summary>
    public class SystemNetworkInfo
    {
        /// <summary>
        /// ネットワークの名称を保持する
        /// </summary>
        public String Name;

        /// <summary>
        /// ネットワークの説明を保持する
        /// </summary>
        public String Description;

        /// <summary>
        /// ネットワーク種別を保持します
        /// </summary>
        public String NetworkInterfaceType;

        /// <summary>
        /// ネットワーク回線速度を保持する
        /// </summary>
        public String Speed;

        /// <summary>MACアドレス
        /// MACアドレスを保持する
        /// </summary>
        public String PhysicalAddress;

        /// <summary>
        /// IPアドレスを保持する
        /// </summary>
        public String IpAddress;

        /// <summary>
        /// Holds every unicast address in the order the interface properties report them, while
        /// IpAddress keeps only the first.
        /// </summary>
        public List<String> IpAddressList = new List<String>();
        
        public SystemNetworkInfo(NetworkInterface ni)
        {
            this.Name = ni.Name;
            this.Description = ni.Description;
            this.NetworkInterfaceType = ni.NetworkInterfaceType.ToString();
            // Speed is the interface's long value in bits per second, turned into text.
            this.Speed = ni.Speed.ToString();
            // PhysicalAddress.ToString gives the hex digits with no separators, for example
            // "001A2B3C4D5E", or an empty string when the interface has none.
            this.PhysicalAddress = ni.GetPhysicalAddress().ToString();
            System.Net.NetworkInformation.IPInterfaceProperties properties = ni.GetIPProperties();
            if (properties != null)
            {
                foreach (UnicastIPAddressInformation ua in properties.UnicastAddresses)
                {
                    IpAddressList.Add(ua.Address.ToString());
                }
               // Without this guard, an interface with no unicast address would throw on index 0;
               // here IpAddress just stays null.
               if (IpAddressList.Count > 0)
               {
                   IpAddress = IpAddressList[0];
               }
            }
        }
        /// <summary>
        /// 各属性をカンマ区切りで返すメソッドです。
        /// @return 各属性をカンマで連結した文字列
        /// </summary>
        public String toString()
        {
            // StringBuilder.Append(null) adds nothing, so a null field shows up as an empty slot
            // between commas rather than failing.
            StringBuilder buff = new StringBuilder();
            /** ネットワーク名  */
            buff.Append(this.Name).Append(",");
            /** ネットワーク説明*/
            buff.Append(this.Description).Append(",");
            /** ネットワーク種別  */
            buff.Append(this.NetworkInterfaceType).Append(",");
            /** ネットワーク速度*/
            buff.Append(this.Speed).Append(",");
            /** MACアドレス   */
            buff.Append(this.PhysicalAddress).Append(",");
            /** IPアドレス */
            buff.Append(this.IpAddress).Append("");
            /** ネットワーク情報を戻す     */
            return buff.ToString();
        }
    }
}
