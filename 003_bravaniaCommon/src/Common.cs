/*
 * Reads a name/value configuration section into static fields, and hashes passwords with a hash
 * chosen by name. The configuration system calls Create when the section is requested. Create
 * parses the XML with the stock NameValueSectionHandler and fills every field either from its key
 * or from its default. The rest of the program reads these values through the static properties.
 * Until Create has run, those properties return the language defaults of their fields: null, 0 and
 * false.
 */
using System;
using System.Collections.Specialized;
using System.Configuration;
using System.Xml;
using bravania.SystemFramework;

namespace bravania.Common
{
    public class bravaniaConfiguration : IConfigurationSectionHandler
    {
        // Private Constant Values - Common Configuration File Key Names.
        private const string WEB_ENABLEPAGECACHE = "bravania.Web.EnablePageCache";
        private const string WEB_PAGECACHEEXPIRESINSECONDS = "bravania.Web.PageCacheExpiresInSeconds";
        private const string DATAACCESS_CONNECTIONSTRING = "bravania.DataAccess.ConnectionString";
        private const string WEB_ENABLESSL = "bravania.Web.EnableSsl";


        // Private Values - Common Configurations.
        private static string fieldConnectionString;
        private static int fieldPageCacheExpiresInSeconds;
        private static bool fieldEnablePageCache;
        private static bool fieldEnableSsl;

        // Private Constants - Default Common Values.
        private const bool WEB_ENABLEPAGECACHE_DEFAULT = true;
        private const int WEB_PAGECACHEEXPIRESINSECONDS_DEFAULT = 0;
        private const string DATAACCESS_CONNECTIONSTRING_DEFAULT = "server=localhost; User ID=bravania;database=bravania18";
        private const bool WEB_ENABLESSL_DEFAULT = false;


        /// <summary>
        /// Every call overwrites all four static fields, so the most recent call decides the
        /// values. It returns null rather than a settings object. A caller that asks the
        /// configuration system for this section therefore gets null back, and must read the static
        /// properties instead.
        /// </summary>
        public object Create(object parent, object configContext, XmlNode input)
        {
            NameValueCollection config = null;
            try
            {
                // If the stock handler throws, for example on malformed XML, the catch below
                // leaves config null. That null sends control to the branch that loads the
                // hard-coded defaults.
                NameValueSectionHandler handler = new NameValueSectionHandler();
                config = (NameValueCollection)handler.Create(parent, configContext, input);
            }
            catch (Exception)
            {
            }
            if (config == null)
            {
                fieldConnectionString = DATAACCESS_CONNECTIONSTRING_DEFAULT;
                fieldPageCacheExpiresInSeconds = WEB_PAGECACHEEXPIRESINSECONDS_DEFAULT;
                fieldEnablePageCache = WEB_ENABLEPAGECACHE_DEFAULT;
                fieldEnableSsl = WEB_ENABLESSL_DEFAULT;
            }
            else
            {
                // Each setting is read by its own key. The default passed with it has the same
                // type as the field it fills: string, int or bool.
                fieldConnectionString = ApplicationConfiguration.ReadSetting(config, DATAACCESS_CONNECTIONSTRING, DATAACCESS_CONNECTIONSTRING_DEFAULT);
                fieldPageCacheExpiresInSeconds = ApplicationConfiguration.ReadSetting(config, WEB_PAGECACHEEXPIRESINSECONDS, WEB_PAGECACHEEXPIRESINSECONDS_DEFAULT);
                fieldEnablePageCache = ApplicationConfiguration.ReadSetting(config, WEB_ENABLEPAGECACHE, WEB_ENABLEPAGECACHE_DEFAULT);
                fieldEnableSsl = ApplicationConfiguration.ReadSetting(config, WEB_ENABLESSL, WEB_ENABLESSL_DEFAULT);
            }
            return null;
        }

        public static bool EnablePageCache
        {
            get
            {
                return fieldEnablePageCache;
            }
        }

        public static int PageCacheExpiresInSeconds
        {
            get
            {
                return fieldPageCacheExpiresInSeconds;
            }
        }

        public static string ConnectionString
        {
            get
            {
                return fieldConnectionString;
            }
        }

        public static bool EnableSsl
        {
            get
            {
                return fieldEnableSsl;
            }
        }
    }

    public class Security
    {
        /// <summary>
        /// The format name is compared ordinally, so only the exact lowercase "sha1" and "md5"
        /// select a hash. "SHA1", "Md5", null or any other name returns an empty string. The result
        /// is the hash text from FormsAuthentication. It is not reversible, and because no salt is
        /// added, the same password and format always give the same string.
        /// </summary>
        public static string EncryptPassword(string password, string passwordformate)
        {
            if (string.CompareOrdinal(passwordformate, "sha1") == 0)
            {
                return System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(password, "sha1");
            }
            else if (string.CompareOrdinal(passwordformate, "md5") == 0)
            {
                return System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(password, "md5");
            }
            else
            {
                return "";
            }
        }


    }
}
