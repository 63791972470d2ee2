namespace CyteVo
{
    public abstract partial class PsaInfo<TDumpEnv>
    {
        /// <summary>
        /// The panel's settings (the misc table), each as a misc entry of the server.
        /// </summary>
        private void getMiscSettings(CapabilityInfo resourceUsage)
        {
            using (PsaFactory.IPSARecordset rs = PsaFactory.Psafactory.psa.db.query("SELECT param, val FROM misc"))
            {
                while (rs.next())
                {
                    resourceUsage.AddMisc(rs[0], rs[1]);
                }
            }
        }
    }
}
