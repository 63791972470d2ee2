// Stand-in for the panel's dump engine (psa100dumpagent.Checkers): what of a template the dump can't
// carry.
using System.Collections.Generic;

namespace psa100dumpagent.Checkers
{
    public class TemplateChecker
    {
        /// <summary>
        /// Items that still refer to an object by its id on this server (names ending in "Id" or
        /// "_id"): the id means nothing on another.
        /// </summary>
        public IList<string> GetUnsupportedItems(IDictionary<string, string> templateItems)
        {
            List<string> unsupported = new List<string>();
            foreach (string name in templateItems.Keys)
            {
                if (name.EndsWith("Id") || name.EndsWith("_id"))
                {
                    unsupported.Add(name);
                }
            }
            return unsupported;
        }
    }
}
