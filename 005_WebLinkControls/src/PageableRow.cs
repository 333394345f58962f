/*
 * Abstract base for one row of a PageableList. The list creates it through InitializeChild, which
 * sets ParentList, Connection and a Selected handler, and assigns Index, the row's absolute
 * position in the listing, kept in view state. The row writes no wrapper tag of its own. In OnLoad
 * it loads its strings and, while visible, calls ShowRow unless a subclass turns ShowRowInOnLoad
 * off.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

using WebLinkCommon;

namespace WebLinkControls
{
	public abstract class PageableRow : System.Web.UI.WebControls.WebControl, INamingContainer
	{
		#region Parent
		internal WLConnection Connection;

		internal PageableList ParentList;
		#endregion
		protected Internationalizer m_strings;
		internal HtmlTableRow DisplayRow;

		internal PageableRow()
		{
			m_strings = new Internationalizer();
		}

		protected virtual bool ShowRowInOnLoad
		{
			get { return true; }
		}

		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			m_strings.LoadStrings();
			if ((ShowRowInOnLoad) && (this.Visible))
				this.ShowRow();
		}

		internal abstract bool ShowRow();

		#region Selection

		internal event EventHandler Selected;
		protected virtual void OnSelected(EventArgs e)
		{
			if (this.Selected != null)
				this.Selected(this, e);
		}

		#endregion

		#region RenderTags
		public override void RenderBeginTag(HtmlTextWriter writer) {}

		public override void RenderEndTag(HtmlTextWriter writer) {}
		#endregion

		#region State Management
		protected override void LoadViewState(object savedState)
		{
			base.LoadViewState (savedState);
		}
		#endregion

		internal virtual void EnsureConnection()
		{
			// Falls back to the parent list's connection only when none was set directly.
			if ((this.Connection == null) && (this.ParentList != null))
			{
				this.Connection = this.ParentList.Connection;
			}
		}
		
		public void Select()
		{
			this.OnSelected(new EventArgs());
		}

		#region Properties
		public int Index
		{
			get { return ((int)this.ViewState["Index"]); }
			set { this.ViewState["Index"] = value; }
		}
		#endregion
	}
}
