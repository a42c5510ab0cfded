/*
 * Builds a static list of neutral cultures whose names start with any of the comma-separated
 * prefixes; getSupportCultureInfoList returns that list as a new array.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;

namespace jp.co.belbefen.ysa.service.commons.utils
{
    public static class I18nUtil
    {
        private static List<CultureInfo> supportCultures = new List<CultureInfo>();

        public static bool init(String uICultures)
        {
            log4net.ILog logger =log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

            // Parts are not trimmed: "ja, en" yields " en", which matches no culture name. An
            // empty part, as in "ja,", matches every neutral culture.
            String[] cultures =  uICultures.Split(',');
            List<String> supportLang = new List<string>(cultures);

            foreach (CultureInfo c in CultureInfo.GetCultures(CultureTypes.NeutralCultures))
            {
                foreach(String l in supportLang)
                {
                    // Prefix matching means "zh" picks up every neutral culture whose name starts
                    // with "zh". A culture matching two prefixes is added twice, and calling init
                    // again appends to the list without clearing it.
                    if (c.Name.StartsWith(l))
                    {

                        supportCultures.Add(c);
                    }
                }
            }
            return true;
        }
        public static CultureInfo[] getSupportCultureInfoList()
        {
            return supportCultures.ToArray();
        }




    }
}
