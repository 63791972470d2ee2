/*
 * Adds file sharing and an admin-dumps disk usage flag to the server dump. After the base server
 * dump, the file-sharing settings are dumped. Unless only configuration is requested, the fs
 * directory under the virtual hosts directory is then attached as content. A failure while
 * attaching is reported through onError and does not abort the server dump.
 */
using System;
using System.IO;

using psadumpagent;
using ixvarel;

using psa9dumpagent;
using psa100dumpagent.Helpers;

using psadumpschema;
using psadumpschema.Types;

namespace psa103dumpagent
{
    public class ServerDumpObject : psa102dumpagent.ServerDumpObject
    {
        /// <summary>
        /// Used both as the directory name under VHostDir and as the content name for the attached
        /// directory.
        /// </summary>
        private const string c_fileSharingDomainName = "fs";
        private const string MISC_INC_ADMINDUMPS = "include_admindumps";
       
        public ServerDumpObject(Psa9DumpAgent dumpAgent, Admin owner, Server server)
            :base(dumpAgent, owner, server)
        {
        }

        protected override void doServerDump()
        {
            base.doServerDump();

            dumpFileSharing();
        }

        private void dumpFileSharing()
        {
            dumpServerFileSharingSettings();

            // Settings are dumped even for configuration-only dumps; only the directory content is
            // skipped.
            if (!DumpEnv.ConfigurationOnly)
            {
                try
                {
                    addDirectoryToContent(Server, CidType.FILES_SHARING, Path.Combine(DumpEnv.VHostDir, c_fileSharingDomainName), Server, c_fileSharingDomainName);
                }
                catch (Exception e)
                {
                    DumpEnv.onError("Unable to backup file sharing", e);
                }
            }
        }

        protected override ServerPreferences dumpServerPreferences()
        {
            ServerPreferences result = base.dumpServerPreferences();
            // The flag is set only when include_admindumps exists and equals "true" ignoring case,
            // e.g. "True" or "TRUE". Any other value leaves diskUsage as the base produced it.
            if (serverParams.ContainsKey(MISC_INC_ADMINDUMPS))
            {
                if (string.Compare(serverParams[MISC_INC_ADMINDUMPS], Boolean.TrueString, true) == 0)
                {
                    result.diskUsage.includeAdmindumps = new psadumpschema.Types.EmptyTypeEntity();
                }
            }
            return result;
        }
    }
}
