// Stand-in for the panel's dump engine (psa9dumpagent): puts content beside the dump, a folder as a
// zip file and a file as a copy, in the owner's folder of the dump, and names it in the object's
// content list.
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using psadumpschema.Types;

namespace psa9dumpagent
{
    public class VHostContentBuilder
    {
        /// <summary>Content files made in this process, so none is made twice until ResetCache.</summary>
        private static readonly List<string> s_made = new List<string>();

        private readonly Psa9DumpAgent m_dumpAgent;

        public VHostContentBuilder(Psa9DumpAgent dumpAgent)
        {
            m_dumpAgent = dumpAgent;
        }

        public static void ResetCache()
        {
            lock (s_made)
            {
                s_made.Clear();
            }
        }

        /// <summary>
        /// A folder that isn't there is reported as a warning and left out.
        /// </summary>
        public void AddDirectoryToContent(object contentHolder, CidType type, string directory, object owner, string prefix)
        {
            if (!Directory.Exists(directory))
            {
                m_dumpAgent.DumpEnv.addWarning(string.Format("The content folder {0} is not found", directory));
                return;
            }
            string relativePath = contentPath(owner, prefix, ".zip");
            string fullPath;
            if (startMaking(relativePath, out fullPath))
            {
                ZipFile.CreateFromDirectory(directory, fullPath);
            }
            ((IContentHolder)contentHolder).content.Add(new Cid(type, relativePath));
        }

        public void AddFileToContent(object contentHolder, CidType type, string file, object owner, string prefix)
        {
            if (!File.Exists(file))
            {
                m_dumpAgent.DumpEnv.addWarning(string.Format("The content file {0} is not found", file));
                return;
            }
            string relativePath = contentPath(owner, prefix, Path.GetExtension(file));
            string fullPath;
            if (startMaking(relativePath, out fullPath))
            {
                File.Copy(file, fullPath);
            }
            ((IContentHolder)contentHolder).content.Add(new Cid(type, relativePath));
        }

        private string contentPath(object owner, string prefix, string extension)
        {
            return Path.Combine(m_dumpAgent.FsCreator.GetObjectPath(owner), prefix + extension);
        }

        /// <summary>
        /// False when the file was made already; otherwise its folder is made and an old file gone.
        /// </summary>
        private bool startMaking(string relativePath, out string fullPath)
        {
            fullPath = Path.Combine(m_dumpAgent.DumpEnv.Params.m_sessionPath, relativePath);
            lock (s_made)
            {
                if (s_made.Contains(fullPath))
                {
                    return false;
                }
                s_made.Add(fullPath);
            }
            Directory.CreateDirectory(Path.GetDirectoryName(fullPath));
            File.Delete(fullPath);
            return true;
        }
    }
}
