/*
 * Provides a lazily created, process-wide factory for database access, configuration, version data
 * and password encryption, whose concrete type is found by reflection. The first read of psa calls
 * loadPsaFactory, which reads the installed version and scans the work directory. It tries
 * version-specific assembly files first, then any file matching the general pattern, and keeps the
 * first concrete subclass that constructs.
 */
using System;
using ixvarel.Logger;
using System.Reflection;
using ixvarel;

namespace PsaFactory
{
    public abstract class Psafactory
    {
        /// <summary>
        /// Cached instance; stays null until a load succeeds, so a failed load is retried on the
        /// next access.
        /// </summary>
        private static Psafactory m_psa = null;

        public static Psafactory psa
        {
            get {
                if(m_psa == null) {
                    m_psa = loadPsaFactory();
                }
                if(m_psa == null) {
                    throw new InvalidOperationException("psa==null");
                }
                return m_psa;
            }
        }

        public abstract IPSADatabase db { get; }
        public abstract IPSADatabase newMySqlDatabase(string mysqlHost, string mysqlLogin, string mysqlPassword, int mysqlPort);
        public abstract string getConfig(string paramName);
        public abstract string setConfig(string paramName, string value);
        public abstract int get_ConfigDWORD(string paramName);
        public abstract void set_ConfigDWORD(string paramName, int value);
        public abstract string BuildVersion {get;}
        public abstract bool isVps { get; }
        public abstract string ComponentVersionInfo(string compName);

        public abstract bool IsSpamAssassinInstalled { get; }

        public abstract string DecryptPassword(string password);
        public abstract string EncryptPassword(string password);

        /// <summary>
        /// Returns null instead of throwing when the assembly cannot be loaded or its types cannot
        /// be enumerated, so the caller moves on to the next file.
        /// </summary>
        private static Psafactory loadPsaFactoryFromFile(String file)
        {
            Logger.Debug("start load psa factory from file", file);
            try
            {
                Assembly assembly = Assembly.LoadFrom(file);
                foreach(Type type in assembly.GetTypes()) {
                    if(!type.IsAbstract && type.IsSubclassOf(typeof(Psafactory))) {
                        Logger.Debug("Create psa factory from type", type.ToString());
                        try {
                            // Activator.CreateInstance(type) needs a public parameterless
                            // constructor; a type lacking one throws here and is skipped.
                            Psafactory obj = (Psafactory)Activator.CreateInstance(type);
                            if(obj != null) {
                                return obj;
                            }
                        } catch(Exception e) {
                            // A failing constructor is logged and the loop tries the next matching
                            // type in the same assembly.
                            Logger.IgnoreError(e);
                        }
                    }
                }
            }
            catch(Exception e) {
                Logger.IgnoreError(e);
            }
            return null;
        }
        private static Psafactory loadPsaFactory()
        {
            Logger.Debug("loadPsaFactory");
            try {
                // A null version means no installation was detected; that exception is caught
                // below and wrapped like any other failure.
                Version psaVersion = Config.getPSAVersion();
                if(psaVersion == null) {
                    throw new ApplicationException("Plesk not found!");
                }

                Logger.Debug(string.Format("Load factory for psa version {0}", psaVersion));

                string[] files = AssemblyLoader.GetAssemblyFilesByVersion(Config.WorkDirectory, "PsaFactory{0}.dll", psaVersion);
                foreach(string file in files) {
                    Psafactory f = loadPsaFactoryFromFile(file);
                    if(f != null) {
                        Logger.Debug("versionned psa factory is loaded from file", file);
                        return f;
                    }
                }

                // The wildcard fallback can include files already tried in the versioned pass;
                // they are loaded again.
                files = AssemblyLoader.GetAssemblyFiles(Config.WorkDirectory, "PsaFactory*.dll");
                foreach(string file in files) {
                    Psafactory f = loadPsaFactoryFromFile(file);
                    if(f != null) {
                        Logger.Debug("common psa factory is loaded from file", file);
                        return f;
                    }
                }
            }
            catch(Exception e) {
                // The original exception is kept as the inner exception and its message is folded
                // into the new one before logging and rethrowing.
                ApplicationException ae = new ApplicationException(string.Format("Cannot load psa factory [{0}]", e.Message), e);
                Logger.Error(ae.Message, e);
                throw ae;
            }
            // Reached only when both scans finish without producing an instance.
            throw new ApplicationException("Could not find psa factory");
        }
    }
}
