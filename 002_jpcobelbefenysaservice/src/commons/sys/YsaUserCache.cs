/*
 * Keeps a record for each user: the id, an MD5 hash of the password, and a LOGON or LOGOFF state.
 * The records are stored as XML in a file written and read through DesCriptUtil. init loads the
 * file, or writes an empty one if it is missing, and then marks everyone logged off, so each start
 * begins with nobody logged on. Every change rewrites the whole file from the dictionary via
 * getXml. UserCacheItem reads and writes one <user> element.
 */
using System.IO;
using log4net;
using System.Collections.Generic;
using jp.co.belbefen.ysa.service.commons.utils;
using System.Reflection;
using System.Xml;
using System.Text;

namespace jp.co.belbefen.ysa.service.commons.sys
{
    public class YsaUserCache
    {
        private const string LOGON = "LOGON";
        private const string LOGOFF = "LOGOFF";
        private static readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private string filePath = "";
        /// <summary>
        /// Keyed by user id and replaced with a new dictionary on every load.
        /// </summary>
        private Dictionary<string, UserCacheItem> userDic = new Dictionary<string, UserCacheItem>();

        public List<UserCacheItem> getUsers()
        {
            // A new list, so changing the list leaves the dictionary as it is. The items are the
            // same objects, though.
            List<UserCacheItem> list = new List<UserCacheItem>();
            foreach (UserCacheItem user in this.userDic.Values)
            {
                list.Add(user);
            }
            return list;
        }

        public bool init(string filePath)
        {
            this.filePath = filePath;
            if (!File.Exists(filePath))
            {
                // A missing file results in an empty cache saved as a new file.
                return saveFile();
            }

            if (!loadFile(filePath))
            {
                // If decrypting or parsing fails, init returns false and saves nothing.
                return false;
            }

            return LogOff();
        }

        public bool clear()
        {
            return LogOff();
        }

        public bool LogOff()
        {
            foreach (UserCacheItem user in this.userDic.Values)
            {
                user.state = LOGOFF;
            }

            return saveFile();
        }

        private bool loadFile(string filePath)
        {
            try
            {
                string xml = "";
                xml = DesCriptUtil.DecryptFile(filePath);

                XmlDocument dom = new XmlDocument();
                // Replaced before parsing. If a later node fails, the entries added so far stay
                // while loadFile returns false.
                this.userDic = new Dictionary<string, UserCacheItem>();
                dom.LoadXml(xml);
                XmlNodeList nodes = dom.SelectNodes("/user-cache/user");
                if (nodes == null)
                {
                    return true;
                }

                foreach (XmlNode node in nodes)
                {
                    UserCacheItem item = UserCacheItem.pase(node);
                    // A repeated uid makes Add throw, so the whole load returns false.
                    this.userDic.Add(item.id, item);

                }
            }
            catch (System.Exception)
            {
                return false;
            }
            return true;
        }

        public bool saveFile()
        {
            string xml = getXml();
            // Exceptions from EncryptFile propagate to the caller. Otherwise this always returns
            // true.
            DesCriptUtil.EncryptFile(xml, filePath);

            return true;
        }

        /// <summary>
        /// 登録
        /// </summary>
        public void storeUser(string userId, string pass, string state)
        {
            // Stored as a lowercase hex MD5 of the UTF-8 password, 32 characters long.
            string hash = Md5.getHashKey(pass);

            // Adds the user or overwrites the hash and state of an existing one, using the state
            // given by the caller.
            if (!this.userDic.ContainsKey(userId))
            {
                UserCacheItem item = new UserCacheItem();
                item.id = userId;
                item.hash = hash;
                item.state = state;
                this.userDic.Add(userId, item);
            }
            else
            {
                UserCacheItem item = this.userDic[userId];
                item.hash = hash;
                item.state = state;
            }

            saveFile();
        }

        public void deleteUser(string userId)
        {
            if (this.userDic.ContainsKey(userId))
            {
                this.userDic.Remove(userId);
            }
            else
            {
                // An unknown id changes nothing and does not rewrite the file.
                return;
            }
            saveFile();
        }

        public void login(string userId, string pass)
        {
            string hash = Md5.getHashKey(pass);

            if (!this.userDic.ContainsKey(userId))
            {
                UserCacheItem item = new UserCacheItem();
                item.id = userId;
                item.hash = hash;
                // Same as storeUser, except the state is always LOGON.
                item.state = YsaUserCache.LOGON;
                this.userDic.Add(userId, item);
            }
            else
            {
                UserCacheItem item = this.userDic[userId];
                item.hash = hash;
                item.state = YsaUserCache.LOGON;
            }

            saveFile();
        }


        /// <summary>
        /// XMLの取得
        /// </summary>
        private string getXml()
        {
            StringBuilder sbf = new StringBuilder();

            sbf.Append("<?xml version='1.0'?>").Append("\n");
            sbf.Append("<user-cache>").Append("\n");

            // Users appear in the order the dictionary enumerates them.
            foreach (UserCacheItem item in this.userDic.Values)
            {
                sbf.Append(item.toXml());
            }

            sbf.Append("</user-cache>");
            return sbf.ToString();
        }
    }

    public class UserCacheItem
    {
        public string id;
        public string hash;
        public string state;

        public static UserCacheItem pase(XmlNode node)
        {
            UserCacheItem item = new UserCacheItem();
            // A missing child makes SelectSingleNode return null, and reading InnerText then
            // throws. loadFile catches that and returns false.
            item.id = node.SelectSingleNode("uid").InnerText;
            item.hash = node.SelectSingleNode("hash").InnerText;
            item.state = node.SelectSingleNode("state").InnerText;
            return item;
        }

        public string toXml()
        {
            StringBuilder sbf = new StringBuilder();
            sbf.Append("<user>");
            // Gives lines such as "<uid>u1</uid>" followed by a newline. The <user> tags
            // themselves get no newline.
            sbf.Append("<uid>").Append(this.id).Append("</uid>").Append("\n");
            sbf.Append("<hash>").Append(this.hash).Append("</hash>").Append("\n");
            sbf.Append("<state>").Append(this.state).Append("</state>").Append("\n");
            sbf.Append("</user>");
            return sbf.ToString();
        }
    }
}
