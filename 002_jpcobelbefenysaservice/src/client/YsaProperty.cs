/*
 * Resolves the client's settings from the application's appSettings section and turns the relative
 * names into absolute file-system paths and full URLs. Each private field holds a key name, the
 * raw getters look that key up through val, and the V_-prefixed getters build on the raw ones. The
 * paths form a tree rooted at the machine-wide common application data folder: the application
 * folder sits under that root, and every other folder and file hangs off the application folder,
 * nested through Path.Combine. Nothing in this class is cached, so each read goes back to the
 * configuration, and the getters can be called in any order.
 */
using System;
using System.Configuration;
using System.IO;

namespace jp.co.belbefen.ysa.service.client
{
    public class YsaProperty
    {
        /// <summary>
        /// Each private field holds only the appSettings key name, not its value, so editing one of
        /// these strings changes which entry in the config file is read.
        /// </summary>
        private static String _SC_CFG_CULTURES = "sc.cfg.cultures";

        private static String _SC_CFG_DIR_COMPANY = "sc.cfg.dir.company";
        private static String _SC_CFG_DIR_APPLICATION = "sc.cfg.dir.application";
        private static String _SC_CFG_FILE_DIRECT_EXE = "sc.cfg.file.direct.exe";

        private static String _SC_CFG_DIR_SERVICE = "sc.cfg.dir.service";
        private static String _SC_CFG_DIR_SERVICE_UPDATER = "sc.cfg.dir.service.updater";
        private static String _SC_CFG_FILE_SERVICE_UPDATER = "sc.cfg.file.service.updater";
        private static String _SC_CFG_FILE_DIRECT_VERSION = "sc.cfg.file.direct.version";

        private static String _SC_CFG_DIR_TMP = "sc.cfg.dir.tmp";
        private static String _SC_CFG_DIR_TMP_UPDATE_ZIP = "sc.cfg.dir.tmp.update.zip";

        private static String _SC_CFG_DIR_LOCK = "sc.cfg.dir.lock";
        private static String _SC_CFG_FILE_LOCK_D = "sc.cfg.file.lock.d";
        private static String _SC_CFG_FILE_LOCK_SC = "sc.cfg.file.lock.sc";
        private static String _SC_CFG_FILE_LOCK_NET = "sc.cfg.file.lock.net";

        private static String _SC_CFG_DIR_INFO = "sc.cfg.dir.info";
        private static String _SC_CFG_FILE_INFO_USER_CACHE = "sc.cfg.file.info.user-cache";
        private static String _SC_CFG_FILE_INFO_SERIAL = "sc.cfg.file.info.serial";
        private static String _SC_CFG_FILE_INFO_LICENCE = "sc.cfg.file.info.licence";
        private static String _SC_CFG_FILE_INFO_MODULE = "sc.cfg.file.info.module";

        private static String _SC_CFG_DIR_MSG = "sc.cfg.dir.msg";
        private static String _SC_CFG_DIR_MSG_BATCH = "sc.cfg.dir.msg.batch";
        private static String _SC_CFG_DIR_MSG_BATCH_C2D = "sc.cfg.dir.msg.batch.c2d";
        private static String _SC_CFG_DIR_MSG_BATCH_D2C = "sc.cfg.dir.msg.batch.d2c";
        private static String _SC_CFG_DIR_MSG_REAL = "sc.cfg.dir.msg.real";
        private static String _SC_CFG_DIR_MSG_REAL_C2D = "sc.cfg.dir.msg.real.c2d";
        private static String _SC_CFG_DIR_MSG_REAL_D2C = "sc.cfg.dir.msg.real.d2c";

        /// <summary>
        /// url.net.timeout has no V_ getter and is exposed only as raw text, so any conversion to a
        /// number happens in the caller.
        /// </summary>
        private static String _URL_NET_TIMEOUT = "url.net.timeout";
        private static String _URL_SERVICE_AUTH = "url.service.auth";
        private static String _URL_SERVICE_ROOT = "url.service.root";
        private static String _URL_SERVICE_INDEX = "url.service.index";
        private static String _URL_SERVICE_ACTION_UPLOAD = "url.service.action.upload";
        private static String _URL_SERVICE_ACTION_DOWNLOAD = "url.service.action.download";
        private static String _URL_SERVICE_ACTION_REQUEST = "url.service.action.request";

        private static String _URL_UPDATE_AUTH = "url.update.auth";
        private static String _URL_UPDATE_ROOT = "url.update.root";
        private static String _URL_UPDATE_INDEX = "url.update.index";

