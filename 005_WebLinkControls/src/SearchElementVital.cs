/*
 * Builds the vital-records search panel: a non-vital/vital choice, an optional review-date filter
 * and an optional review-period filter. Enabling and disabling of dependent inputs happens in the
 * browser through a script block that OnLoad regenerates on every request from the controls'
 * client IDs. On the first request OnLoad also fills the review-type options and loads calendar
 * cycles from the form's connection; failures there are shown as a browser alert and logged.
 * GetSearchCommand turns the checked state into one "{LFRM:...}" clause, using FormDateQuery for
 * the date part and the selected cycle code for the period part.
 */
using System;
using System.Resources;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using Util;
using WLConfigUtility;

namespace WebLinkControls
{
	/// <summary>
	/// Vital-records criteria element; controls are created in CreateChildControls and captions and
	/// script are set in OnLoad.
	/// </summary>
	internal class SearchElementVital : SearchElement
	{	
		RadioButton NonVitalButton;
		RadioButton VitalButton;
		CheckBox ReviewDateBox;
		LiteralControl FindRecordsLabel;
		HtmlSelect ReviewTypeSelect;
		LiteralControl ReviewedBetweenLabel;
		DateInput ReviewDate1;
		LiteralControl AndLabel;
		DateInput ReviewDate2;
		CheckBox ReviewPeriodBox;
		LiteralControl ReviewPeriodLabel;
		HtmlSelect ReviewPeriodSelect;
		LiteralControl EnableScript;

		internal SearchElementVital( SearchForm MyForm ) : base( MyForm )
		{
		}

