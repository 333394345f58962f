using System.Collections.Generic;
using System.Runtime.Serialization.Json;
using System.Web.UI;
using Obnevio.RepositoryAccess;

namespace WebLinkControls
{
  /// <summary>
  /// Base class for any node in a search request abstract syntax tree
  /// </summary>
  internal abstract class QueryAstNode
  {
    /// <summary>
    /// Renders this node against the posted controls found under the container; tokenMap is passed
    /// through to every child.
    /// </summary>
    public abstract string ToQueryString(Control container, IDictionary<string, string> tokenMap);
    /// <summary>
    /// Renders this node from already collected search values keyed by field, instead of reading
    /// controls.
    /// </summary>
    public abstract string ToQueryString(Dictionary<string, string[]> searchVals, IDictionary<string, string> tokenMap);
  }
  /// <summary>
  /// Base class for any node in a search request abstract syntax tree with children to be rendered in a query string
  /// </summary>
  internal abstract class BranchNode : QueryAstNode
  {
    public void AppendChild(QueryAstNode node)
    {
      Children.Add(node);
    }
    protected List<QueryAstNode> Children = new List<QueryAstNode>();
  }
  /// <summary>
  /// The root of a search request abstract syntax tree to be rendered as search string
  /// </summary>
  internal class RootNode : BranchNode
  {
    /// <summary>
    /// Only the first child is rendered; any further children are ignored, and an empty root throws
    /// ArgumentOutOfRangeException.
    /// </summary>
    public override string ToQueryString(Control container, IDictionary<string, string> tokenMap)
    {
      return Children[0].ToQueryString(container, tokenMap);
    }
    public override string ToQueryString(Dictionary<string, string[]> searchVals, IDictionary<string, string> tokenMap)
    {
      return Children[0].ToQueryString(searchVals, tokenMap);
    }
  }
}