        /// <summary>
        /// This is the only lookup for every setting. AppSettings returns null for a key that is
        /// absent from the config file, and that null is passed on unchanged by every raw getter
        /// below.
        /// </summary>
        private static String val(String key) { return ConfigurationManager.AppSettings[key]; }

        /// <summary>
        /// The raw getters return the configured text exactly as written, with no trimming, default
        /// value or validation.
        /// </summary>
        public static String SC_CFG_CULTURES { get { return val(_SC_CFG_CULTURES); } }

        public static String SC_CFG_DIR_COMPANY { get { return val(_SC_CFG_DIR_COMPANY); } }
        public static String SC_CFG_DIR_APPLICATION { get { return val(_SC_CFG_DIR_APPLICATION); } }
        public static String SC_CFG_FILE_DIRECT_EXE { get { return val(_SC_CFG_FILE_DIRECT_EXE); } }
        public static String SC_CFG_FILE_DIRECT_VERSION { get { return val(_SC_CFG_FILE_DIRECT_VERSION); } }

        public static String SC_CFG_DIR_SERVICE { get { return val(_SC_CFG_DIR_SERVICE); } }
        public static String SC_CFG_DIR_SERVICE_UPDATER { get { return val(_SC_CFG_DIR_SERVICE_UPDATER); } }
        public static String SC_CFG_FILE_SERVICE_UPDATER { get { return val(_SC_CFG_FILE_SERVICE_UPDATER); } }
        public static String SC_CFG_DIR_TMP { get { return val(_SC_CFG_DIR_TMP); } }
        public static String SC_CFG_DIR_TMP_UPDATE_ZIP { get { return val(_SC_CFG_DIR_TMP_UPDATE_ZIP); } }

        public static String SC_CFG_DIR_LOCK { get { return val(_SC_CFG_DIR_LOCK); } }
        public static String SC_CFG_FILE_LOCK_D { get { return val(_SC_CFG_FILE_LOCK_D); } }
        public static String SC_CFG_FILE_LOCK_SC { get { return val(_SC_CFG_FILE_LOCK_SC); } }
        public static String SC_CFG_FILE_LOCK_NET { get { return val(_SC_CFG_FILE_LOCK_NET); } }

        public static String SC_CFG_DIR_INFO { get { return val(_SC_CFG_DIR_INFO); } }
        public static String SC_CFG_FILE_INFO_USER_CACHE { get { return val(_SC_CFG_FILE_INFO_USER_CACHE); } }
        public static String SC_CFG_FILE_INFO_SERIAL { get { return val(_SC_CFG_FILE_INFO_SERIAL); } }
        public static String SC_CFG_FILE_INFO_LICENCE { get { return val(_SC_CFG_FILE_INFO_LICENCE); } }
        public static String SC_CFG_FILE_INFO_MODULE { get { return val(_SC_CFG_FILE_INFO_MODULE); } }

        public static String SC_CFG_DIR_MSG { get { return val(_SC_CFG_DIR_MSG); } }
        public static String SC_CFG_DIR_MSG_BATCH { get { return val(_SC_CFG_DIR_MSG_BATCH); } }
        public static String SC_CFG_DIR_MSG_BATCH_C2D { get { return val(_SC_CFG_DIR_MSG_BATCH_C2D); } }
        public static String SC_CFG_DIR_MSG_BATCH_D2C { get { return val(_SC_CFG_DIR_MSG_BATCH_D2C); } }
        public static String SC_CFG_DIR_MSG_REAL { get { return val(_SC_CFG_DIR_MSG_REAL); } }
        public static String SC_CFG_DIR_MSG_REAL_C2D { get { return val(_SC_CFG_DIR_MSG_REAL_C2D); } }
        public static String SC_CFG_DIR_MSG_REAL_D2C { get { return val(_SC_CFG_DIR_MSG_REAL_D2C); } }

        public static String URL_NET_TIMEOUT { get { return val(_URL_NET_TIMEOUT); } }
        public static String URL_SERVICE_AUTH { get { return val(_URL_SERVICE_AUTH); } }
        public static String URL_SERVICE_ROOT { get { return val(_URL_SERVICE_ROOT); } }
        public static String URL_SERVICE_INDEX { get { return val(_URL_SERVICE_INDEX); } }
        public static String URL_SERVICE_ACTION_UPLOAD { get { return val(_URL_SERVICE_ACTION_UPLOAD); } }
        public static String URL_SERVICE_ACTION_DOWNLOAD { get { return val(_URL_SERVICE_ACTION_DOWNLOAD); } }
        public static String URL_SERVICE_ACTION_REQUEST { get { return val(_URL_SERVICE_ACTION_REQUEST); } }

