/*
 * Extends the server dump by copying every param/val row of the misc table into Server.misc after
 * the base dump has run.
 */
namespace psa110dumpagent
{
	using System;
	using System.Collections.Generic;

	using psadumpschema;
	using psadumpschema.Types;

	public class ServerDumpObject : psa104dumpagent.ServerDumpObject
	{
		public ServerDumpObject(psa9dumpagent.Psa9DumpAgent dumpAgent, Admin owner, Server server)
			: base(dumpAgent, owner, server)
		{
		}

		protected override void doServerDump()
		{
			base.doServerDump();
			dumpMisc();
		}

		private void dumpMisc()
		{
			try {
				List<NameValueElement> miscDump = new List<NameValueElement>();
				using (psadumpagent.PSASQLRecordSet rs = Db.query("SELECT `param`, `val` FROM misc")) {
					while (rs.next()) {
						miscDump.Add(new NameValueElement(rs["param"], rs["val"]));
					}
				}

				// With an empty table, Server.misc is left untouched.
				if (miscDump.Count > 0) {
					Server.misc = new ServerMisc();
					Server.misc.param = miscDump;
				}
			} catch (Exception e) {
				// A failure in the query or in any row is logged, and the rows read so far are
				// dropped, since Server.misc is set only after the loop.
				DumpEnv.onError("Unable to dump psa.misc table content", e);
			}
		}
	}
}
