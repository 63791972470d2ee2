// Stand-in for the panel's dump engine (psa9dumpagent): helpers of the dump objects.
using System.Collections.Generic;
using System.IO;
using System.Xml.XPath;
using psadumpagent;

namespace psa9dumpagent.Helpers
{
    public static class DumpHelpers
    {
        /// <summary>
        /// The first two columns of a query's rows as names and values; a later name wins.
        /// </summary>
        public static Dictionary<string, string> ReadNameValues(PSASQLDatabase db, string sql)
        {
            Dictionary<string, string> values = new Dictionary<string, string>();
            using (PSASQLRecordSet rs = db.query(sql))
            {
                while (rs.next())
                {
                    values[rs[0]] = rs[1];
                }
            }
            return values;
        }

        /// <summary>
        /// Each child element of the document's root that has the name, as a document of its own.
        /// </summary>
        public static List<XPathNavigator> SplitElements(string xml, string elementName)
        {
            List<XPathNavigator> documents = new List<XPathNavigator>();
            XPathNavigator root = new XPathDocument(new StringReader(xml)).CreateNavigator();
            foreach (XPathNavigator element in root.Select("/*/" + elementName))
            {
                documents.Add(new XPathDocument(new StringReader(element.OuterXml)).CreateNavigator());
            }
            return documents;
        }
    }
}
