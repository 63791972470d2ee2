/*
 * Template dumper that uses the psa101 template checker. For parametrized and automatic templates,
 * it turns the phpSettingsId template item into a PhpSettings object after the base has filled its
 * references.
 */
using System.Collections.Generic;
using psa9dumpagent.Dumpers;
using psa9dumpagent;
using psadumpschema;

namespace psa104dumpagent.Dumpers
{
	public class TemplateDumper : psa101dumpagent.Dumpers.TemplateDumper
	{
		public TemplateDumper(Psa9DumpAgent dumpAgent)
			: base(dumpAgent) { }

		protected override psa100dumpagent.Checkers.TemplateChecker createTemplateChecker()
		{
			return new psa101dumpagent.Checkers.TemplateChecker();
		}

		protected override void fillObjectsByReferencesFromTemplate(Template template, Dictionary<string, string> templateItemsData)
		{
			base.fillObjectsByReferencesFromTemplate(template, templateItemsData);
			// Other template types keep the raw item untouched.
			if (template.type == TemplateType.Parametrized || template.type == TemplateType.Automatical)
			{
				if (templateItemsData.ContainsKey(PhpSettingsDumper.PHP_SETTING_ID))
				{
					PhpSettingsDumper phpSettingsDumper = new PhpSettingsDumper(DumpAgent);
					template.phpSettings = phpSettingsDumper.DumpSettings(templateItemsData[PhpSettingsDumper.PHP_SETTING_ID]);
					// The id is removed once converted, so anything reading templateItemsData
					// afterwards no longer sees it.
					templateItemsData.Remove(PhpSettingsDumper.PHP_SETTING_ID);
				}
			}
		}
	}
}