		#region Attach controls to the Placeholder and add eventhandlers
		protected override void CreateChildControls()
		{
			base.CreateChildControls();

			// Fixed IDs keep the ClientID values stable across requests; the generated script and
			// the posted form values both depend on them.
			NonVitalButton = new RadioButton();
			NonVitalButton.GroupName = "VitalRadio";
			NonVitalButton.ID = "NonVitalButton";

			VitalButton = new RadioButton();
			VitalButton.GroupName = "VitalRadio";
			VitalButton.ID = "VitalButton";

			ReviewDateBox = new CheckBox();
			ReviewDateBox.ID = "ReviewDateBox";

			FindRecordsLabel = new LiteralControl();

			ReviewTypeSelect = new HtmlSelect();
			ReviewTypeSelect.ID = "ReviewTypeSelect";

			ReviewedBetweenLabel = new LiteralControl();

			ReviewDate1 = new DateInput();
			ReviewDate1.ID = "ReviewDate1";

			AndLabel = new LiteralControl();

			ReviewDate2 = new DateInput( ReviewDate1 );
			ReviewDate2.ID = "ReviewDate2";

			ReviewPeriodBox = new CheckBox();
			ReviewPeriodBox.ID = "ReviewPeriodBox";

			ReviewPeriodLabel = new LiteralControl();

			ReviewPeriodSelect = new HtmlSelect();
			ReviewPeriodSelect.ID = "ReviewPeriodSelect";

			// A "<br>" after each control stacks the controls vertically.
			CriteriaDiv.Controls.Add(NonVitalButton);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(VitalButton);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReviewDateBox);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(FindRecordsLabel);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReviewTypeSelect);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReviewedBetweenLabel);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReviewDate1);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(AndLabel);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReviewDate2);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReviewPeriodBox);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReviewPeriodLabel);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));
			CriteriaDiv.Controls.Add(ReviewPeriodSelect);
			CriteriaDiv.Controls.Add(new LiteralControl("<br>"));

			// EnableScript is added last, so its trailing VitalRadioHandler() call runs after
			// every element it looks up by ID is already in the page.
			EnableScript = new LiteralControl();
			CriteriaDiv.Controls.Add(EnableScript);

			// These call functions defined in EnableScript. The disabled check keeps the checkbox
			// handlers from re-enabling inputs while the vital option is off.
			NonVitalButton.Attributes["onclick"] = "VitalRadioHandler();";
			VitalButton.Attributes["onclick"] = "VitalRadioHandler();";
			ReviewDateBox.Attributes["onclick"] = "if(!this.disabled){ReviewDateHandler();}";
			ReviewPeriodBox.Attributes["onclick"] = "if(!this.disabled){ReviewPeriodHandler();}";
		}

		#endregion

		#region Events

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad (e);
			this.EnsureChildControls();

			NonVitalButton.Text = m_strings.GetString("STR_FIND_NON_VITAL");
			VitalButton.Text = m_strings.GetString("STR_FIND_VITAL");
			ReviewDateBox.Text = m_strings.GetString("STR_SEARCH_BY_REVIEW_DATE");
			FindRecordsLabel.Text = m_strings.GetString("STR_FIND_RECORDS_THAT");
			ReviewedBetweenLabel.Text = m_strings.GetString("STR_REVIEWED_BETWEEN");
			AndLabel.Text = m_strings.GetString("STR_AND");
			ReviewPeriodBox.Text = m_strings.GetString("STR_SEARCH_BY_REVIEW_PERIOD");
			ReviewPeriodLabel.Text = m_strings.GetString("STR_PERIOD");
			// VitalRadioHandler disables every review input unless the vital radio is checked.
			// When it is checked, it reruns both checkbox handlers so each filter's inputs follow
			// their own checkbox. For example, after a postback with vital on and the period box
			// off, the period select stays disabled.
			EnableScript.Text = 
				"<script language=javascript>\n" +
				"function VitalRadioHandler()\n" +
				"{\n" +
					"\tvar vital = document.getElementById(\"" + VitalButton.ClientID + "\").checked;\n" +
					"\tdocument.getElementById(\"" + ReviewDateBox.ClientID  + "\").disabled = !vital;\n" +
					"\tdocument.getElementById(\"" + ReviewTypeSelect.ClientID  + "\").disabled = !vital;\n" +
					"\tdocument.getElementById(\"" + ReviewDate1.DateBox.ClientID  + "\").disabled = !vital;\n" +
					"\tdocument.getElementById(\"" + ReviewDate1.CalendarLink.ClientID  + "\").disabled = !vital;\n" +
					"\tdocument.getElementById(\"" + ReviewDate2.DateBox.ClientID  + "\").disabled = !vital;\n" +
					"\tdocument.getElementById(\"" + ReviewDate2.CalendarLink.ClientID  + "\").disabled = !vital;\n" +
					"\tdocument.getElementById(\"" + ReviewPeriodBox.ClientID  + "\").disabled = !vital;\n" +
					"\tdocument.getElementById(\"" + ReviewPeriodSelect.ClientID  + "\").disabled = !vital;\n" +
					"\tif(vital)\n" +
					"\t{\n" +
						"\t\tReviewDateHandler();\n" +
						"\t\tReviewPeriodHandler();\n" +
					"\t}\n" +
				"}\n" +
				"\n" +
				"function ReviewDateHandler()\n" +
				"{\n" +
					"\tvar revDate = document.getElementById(\"" + ReviewDateBox.ClientID  + "\").checked;\n" +
					"\tdocument.getElementById(\"" + ReviewTypeSelect.ClientID  + "\").disabled = !revDate;\n" +
					"\tdocument.getElementById(\"" + ReviewDate1.DateBox.ClientID  + "\").disabled = !revDate;\n" +
					"\tdocument.getElementById(\"" + ReviewDate1.CalendarLink.ClientID  + "\").disabled = !revDate;\n" +
					"\tdocument.getElementById(\"" + ReviewDate2.DateBox.ClientID  + "\").disabled = !revDate;\n" +
					"\tdocument.getElementById(\"" + ReviewDate2.CalendarLink.ClientID  + "\").disabled = !revDate;\n" +
				"}\n" +
				"\n" +
				"function ReviewPeriodHandler()\n" +
				"{\n" +
					"\tvar revPeriod = document.getElementById(\"" + ReviewPeriodBox.ClientID  + "\").checked;\n" +
					"\tdocument.getElementById(\"" + ReviewPeriodSelect.ClientID  + "\").disabled = !revPeriod;\n" +
				"}\n" +
				"\n" +
				"VitalRadioHandler()\n" +
				"</s" + "cript>";

			// Options are added only on the first request; on postbacks the lists are kept through
			// the controls' view state.
			if(!Page.IsPostBack)
			{
				// These option values are what ReviewTypeSelect.Value passes to FormDateQuery.
				ReviewTypeSelect.Items.Add(new System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_HAVE_BEEN"), "LASTREVIEWDATE"));
				ReviewTypeSelect.Items.Add(new System.Web.UI.WebControls.ListItem(m_strings.GetString("STR_NEED_TO_BE"), "NEXTREVIEWDATE"));

				// Without a connection the period list stays empty.
				if (m_SearchForm.Connection != null)
				{
					try
					{
						// The using block disposes the reader even if enumeration throws. Each
						// cycle shows its Description, and its Code becomes the value written into
						// the review-cycle clause.
						using(Obnevio.RepositoryAccess.Records.CalendarCycleInfoReader ci = Obnevio.RepositoryAccess.Records.CalendarCycle.EnumAll(m_SearchForm.Connection.Session))
						{
							foreach(Obnevio.RepositoryAccess.Records.ICalendarCycleInfo c in ci)
							{
								Obnevio.RepositoryAccess.Records.CalendarCycleInfo ccinfo = (Obnevio.RepositoryAccess.Records.CalendarCycleInfo)c;
								ReviewPeriodSelect.Items.Add(new System.Web.UI.WebControls.ListItem(ccinfo.Description, ccinfo.Code));
							}
						}
					}
					catch( Obnevio.RepositoryAccess.ObnevioRepositoryException llx )
					{
						if( WebLinkCommon.LFError.IsDisconnected( llx ) )
						{
							m_SearchForm.OnDisconnected( new EventArgs() );
						}

						this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + llx.Message.JSEscape() + "\");</script>"));
						Logger.WriteLogEntry(llx, WLLogLevel.ERROR);
					}
					catch(System.Exception lx)
					{
						this.Controls.Add(new LiteralControl("<script language=javascript>alert(\"" + lx.Message.JSEscape() + "\");</script>"));
						Logger.WriteLogEntry(lx, WLLogLevel.ERROR);
					}
				}
			}
		}
		#endregion

		#region Properties

		internal override string HelpStringKey
	    {
	        get
	        {
	            return "STR_VITAL_SEARCH_HELP";
	        }
	    }

        internal override string TitleStringKey
        {
            get
            {
                return "STR_VITAL_RECORDS";
            }
        }

        internal override string HelpButtonDescriptionKey
        {
            get
            {
                return "STR_VITAL_RECORDS_SEARCH_HELP_BUTTON_DESCRIPTION";
            }
        }

        internal override string CloseButtonDescriptionKey
        {
            get
            {
                return "STR_VITAL_RECORDS_SEARCH_CLOSE_BUTTON_DESCRIPTION";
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
		        return SearchType.VitalSearch;
		    }
		}
		#endregion

		#region overrides

		/// <summary>
		/// Non-vital gives "{LFRM:VitalRecord=N}", and vital with neither filter checked gives
		/// "{LFRM:VitalRecord=Y}". Otherwise each checked filter appends its condition plus a
		/// comma. For example, the period filter alone with code ABC gives
		/// {LFRM:VitalRecordReviewCycle="ABC"}.
		/// </summary>
		internal override string GetSearchCommand()
		{
			string SearchCommand = "{LFRM:";
			string AndString = ",";
			if(NonVitalButton.Checked)
			{
				SearchCommand += "VitalRecord=N}";
			}
			else if(!ReviewDateBox.Checked && !ReviewPeriodBox.Checked)
			{
				SearchCommand += "VitalRecord=Y}";
			}
			else
			{
				if(ReviewDateBox.Checked)
				{
					// An empty result from FormDateQuery adds nothing, so the date filter then
					// contributes no condition.
					string DateString = FormDateQuery(ReviewTypeSelect.Value, ReviewDate1.Value, ReviewDate2.Value);
					if(DateString.Length > 0)
						SearchCommand += DateString + AndString;
				}
				if(ReviewPeriodBox.Checked)
				{
					// Embedded quotes are doubled, so a code of a"b is written as "a""b".
					SearchCommand += "VitalRecordReviewCycle=\"" + ReviewPeriodSelect.Value.Replace("\"","\"\"") + "\"" + AndString;
				}
				// Drops the trailing comma. If the date filter is the only one checked and it
				// produced nothing, this falls back to "{LFRM:VitalRecord=Y}".
				if(SearchCommand.EndsWith(AndString))
					SearchCommand = SearchCommand.Substring(0,SearchCommand.Length - AndString.Length) + "}";
				else
					SearchCommand += "VitalRecord=Y}";
			}
			return SearchCommand;
		}

		/// <summary>
		/// Resets to non-vital with both filters unchecked. The disabled state of the inputs is
		/// applied later by the page script, not here.
		/// </summary>
		internal override void Reset()
		{
			EnsureChildControls();
			NonVitalButton.Checked = true;
			VitalButton.Checked = false;
			ReviewDateBox.Checked = false;
			ReviewDate1.Reset();
			ReviewDate2.Reset();
			ReviewPeriodBox.Checked = false;
			ReviewPeriodSelect.SelectedIndex = 0;
		}


		#endregion
	}
}