        public static String URL_UPDATE_AUTH { get { return val(_URL_UPDATE_AUTH); } }
        public static String URL_UPDATE_ROOT { get { return val(_URL_UPDATE_ROOT); } }
        public static String URL_UPDATE_INDEX { get { return val(_URL_UPDATE_INDEX); } }

        /// <summary>
        /// The culture setting needs no path or URL building, so its V_ form is the same as the raw
        /// value.
        /// </summary>
        public static String V_SC_CFG_CULTURES
        {
            get
            {
                return SC_CFG_CULTURES;
            }
        }

        /// <summary>
        /// The sc.cfg.dir.company setting plays no part here, because the root of the whole path
        /// tree comes from the operating system rather than from the config file.
        /// </summary>
        public static String V_SC_CFG_DIR_COMPANY
        {
            get
            {
                // C:\ProgramData
                var path = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                return path;
            }
        }

        /// <summary>
        /// This is the base for every other V_ path. If sc.cfg.dir.application is missing,
        /// Path.Combine receives null and throws ArgumentNullException, and every path getter built
        /// on this one fails the same way. If the setting holds an absolute path, Path.Combine
        /// drops the common data folder and uses the setting as it stands.
        /// </summary>
        public static String V_SC_CFG_DIR_APPLICATION
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_COMPANY, SC_CFG_DIR_APPLICATION);
            }
        }

        /// <summary>
        /// For example, with sc.cfg.dir.application set to App and sc.cfg.file.direct.exe set to
        /// x.exe, this returns the common data folder followed by App\x.exe.
        /// </summary>
        public static String V_SC_CFG_FILE_DIRECT_EXE
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_APPLICATION, SC_CFG_FILE_DIRECT_EXE);
            }
        }

        public static String V_SC_CFG_DIR_SERVICE
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_APPLICATION, SC_CFG_DIR_SERVICE);
            }
        }

        /// <summary>
        /// The updater folder is nested inside the service folder, not directly inside the
        /// application folder, so changing sc.cfg.dir.service moves the updater folder with it.
        /// </summary>
        public static String V_SC_CFG_DIR_SERVICE_UPDATER
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_SERVICE, SC_CFG_DIR_SERVICE_UPDATER);
            }
        }

        /// <summary>
        /// The property name ends in VER, but the getter reads the sc.cfg.file.direct.version key.
        /// The file sits directly in the application folder, beside the executable.
        /// </summary>
        public static String V_SC_CFG_FILE_DIRECT_VER
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_APPLICATION, SC_CFG_FILE_DIRECT_VERSION);
            }
        }


        /// <summary>
        /// The path has three folder levels (application, service, updater) and then the file name.
        /// A missing key at any level makes Path.Combine throw at that level, before the file name
        /// is added.
        /// </summary>
        public static String V_SC_CFG_FILE_SERVICE_UPDATER
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_SERVICE_UPDATER, SC_CFG_FILE_SERVICE_UPDATER);
            }
        }

        public static String V_SC_CFG_DIR_TMP
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_APPLICATION, SC_CFG_DIR_TMP);
            }
        }

        /// <summary>
        /// The update archive location is nested inside the temporary folder, so both the tmp
        /// setting and the update-zip setting must be present.
        /// </summary>
        public static String V_SC_CFG_DIR_TMP_UPDATE_ZIP
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_TMP, SC_CFG_DIR_TMP_UPDATE_ZIP);
            }
        }

        /// <summary>
        /// This folder is the shared parent of the three lock files below, so changing
        /// sc.cfg.dir.lock moves all of them at once.
        /// </summary>
        public static String V_SC_CFG_DIR_LOCK
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_APPLICATION, SC_CFG_DIR_LOCK);
            }
        }

        /// <summary>
        /// For example, application App, lock folder lock and sc.cfg.file.lock.d set to d.lock give
        /// the common data folder followed by App\lock\d.lock. The SC and NET variants differ only
        /// in the file-name key they read.
        /// </summary>
        public static String V_SC_CFG_FILE_LOCK_D
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_LOCK, SC_CFG_FILE_LOCK_D);
            }
        }

        public static String V_SC_CFG_FILE_LOCK_SC
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_LOCK, SC_CFG_FILE_LOCK_SC);
            }
        }

        public static String V_SC_CFG_FILE_LOCK_NET
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_LOCK, SC_CFG_FILE_LOCK_NET);
            }
        }

        /// <summary>
        /// This folder is the shared parent of the four info files that follow, and each of them
        /// adds only its own file name.
        /// </summary>
        public static String V_SC_CFG_DIR_INFO
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_APPLICATION, SC_CFG_DIR_INFO);
            }
        }

        public static String V_SC_CFG_FILE_INFO_USER_CACHE
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_INFO, SC_CFG_FILE_INFO_USER_CACHE);
            }
        }

        public static String V_SC_CFG_FILE_INFO_SERIAL
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_INFO, SC_CFG_FILE_INFO_SERIAL);
            }
        }

        public static String V_SC_CFG_FILE_INFO_LICENCE
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_INFO, SC_CFG_FILE_INFO_LICENCE);
            }
        }

        public static String V_SC_CFG_FILE_INFO_MODULE
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_INFO, SC_CFG_FILE_INFO_MODULE);
            }
        }

        /// <summary>
        /// This is the root of the message tree. It splits into a batch branch and a real branch,
        /// and each branch has its own c2d and d2c subfolders.
        /// </summary>
        public static String V_SC_CFG_DIR_MSG
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_APPLICATION, SC_CFG_DIR_MSG);
            }
        }

        public static String V_SC_CFG_DIR_MSG_BATCH
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_MSG, SC_CFG_DIR_MSG_BATCH);
            }
        }

        /// <summary>
        /// Each leaf combines its own branch folder with its own key. The batch and real leaves
        /// therefore stay in different folders even if their leaf names are set to the same value.
        /// </summary>
        public static String V_SC_CFG_DIR_MSG_BATCH_C2D
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_MSG_BATCH, SC_CFG_DIR_MSG_BATCH_C2D);
            }
        }

        public static String V_SC_CFG_DIR_MSG_BATCH_D2C
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_MSG_BATCH, SC_CFG_DIR_MSG_BATCH_D2C);
            }
        }

        public static String V_SC_CFG_DIR_MSG_REAL
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_MSG, SC_CFG_DIR_MSG_REAL);
            }
        }

        /// <summary>
        /// This follows the same pattern as the batch branch, but its parent is the real folder.
        /// </summary>
        public static String V_SC_CFG_DIR_MSG_REAL_C2D
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_MSG_REAL, SC_CFG_DIR_MSG_REAL_C2D);
            }
        }

        public static String V_SC_CFG_DIR_MSG_REAL_D2C
        {
            get
            {
                return Path.Combine(V_SC_CFG_DIR_MSG_REAL, SC_CFG_DIR_MSG_REAL_D2C);
            }
        }

        /// <summary>
        /// The auth and root URLs are returned as configured and are not joined to anything.
        /// </summary>
        public static String V_URL_SERVICE_AUTH
        {
            get
            {
                return URL_SERVICE_AUTH;
            }
        }

        public static String V_URL_SERVICE_ROOT
        {
            get
            {
                return URL_SERVICE_ROOT;
            }
        }

        public static String V_URL_SERVICE_INDEX
        {
            get
            {
                return URL_SERVICE_ROOT + "/" + URL_SERVICE_INDEX;
            }
        }

        /// <summary>
        /// Unlike the index URL, the action URLs are not prefixed with the service root, so they
        /// are returned exactly as configured.
        /// </summary>
        public static String V_URL_SERVICE_ACTION_UPLOAD
        {
            get
            {
                return URL_SERVICE_ACTION_UPLOAD;
            }
        }

        public static String V_URL_SERVICE_ACTION_DOWNLOAD
        {
            get
            {
                return URL_SERVICE_ACTION_DOWNLOAD;
            }
        }

        public static String V_URL_SERVICE_ACTION_REQUEST
        {
            get
            {
                return URL_SERVICE_ACTION_REQUEST;
            }
        }

        /// <summary>
        /// The update URLs work the same way as the service URLs: auth and root are passed through,
        /// and only the index is joined to its root.
        /// </summary>
        public static String V_URL_UPDATE_AUTH
        {
            get
            {
                return URL_UPDATE_AUTH;
            }
        }

        public static String V_URL_UPDATE_ROOT
        {
            get
            {
                return URL_UPDATE_ROOT;
            }
        }

        /// <summary>
        /// This uses the same joining rule as V_URL_SERVICE_INDEX but reads the update root and
        /// update index keys, so the null behaviour and the single '/' separator are the same.
        /// </summary>
        public static String V_URL_UPDATE_INDEX
        {
            get
            {
                return URL_UPDATE_ROOT + "/" + URL_UPDATE_INDEX;
            }
        }
    }
}
