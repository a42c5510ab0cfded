/*
 * Plain holder for a machine's name, physical address, IP address and serial number, with a method
 * that joins them into one comma-separated line.
 */
using System;
using System.Text;

namespace jp.co.belbefen.ysa.service.client.sys
{
    /// <summary>
    /// network infomation.
    /// </summary>
    public class YsaNetworkInfo
    {
        public String PhysicalAddress;
        public String IpAddress;
        public String ComputerName;
        public String YsaSerialNo;

        public YsaNetworkInfo()
        { }

        public String toString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(ComputerName).Append(",");
            sb.Append(PhysicalAddress).Append(",");
            sb.Append(IpAddress).Append(",");
            sb.Append(YsaSerialNo).Append("");

            return sb.ToString();
        }
    }
}
