/*
 * Plain data holders with public fields that copy selected properties from repository template,
 * field, tag, link-type and classification-level objects. Parameterless constructors leave every
 * field at its default.
 */
using System.Web;
using System.Web.Caching;
using System.Web.UI;

using Web.Util;
using Web.Util.Cache;

using Obnevio.RepositoryAccess;


namespace WebLinkControls
{
	public class RepositoryMetadata
	{
		public TemplateDefinition[] templates;
		public FieldDefinition[] fields;
		public RepositoryMetadata() {}
	}
	public class AllTemplateInfo
	{
		public TemplateDefinition template;
		public FieldDefinition[] fields;
		public int[] TemplateRequiredFields;
		public AllTemplateInfo() { }
	}

	public class TagDefinition
	{
		public int id;
		public string name;
		public string description;
		public bool isSecure;
		public string watermark;
		public TagDefinition() { }
		public TagDefinition(TagInfo tag)
		{
			this.id = tag.Id;
			this.name = tag.Name;
			this.description = tag.Description;
			this.isSecure = tag.IsSecure;
			this.watermark = tag.WatermarkText;
		}

		/// <summary>
		/// An assigned tag supplies only id, name and the secure flag, so description and watermark
		/// stay null.
		/// </summary>
		public TagDefinition(AssignedTag tag)
		{
			this.id = tag.TagId;
			this.name = tag.TagName;
			this.isSecure = tag.IsSecure;
		}
	}

	public class LinkDefinition
	{
		public int id;
		public string sourceName;
		public string targetName;
		public LinkDefinition() { }
		/// <summary>
		/// The source and target names are the link type's labels for each side.
		/// </summary>
		public LinkDefinition(EntryLinkTypeInfo link)
		{
			this.id = link.Id;
			this.sourceName = link.SourceLabel;
			this.targetName = link.TargetLabel;
		}
	}

	public class ClassificationLevelDefinition
	{
		public int id;
		public string name;
		public string description;
		public ClassificationLevelDefinition() { }
		public ClassificationLevelDefinition(ClassificationLevelInfo level)
		{
			// The id here is the level number.
			this.id = level.LevelNumber;
			this.name = level.Name;
			this.description = level.Description;
		}
	}
}
