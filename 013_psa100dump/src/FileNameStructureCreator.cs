/*
 * Registers mail users, hosting entries and subdomains under the object path of their owner, each
 * with its own name option. Mail users and hosting entries take a name normalized from the owning
 * Site's ascName and id. Subdomains take their own normalized short name, a dot, and the owner's
 * object id.
 */
using System;
using psadumpschema;

namespace psa100dump
{
	public class FileNameStructureCreator : psadumpschema.FileNameStructureCreator
	{
		public FileNameStructureCreator(string profileName, string profileId)
			: base(profileName, profileId)
		{
		}

		public override void RegistryMailNameObjectPath(MailUser mailUser, object owner)
		{
			// The owner must be a Site; any other owner makes this cast throw
			// InvalidCastException.
			Site site = (Site)owner;
			string reg_option = FileNameStructureCreator.normalizeLongString(site.ascName, site.id);
			registryObjectPath(mailUser, GetObjectPath(owner), null, reg_option);
		}

		public override void RegistryPhostingObjectPath(Phosting phosting, string phostingId, object owner)
		{
			Site site = (Site)owner;
			string reg_option = FileNameStructureCreator.normalizeLongString(site.ascName, site.id);
			registryObjectPath(phosting, GetObjectPath(owner), null, reg_option);
		}

		public override void RegistrySubdomainObjectPath(Subdomain subDomain, String subdomainId, object owner)
		{
			String ascName = FileNameStructureCreator.normalizeShortString(subDomain.ascName, subDomain.id);
			String contId = this.getObjectData(owner).objectId;
			// The option is the normalized subdomain name, a dot, then the owning object's id.
			registryObjectPath(subDomain, GetObjectPath(owner), null, String.Format("{0}.{1}", ascName, contId));
		}
	}
}
