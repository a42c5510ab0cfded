/*
 * Holds one release record for an update check: a release number, three update-required flags,
 * three module version strings and an optional server hash. Both constructors take every value as
 * a string, turning the rv string into an int and setting a flag only when its string is exactly
 * "1". isUpdateRequired reports whether any flag is set, and ToString renders all fields for
 * logging.
 */
using System;
using System.Linq;
using System.Text;

namespace jp.co.belbefen.ysa.service.client.update.action
{
    public class Du01ReleseInfo
    {
        public int releseVersion = 0;

        /**
         * 更新要モジュールを利用可能にします.
         */
        public bool updateRequiredSC = false;

        /**
         * 更新要モジュールを利用可能にします.
         */
        public bool updateRequiredD = false;

        /**
         * 更新要モジュールを利用可能にします.
         */
        public bool updateRequiredUD = false;

        /**
         * モジュールバージョンSCです。
         */
        public string moduleVertionSc = "";

        /**
         * モジュールバージョンDです。
         */
        public string moduleVertionD = "";

        /**
         * モジュールバージョンUDです。
         */
        public string moduleVertionUD = "";

        /**
         * サーバ側モジュールのMD5 hashを表します。
         */
        public string serverMd5 = "";


        /// <summary>
        /// Convert.ToInt32 throws on non-numeric rv and gives 0 for null; flag strings like "true"
        /// or " 1" leave the flag false, and a null flag string throws.
        /// </summary>
        public Du01ReleseInfo(String rv, String sc, String d, String ud, String verSc, String verD, String verUD)
        {

            this.moduleVertionD = verD;
            this.moduleVertionSc = verSc;
            this.moduleVertionUD = verUD;

            this.releseVersion = Convert.ToInt32(rv);

            if (sc.Equals("1"))
            {
                this.updateRequiredSC = true;
            }

            if (d.Equals("1"))
            {
                this.updateRequiredD = true;
            }

            if (ud.Equals("1"))
            {
                this.updateRequiredUD = true;
            }


        }

        /// <summary>
        /// Same parsing as the other constructor plus the hash; without this overload serverMd5
        /// stays "".
        /// </summary>
        public Du01ReleseInfo(String rv, String sc, String d, String ud, String verSc, String verD, String verUD, String hash)
        {

            this.moduleVertionD = verD;
            this.moduleVertionSc = verSc;
            this.moduleVertionUD = verUD;
            this.serverMd5 = hash;

            this.releseVersion = Convert.ToInt32(rv);

            if (sc.Equals("1"))
            {
                this.updateRequiredSC = true;
            }

            if (d.Equals("1"))
            {
                this.updateRequiredD = true;
            }

            if (ud.Equals("1"))
            {
                this.updateRequiredUD = true;
            }


        }


        /**
         * 更新対象モジュールが存在するかどうかを判定する為のメソッドです。
         */
        public Boolean isUpdateRequired()
        {
            // For example, sc "0", d "1", ud "0" sets only updateRequiredD, so this returns true.
            if (this.updateRequiredSC || this.updateRequiredD || this.updateRequiredUD)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Produces space-separated name:value pairs with bools printed as True or False.
        /// </summary>
        public override String ToString()
        {

            StringBuilder sb = new StringBuilder();
            sb.Append("releseVersion:").Append(this.releseVersion).Append(" ");
            sb.Append("updateRequiredSC:").Append(this.updateRequiredSC).Append(" ");
            sb.Append("updateRequiredD:").Append(this.updateRequiredD).Append(" ");
            sb.Append("updateRequiredUD:").Append(this.updateRequiredUD).Append(" ");
            sb.Append("moduleVertionSc:").Append(this.moduleVertionSc).Append(" ");
            sb.Append("moduleVertionD:").Append(this.moduleVertionD).Append(" ");
            sb.Append("moduleVertionUD:").Append(this.moduleVertionUD).Append(" ");
            sb.Append("server hash:").Append(this.serverMd5).Append(" ");


            return sb.ToString();

        }

    }
}
