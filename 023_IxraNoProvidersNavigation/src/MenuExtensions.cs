/*
 * Extensions that treat menu node collections as sequences and prune menu trees.
 * AsPreorderEnumerable lists a collection's own nodes, then the flattened nodes under each of them
 * in turn. Union merges these lists, so a node met twice is listed once.
 */
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.XPath;
using DotNetNuke.UI.WebControls;

namespace IxraNo.Providers.Navigation
{
  internal static class MenuExtensions
  {
    public static IEnumerable<MenuNode> ToEnumerable(this MenuNodeCollection collection)
    {
      foreach (MenuNode node in collection)
        yield return node;
    }

    public static IEnumerable<MenuNode> AsPreorderEnumerable(this DORVATORMenu menu)
    {
      return menu.MenuNodes.AsPreOrderEnumerable();
    }

    static IEnumerable<MenuNode> AsPreOrderEnumerable(this MenuNodeCollection collection)
    {
      IEnumerable<MenuNode> enumerable = collection.ToEnumerable();

      foreach (MenuNode node in collection)
        enumerable = enumerable.Union(AsPreOrderEnumerable(node.MenuNodes));

      return enumerable;
    }

    public static bool IsEmpty(this MenuNodeCollection menuNodeCollection)
    {
      return !menuNodeCollection.ToEnumerable().Any();
    }

    /// <summary>
    /// Children are removed one at a time, and the first child is read again on each pass because
    /// each removal changes the collection. The node then detaches itself, so ParentNode must be
    /// set.
    /// </summary>
    public static void RemoveSelfAndDescendants(this MenuNode rootNode)
    {
      while (!rootNode.MenuNodes.IsEmpty())
        rootNode.MenuNodes.ToEnumerable().First().RemoveSelfAndDescendants();

      rootNode.ParentNode.MenuNodes.Remove(rootNode);
    }

    public static void RemoveDescendants(this MenuNode rootNode)
    {
      while (!rootNode.MenuNodes.IsEmpty())
        rootNode.MenuNodes.ToEnumerable().First().RemoveSelfAndDescendants();
    }
  }
}
