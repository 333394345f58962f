/*
 * Builds a search panel that limits results to a folder path, with a checkbox for including
 * subfolders, and emits the matching "{LF:Lookin=...}" clause. The Path property lets other code
 * read or preset the box, and it builds the controls first if needed.
 */
using System;
using System.Resources;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.IO;

using WLConfigUtility;

namespace WebLinkControls
{
	internal class SearchElementWithinFolder : SearchElement
	{
		LiteralControl PathBoxText;
		HtmlInputText PathBox;
		CheckBox RecursiveBox;

		internal SearchElementWithinFolder( SearchForm MyForm ) : base( MyForm ) 
		{
		}

		#region Attach controls to the Placeholder and add eventhandlers

		protected override void CreateChildControls()
		{
			base.CreateChildControls();

			PathBoxText = new LiteralControl();
			PathBox = new HtmlInputText();
			PathBox.Attributes.Add( "onkeypress", SearchForm.KeyPressHandler );
			RecursiveBox = new CheckBox();

			CriteriaDiv.Controls.Add(PathBoxText);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(PathBox);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(RecursiveBox);
		}
		#endregion

		#region Events

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad (e);

			PathBoxText.Text = m_strings.GetString("STR_LIMIT_SEARCH_FOLDER");
			RecursiveBox.Text = m_strings.GetString("STR_SEARCH_SUBFOLDERS");
		}

		#endregion

		#region Properties

		internal override string HelpStringKey
	    {
	        get
	        {
	            return "STR_WITHIN_FOLDER_SEARCH_HELP";
	        }
	    }

        internal override string TitleStringKey
        {
            get
            {
                return "STR_WITHIN_FOLDER";
            }
        }

        internal override string HelpButtonDescriptionKey
        {
            get
            {
                return "STR_WITHIN_FOLDER_SEARCH_HELP_BUTTON_DESCRIPTION";
            }
        }

        internal override string CloseButtonDescriptionKey
        {
            get
            {
                return "STR_WITHIN_FOLDER_SEARCH_CLOSE_BUTTON_DESCRIPTION";
            }
		}

		internal override SearchType Type
		{
			get
			{
				return StorageKey;
			}
		}

		internal static SearchType StorageKey
		{
		    get
		    {
		        return SearchType.WithinFolderSearch;
		    }
		}
		#endregion

		#region overrides

		/// <summary>
		/// An empty path returns "", which adds no folder limit. Quotes in the path are doubled,
		/// and an unchecked subfolder box adds ", Subfolders=0". For example, path \Docs with the
		/// box unchecked gives {LF:Lookin="\Docs", Subfolders=0}.
		/// </summary>
		internal override string GetSearchCommand()
		{
			string SearchCommand = "";
			if(PathBox.Value.Length > 0)
			{
				SearchCommand = "{LF:Lookin=\"" + PathBox.Value.Replace("\"","\"\"") + "\"";
				if(!RecursiveBox.Checked)
				{
					SearchCommand += ", Subfolders=0";
				}
				SearchCommand += "}";
			}
			return SearchCommand;
		}

		/// <summary>
		/// Defaults to an empty path with subfolders included.
		/// </summary>
		internal override void Reset()
		{
			EnsureChildControls();
			PathBox.Value = "";
			RecursiveBox.Checked = true;
		}
		#endregion

		/// <summary>
		/// Both accessors call EnsureChildControls, so Path can be read or set before the control
		/// tree has been built, without a null PathBox.
		/// </summary>
		internal string Path
		{
			get
			{
				EnsureChildControls();
				return PathBox.Value;
			}
			set
			{
				EnsureChildControls();
				PathBox.Value = value;
			}
		}
	}
}
