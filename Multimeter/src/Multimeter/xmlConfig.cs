/*
 * Keeps a per-user settings file, Config.xml, in a folder named after the entry assembly under the
 * local application data folder. The file has an appSettings root holding add elements with key
 * and value attributes. Construction reads any stored Version, then IniReset either creates the
 * file with defaults or adds the app.config settings it lacks, and finally stamps the current
 * Version and Product. WriteConfig reloads the file from disk, edits it and saves it on every
 * call, while ReadConfig and IsKeyExist search the in-memory Config, which must already be loaded.
 */
using System;
using System.Configuration;
using System.Reflection;
using System.Xml;
using System.IO;

namespace Multimeter
{
    public class xmlConfig
    {
        public string strFileName;
        /// <summary>
        /// Holds the most recently loaded document; WriteConfig replaces it with a fresh load on
        /// each call, so edits made through this field and not yet saved are lost on the next
        /// write.
        /// </summary>
        public XmlFiles Config;
        /// <summary>
        /// The Version the file held when this instance was constructed, before IniReset rewrote it;
        /// null when there was no file.
        /// </summary>
        private string storedVersion;

        public xmlConfig()
        {
            string appDataPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            string appName = System.IO.Path.GetFileName(System.Reflection.Assembly.GetEntryAssembly().GetName().Name);
            strFileName = appDataPath + "\\" + appName + "\\Config.xml";

            // IsUpdate compares with the version an earlier start left, read before IniReset
            // writes the current one.
            if (IsExist())
            {
                Config = new XmlFiles(strFileName);
                // A file without a Version entry yields an empty string here, which IsUpdate
                // treats the same as a missing version.
                storedVersion = ReadConfig("Version");
            }

            // 预设值不足用app.config资料补充。

            IniReset();

        }

        /// <summary> 写Config.Xml
        /// 
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        public void WriteConfig(string key, string value)
        {
            bool isModified = false;
            Config = new XmlFiles(strFileName);
            XmlNodeList configXmlList = Config.SelectSingleNode("appSettings").ChildNodes;
            foreach (XmlNode xn in configXmlList)
            {
                // Every child of appSettings is cast to XmlElement, so a comment or text node
                // placed there makes this cast throw.
                XmlElement ele = (XmlElement)xn;
                string elementKey = ele.GetAttribute("key");
                // Keys match case-sensitively, and only the first element with the key is updated;
                // when none matches, a new add element is appended.
                if (elementKey == key)
                {
                    ele.SetAttribute("value", value);
                    isModified = true;
                    break;
                }
            }
            if (!isModified)
            {
                CreateNode(Config, Config.SelectSingleNode("appSettings"), key, value);
            }
            // Because the save happens inside every call, each WriteConfig costs a full load and a
            // full save of the file.
            Config.Save(strFileName);

        }
        /// <summary>
        /// 读Config,Xml
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public string ReadConfig(string key)
        {
            XmlNodeList configXmlList = Config.SelectSingleNode("appSettings").ChildNodes;
            foreach (XmlNode xn in configXmlList)
            {
                XmlElement ele = (XmlElement)xn;
                string elementKey = ele.GetAttribute("key");
                if (elementKey == key)
                {
                    return ele.GetAttribute("value");
                }

            }
            // An empty string is returned both for an absent key and for an element without a
            // value attribute, so callers cannot tell these cases from a stored empty value.
            return "";
        }

        /// <summary>
        /// 档案是否存在
        /// 
        /// </summary>
        /// <returns></returns>
        public bool IsExist()
        {
            if (!File.Exists(strFileName))
            {
                return false;
            }
            else
            {
                return true;
            }
        }
        /// <summary>
        /// 建立启始xml
        /// </summary>
        public void CreateXmlFile()
        {
            XmlDocument doc = new XmlDocument();
            XmlNode node = doc.CreateXmlDeclaration("1.0", "utf-8", "");
            doc.AppendChild(node);
            //建立根节点appSettings
            XmlNode root = doc.CreateElement("appSettings");
            doc.AppendChild(root);


            //贯路率、采样时间设置
            CreateNode(doc, root, "SamplingRateMin", "0");
            CreateNode(doc, root, "SamplingRateSec", "1");
            CreateNode(doc, root, "SamplingTimeH", "0");
            CreateNode(doc, root, "SamplingTimeMin", "1");

            //采样模式设置
            CreateNode(doc, root, "SamplingMode", "0");
            try
            {
                doc.Save(strFileName);
            }
            catch (Exception e)
            {
                // A failed save is only written to the console and is not rethrown.
                Console.WriteLine(e.Message);
            }
        }

