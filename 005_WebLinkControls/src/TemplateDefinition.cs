/*
 * Copies a template's id, its name and the ids of its fields, in the template's field order.
 */
using System.Linq;

using Obnevio.RepositoryAccess;


namespace WebLinkControls
{
	public class TemplateDefinition
	{
		public int id;
		public string name;
		public int[] fields;
		public TemplateDefinition() { }
		public TemplateDefinition(TemplateInfo template)
		{
			this.id = template.Id;
			this.name = template.Name;
			this.fields = template.Fields.Select(f => f.Id).ToArray();
		}
	}
}
