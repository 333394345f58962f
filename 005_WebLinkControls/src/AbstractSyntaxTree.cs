/*
 * Defines query-tree pieces: value sources that supply one or many strings, and And/Or nodes that
 * join their children's query text. A combining node asks each child for its query string, either
 * from a control tree or from a map of submitted values. It skips children that return null or
 * empty text, joins the rest with its operator, and wraps the result in parentheses.
 */
using System.Collections.Generic;
using System.Text;
using System.Web.UI;
using System.Xml.XPath;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
  /// <summary>
  /// Callers load values from either a container or a submitted-value map, then read a single value
  /// or the whole list.
  /// </summary>
  internal abstract class AstValue
  {
    public abstract void LoadValues(Control container);
    public abstract void LoadValues(Dictionary<string, string[]> searchVals);
    public abstract string GetValue();
    public abstract List<string> GetValues();
    public abstract bool HasMultipleValues { get; }
    public abstract bool IsRange { get; }
  }

  #region Combining Nodes (And/Or)

  internal abstract class CombiningNode : BranchNode
  {
    string m_combiningOp;

    protected CombiningNode(string op) { m_combiningOp = op; }

    public override string ToQueryString(Control container, IDictionary<string, string> tokenMap)
    {
      var n = new StringBuilder();
      foreach (QueryAstNode i in Children)
      {
        string r = i.ToQueryString(container, tokenMap);
        if (!string.IsNullOrEmpty(r))
        {
          if (n.Length > 0)
          {
            n.Append(" " + m_combiningOp + " ");
          }

          n.Append(r);
        }
      }

      // Example: children returning "a", null and "b" under And give "(a & b)". If every child is
      // empty, the result is null, so an enclosing combining node drops this branch entirely.
      if (n.Length > 0) { return "(" + n.ToString() + ")"; }
      else { return null; }
    }

    public override string ToQueryString(Dictionary<string, string[]> searchVals, IDictionary<string, string> tokenMap)
    {
      var n = new StringBuilder();
      foreach (QueryAstNode i in Children)
      {
        string r = i.ToQueryString(searchVals, tokenMap);
        if (!string.IsNullOrEmpty(r))
        {
          if (n.Length > 0)
          {
            n.Append(" " + m_combiningOp + " ");
          }

          n.Append(r);
        }
      }

      if (n.Length > 0) { return "(" + n.ToString() + ")"; }
      else { return null; }
    }
  }

  internal class AndNode : CombiningNode
  {
    public AndNode() : base("&") { }
  }

  internal class OrNode : CombiningNode
  {
    public OrNode() : base("|") { }
  }

  #endregion

  internal class ConstantValue : AstValue
  {
    string m_val;

    public ConstantValue(string val)
    {
      m_val = val;
    }

    /// <summary>
    /// Both loads do nothing, because the value is fixed at construction.
    /// </summary>
    public override void LoadValues(Control container) {}
    public override void LoadValues(Dictionary<string, string[]> strVals) {}
    public override string GetValue() { return m_val; }
    /// <summary>
    /// Always returns a one-element list, even when the stored value is null.
    /// </summary>
    public override List<string> GetValues()
    {
      var l = new List<string>();
      l.Add(m_val);

      return l;
    }

    public override bool HasMultipleValues { get { return false; } }

    public override bool IsRange { get { return false; } }
  }
}
