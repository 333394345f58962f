using System;
using System.Collections;
using System.Data;
using System.Resources;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace WebLinkControls
{
	internal class FieldInput : System.Web.UI.WebControls.WebControl, INamingContainer
	{
		private LiteralControl m_NameText;
		private HtmlInputText m_Input;
		private DropDownList m_Select;
		private HtmlGenericControl m_DateSpan;
		private DateInput m_StartDate;
		private DateInput m_EndDate;

		protected Internationalizer m_strings;

		internal FieldInput()
		{
		}

		internal Obnevio.RepositoryAccess.FieldType Type
		{
			get 
			{
				// This cast throws if Type was never set, so Type must be assigned before Show or
				// IsDate is reached.
				return (Obnevio.RepositoryAccess.FieldType)ViewState["Type"];
			}
			set
			{
				ViewState["Type"] = value;
			}
		}

		internal bool AutoPostBack
		{
			get
			{
				// Compatible with older view state where
				// ViewState["AutoPostBack"] was not set on construction
				object oAPB = ViewState["AutoPostBack"];
				// A missing or non-bool entry reads as false instead of failing the cast.
				if(!(oAPB is bool))
				{
					return false;
				}
					
				return (bool)oAPB;
			}
			set
			{
				ViewState["AutoPostBack"] = value;

				// On postback, m_Select is created only in Show, so a value set before then is
				// applied when Show reads this property.
				if(m_Select != null)
					m_Select.AutoPostBack = value;
			}
		}

		public event EventHandler SelectValueChanged;

		// ArrayList of valid options for the dropdown box.
		internal ArrayList List
		{
			get
			{
				return (ArrayList)ViewState["List"];
			}
			set
			{
				ViewState["List"] = value;
			}
		}

		// Field ID #
		internal  int FieldID
		{
			get
			{
				return (int)ViewState["FieldID"];
			}
			set
			{
				ViewState["FieldID"] = value;
			}
		}

		// Field Name
		internal  string Name
		{
			get
			{
				return (string)ViewState["Name"];
			}
			set
			{
				ViewState["Name"] = value;
			}
		}

		/// <summary>
		/// If true, no input value will cause surch query
		/// </summary>
		internal bool Independent
		{
			get
			{
				object temp = ViewState["Independent"];
				return temp != null ? (bool)ViewState["Independent"] : false;
			}
			set
			{
				ViewState["Independent"] = value;
			}
		}

		/// <summary>
		/// If true, the input value will use the "Exact Match" search operator 
		/// (instead of the "Starts With" search operator)
		/// </summary>
		internal bool Indexed
		{
			get
			{
				return (bool)ViewState["Indexed"];
			}
			set
			{
				ViewState["Indexed"] = value;
			}
		}

		// 0 means not a field-group-field, anything else means that it is a group field.
		internal int FieldGroupId
		{
			get
			{
				return (int)ViewState["FieldGroupId"];
			}
			set
			{
				ViewState["FieldGroupId"] = value;
			}
		}

		/// <summary>
		/// Display the SelectList with the current set of options in the ListBox.  If the
		/// existing value is still valid, select it.
		/// </summary>
		internal void ResetOptions()
		{
			ArrayList optList = List;
			string newValue = m_Select.SelectedValue;
			m_Select.Items.Clear();

			// If the first item in the list is a single blank space, then
			// remove the space (want to display a blank option in the drop
			// down).

			if(((string)optList[0]).Equals(" ")) 
				optList[0] = "";

			// If the first item in the list is not empty, then add an empty
			// string as the first item so that we can display a blank option
			// in the drop down.

			else if(((string)optList[0]).Length > 0)
				optList.Insert(0, "");

			foreach(string s in optList)
				m_Select.Items.Add(new ListItem(s));

			// When the previous selection is no longer among the options, listeners are told the
			// value changed, since the dropdown now shows a different selection.
			if(optList.Contains(newValue))
				m_Select.SelectedValue = newValue;
			else if (SelectValueChanged != null)
				SelectValueChanged(this, EventArgs.Empty);
		}

		internal  void Show(bool Clear)
		{
			// Child controls are built once; later calls only refresh the label and, when Clear is
			// true, reset the values and choose which input is visible.
			if (m_NameText == null)
			{
				// Name
				m_NameText = new LiteralControl();

				// Select
				m_Select = new DropDownList();
				m_Select.AutoPostBack = AutoPostBack;
				m_Select.SelectedIndexChanged += delegate(object sender, EventArgs args)
				{
					if (SelectValueChanged != null)
						SelectValueChanged(this, args);
				};

				// Input
				m_Input = new HtmlInputText();
				m_Input.Attributes.Add("onkeypress", SearchForm.KeyPressHandler);

				// Date Span
				m_DateSpan = new HtmlGenericControl("span");
				m_StartDate = new DateInput();
				m_EndDate = new DateInput(m_StartDate);

				Controls.Add(m_NameText);
				Controls.Add(new LiteralControl("<br>"));
				Controls.Add(m_Select);
				Controls.Add(m_Input);
				Controls.Add(m_DateSpan);
				m_DateSpan.Controls.Add(m_StartDate);
				m_DateSpan.Controls.Add(new LiteralControl("<br>"));
				m_DateSpan.Controls.Add(m_EndDate);
				Controls.Add(new LiteralControl("<br>"));
			}

			// The name is HTML-encoded because LiteralControl text is written out without
			// escaping.
			m_NameText.Text = System.Net.WebUtility.HtmlEncode(Name);

			if(Clear)
			{
				// Reset the selections
				m_Select.SelectedValue = "";
				m_Input.Value = "";
				m_StartDate.Reset();
				m_EndDate.Reset();

				// Show Drop-down, if we have a list
				ArrayList optList = List;
				// A non-empty option list takes precedence: the dropdown is shown even for date
				// fields.
				if(optList.Count > 0)
				{
					m_Select.Visible = true;
					m_Input.Visible = false;
					m_DateSpan.Visible = false;

					m_Select.Items.Clear();

					// If the first item in the list is a single blank space, then
					// remove the space (want to display a blank option in the drop
					// down).

					if (((string)optList[0]).Equals(" "))
						optList[0] = "";

					// If the first item in the list is not empty, then add an empty
					// string as the first item so that we can display a blank option
					// in the drop down.

					else if (((string)optList[0]).Length > 0)
						optList.Insert(0, "");

					foreach(string s in optList)
						m_Select.Items.Add(new ListItem(s));
				}

					// Show Input box for text searches
				else if (IsDate)
				{
					m_DateSpan.Visible = true; 
					m_Select.Visible = false;
					m_Input.Visible = false;
				}
				else
				{
					m_Select.Visible = false;
					m_DateSpan.Visible = false; 
					m_Input.Visible = true;
				}
			}
			// m_strings is null until OnLoad, so labels set during the LoadViewState call to Show
			// are filled in later by OnLoad.
			if(m_strings != null)
			{
				if(m_StartDate != null) 
					m_StartDate.Label = m_strings.GetString("STR_FROM");
				if(m_EndDate != null) 
					m_EndDate.Label = m_strings.GetString("STR_TO") + "   ";
			}
		}

		private bool IsDate { get { return Type == Obnevio.RepositoryAccess.FieldType.Date || Type == Obnevio.RepositoryAccess.FieldType.DateTime; } }

		/// <summary>
		/// Returns the current search setting
		/// </summary>
		internal ArrayList Value
		{
			get
			{
				// If the field has a list, must choose one to get a value
				ArrayList VResult = new ArrayList();
				// List must already be set, and Show must have run so that m_Select exists, before
				// this is read.
				if (List.Count > 0)
				{
					// Independence means that having no value is ok
					if (m_Select.SelectedValue.Length > 0 || Independent)
					{
						VResult.Add(m_Select.SelectedValue);
						return VResult;
					}
				}
				if (IsDate)
				{
					// A date search always returns two entries, start and end, and either may be
					// empty to leave one side of the range open.
					if (m_StartDate.Value.Length > 0 || m_EndDate.Value.Length > 0)
					{
						VResult.Add(m_StartDate.Value);
						VResult.Add(m_EndDate.Value);
					}
				}
				else if (m_Input.Value.Length > 0)
				{
					VResult.Add(m_Input.Value);
				}
				return VResult;
			}
		}
		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState(savedState);
			// Child controls are rebuilt after view state loads so that posted values can be bound
			// to them; passing false keeps the restored selections instead of clearing them.
			Show(false);
		}
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			m_strings = new Internationalizer();
			m_strings.LoadStrings();
			if(m_StartDate != null) 
				m_StartDate.Label = m_strings.GetString("STR_FROM");
			if(m_EndDate != null) 
				m_EndDate.Label = m_strings.GetString("STR_TO") + "   ";
		}
	}
}
