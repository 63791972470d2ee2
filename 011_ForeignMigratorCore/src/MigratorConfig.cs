namespace ForeignMigratorCore
{
    /// <summary>
    /// The migrator's folders in this process, as its host sets them; null where none is set.
    /// </summary>
    public static class MigratorConfig
    {
        /// <summary>Folder of the running migrator program or plug-in.</summary>
        public static string WorkDirectory { get; set; }
        /// <summary>Folder under which dumps are made.</summary>
        public static string DumpTempDir { get; set; }
        public static string LocaleDirectory { get; set; }
        public static string PleskInstallDir { get; set; }
        /// <summary>Folder of the platform plug-ins.</summary>
        public static string PlatformsDirectory { get; set; }
        public static string ServiceDirectory { get; set; }
    }
}
