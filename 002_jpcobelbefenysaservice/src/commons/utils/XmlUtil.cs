/*
 * Small XML helpers: one saves an XmlDocument as tab-indented UTF-8, the others read a node's
 * text. xmlFmtSave and getInnerText swallow exceptions and return false or an empty string, while
 * getChildText lets them propagate.
 */
using System;
using System.Xml;

namespace jp.co.belbefen.ysa.service.commons.utils
{
    /// <summary>
    /// xml utils.
    /// </summary>
    public static class XmlUtil
    {
        public static Boolean xmlFmtSave(XmlDocument dom, String savepath)
        {
            try
            {
                //" UTF-8 "で保存
                using (XmlTextWriter tw 
                        = new XmlTextWriter(savepath, System.Text.Encoding.GetEncoding("UTF-8")))
                {
                    tw.Formatting = Formatting.Indented;
                    // One tab per nesting level.
                    tw.Indentation = 1;
                    tw.IndentChar = '\t';

                    //保存
                    dom.Save(tw);
                    tw.Close();
                }

                return true;
            }
            catch (Exception E)
            {
                // Any failure, such as a bad path or denied access, is reported only as false; the
                // exception is not logged.
                return false;
            }
        }


        public static String getInnerText(XmlNode node)
        {
            try
            {
                // A null node throws NullReferenceException, which is caught below and gives an
                // empty string.
                return node.InnerText;
            }
            catch (Exception E)
            {
                return "";
            }
        }

        public static String getChildText(XmlNode node, String xpath)
        {
            // Throws when node is null or when the XPath matches nothing, since SelectSingleNode
            // then returns null.
            return node.SelectSingleNode(xpath).InnerText;
        }
    }
}
