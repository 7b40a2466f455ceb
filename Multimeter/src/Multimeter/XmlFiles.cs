/*
 * An XmlDocument that loads the given file as soon as it is constructed and remembers its path.
 * Its helpers run an XPath query and return the first matching node, that node's inner text, or
 * its children.
 */
using System.Xml;

namespace Multimeter
{
    public class XmlFiles : XmlDocument
    {
        private string _xmlFileName;

        #region XmlFileName
        public string XmlFileName
        {
            get
            {
                return _xmlFileName;
            }
            set
            {
                _xmlFileName = value;
            }
        }
        #endregion
        /// <summary>
        /// 创建XmlDocument实例时,如果传递的参数不为空，则同时加载XML文档，否则只创建实例
        /// </summary>
        /// <param name="xmlFile">string xmlFile:XML文档相对于应用程序所在的相对路径</param>
        public XmlFiles(string xmlFile)
        {
            XmlFileName = xmlFile;
            // Set to null before Load, so no external resources such as DTDs or entities are
            // fetched while the file is read.
            XmlResolver = null;
            Load(xmlFile);
        }

        /// <summary>
        /// 返回指定的节点
        /// </summary>
        /// <param name="xPath">string xPath:XML文档中的节点XPath,如/DataSet/Result</param>
        /// <returns></returns>
        public XmlNode FindNode(string xPath)
        {
            return this.SelectSingleNode(xPath);
        }

        /// <summary>
        /// 返回指定的节点内容
        /// </summary>
        /// <param name="xPath">string xPath:XML文档中的节点XPath,如/DataSet/Result/Name</param>
        /// <returns></returns>
        public string GetNodeValue(string xPath)
        {
            XmlNode Node = this.SelectSingleNode(xPath);
            // When nothing matches, Node is null and this line throws NullReferenceException;
            // FindNode returns null in that case instead.
            return Node.InnerText;
        }

        /// <summary>
        /// 返回指定的节点集合
        /// </summary>
        /// <param name="xPath">string xPath:XML文档中的节点XPath,如/DataSet/Result/Name</param>
        /// <returns></returns>
        public XmlNodeList GetNodeList(string xPath)
        {
            // Only the first match's children are returned, not every node the XPath selects; no
            // match throws as in GetNodeValue.
            return this.SelectSingleNode(xPath).ChildNodes;
        }
    }
}