        public void CreateNode(XmlDocument xmlDoc, XmlNode parentNode, string key, string value)
        {
            XmlNode node = xmlDoc.CreateNode(XmlNodeType.Element, "add", null);
            XmlElement ele = (XmlElement)node;
            ele.SetAttribute("key", key);
            ele.SetAttribute("value", value);
            // There is no check for an existing key, so callers such as WriteConfig search first;
            // the new node reaches disk only when the caller saves xmlDoc.
            parentNode.AppendChild(node);
        }

        /// <summary>
        /// key是否存在true yes false no
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public bool IsKeyExist(string key)
        {
            XmlNodeList configXmlList = Config.SelectSingleNode("appSettings").ChildNodes;
            foreach (XmlNode xn in configXmlList)
            {
                XmlElement ele = (XmlElement)xn;
                string elementKey = ele.GetAttribute("key");
                if (elementKey == key)
                {
                    return true;
                }

            }
            return false;
        }
        /// <summary>
        /// 初始化文件 IO错误时 覆盖，key不存在时补值
        /// </summary>
        public void IniReset()
        {
            string appDataPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            string appName = System.IO.Path.GetFileName(System.Reflection.Assembly.GetEntryAssembly().GetName().Name);
            string ConfigPath = appDataPath + "\\" + appName;
            if (!Directory.Exists(ConfigPath))
            {
                Directory.CreateDirectory(ConfigPath);
            }
            if (!IsExist())
            {
                // A new file starts from the built-in defaults; each app.config setting then goes
                // through WriteConfig, which overwrites a default that has the same key and
                // appends the rest.
                CreateXmlFile();

                System.Configuration.Configuration configApp = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                string[] strKeys = configApp.AppSettings.Settings.AllKeys;

                foreach (string strkey in strKeys)
                {
                    WriteConfig(strkey, configApp.AppSettings.Settings[strkey].Value);
                }
                // The folder name comes from the entry assembly, while Version and Product come
                // from the assembly that contains this class, and the two can differ.
                string version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                string product = Assembly.GetExecutingAssembly().GetName().Name.ToString();
                WriteConfig("Version", version);
                WriteConfig("Product", product);
            }
            else
            {
                Config = new XmlFiles(strFileName);
                System.Configuration.Configuration configApp = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                string[] strKeys = configApp.AppSettings.Settings.AllKeys;

                foreach (string strkey in strKeys)
                {
                    // IsKeyExist searches Config as loaded just above or as reloaded by the last
                    // WriteConfig, so keys added earlier in this loop are seen.
                    bool ret = IsKeyExist(strkey);
                    //有这个key不替换当前value,只有用来检测是否有出货更新的key
                    if (!ret)
                    {
                        WriteConfig(strkey, configApp.AppSettings.Settings[strkey].Value);
                    }

                }
                string version = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                string product = Assembly.GetExecutingAssembly().GetName().Name.ToString();
                // Version and Product are overwritten on every start, whatever values were stored
                // before.
                WriteConfig("Version", version);
                WriteConfig("Product", product);

            }
            // Config at this point is the document the last WriteConfig loaded and saved, so this
            // save rewrites the same content.
            Config.Save(strFileName);
        }

        /// <summary>
        /// 软件是否更新(暂时用不到)
        /// </summary>
        /// <returns></returns>
        public bool IsUpdate()
        {
            // The version stored before this instance's IniReset wrote the current one; a new
            // instance would read back the version that IniReset had just written.
            string xmlVersion = storedVersion;
            string appVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();// local version

            // Compared part by part as numbers; a missing or unreadable stored version counts as
            // older.
            Version.TryParse(xmlVersion, out Version oldVersion);
            return new Version(appVersion).CompareTo(oldVersion) > 0;
        }
    }
}
