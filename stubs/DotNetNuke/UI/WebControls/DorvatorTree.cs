// Stand-in for the platform's tree control: nested lists of nodes, with check boxes when CheckBoxes is on; the nodes and settings live in view state.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace DotNetNuke.UI.WebControls
{
    public partial class DorvatorTree : WebControl, IPostBackDataHandler
    {
        private readonly TreeNodeCollection treeNodes = new TreeNodeCollection(null);
        private readonly ArrayList imageList = new ArrayList();

        public TreeNodeCollection TreeNodes
        {
            get { return treeNodes; }
        }

        public ArrayList ImageList
        {
            get { return imageList; }
        }

        public string SystemImagesPath
        {
            get { return (string)ViewState["SystemImagesPath"]; }
            set { ViewState["SystemImagesPath"] = value; }
        }

        public int IndentWidth
        {
            get { return (int)(ViewState["IndentWidth"] ?? 0); }
            set { ViewState["IndentWidth"] = value; }
        }

        public string CollapsedNodeImage
        {
            get { return (string)ViewState["CollapsedNodeImage"]; }
            set { ViewState["CollapsedNodeImage"] = value; }
        }

        public string ExpandedNodeImage
        {
            get { return (string)ViewState["ExpandedNodeImage"]; }
            set { ViewState["ExpandedNodeImage"] = value; }
        }

        public bool CheckBoxes
        {
            get { return (bool)(ViewState["CheckBoxes"] ?? false); }
            set { ViewState["CheckBoxes"] = value; }
        }

        /// <summary>The ticked nodes, depth first.</summary>
        public List<TreeNode> SelectedTreeNodes
        {
            get { return AllNodes(treeNodes).FindAll(node => node.Selected); }
        }

        public TreeNode FindNodeByKey(string key)
        {
            return AllNodes(treeNodes).Find(node => node.Key == key);
        }

        private static List<TreeNode> AllNodes(TreeNodeCollection nodes)
        {
            var all = new List<TreeNode>();
            foreach (TreeNode node in nodes)
            {
                all.Add(node);
                all.AddRange(AllNodes(node.TreeNodes));
            }
            return all;
        }

        protected override object SaveViewState()
        {
            return new Pair(base.SaveViewState(), SaveNodes(treeNodes));
        }

        protected override void LoadViewState(object savedState)
        {
            var state = (Pair)savedState;
            base.LoadViewState(state.First);
            treeNodes.Clear();
            LoadNodes(treeNodes, (ArrayList)state.Second);
        }

        private static ArrayList SaveNodes(TreeNodeCollection nodes)
        {
            var saved = new ArrayList();
            foreach (TreeNode node in nodes)
            {
                saved.Add(new object[] { node.Text, node.Key, node.ToolTip, node.Selected, node.Expanded, SaveNodes(node.TreeNodes) });
            }
            return saved;
        }

        private static void LoadNodes(TreeNodeCollection nodes, ArrayList saved)
        {
            foreach (object[] item in saved)
            {
                var node = new TreeNode((string)item[0]) { Key = (string)item[1], ToolTip = (string)item[2], Selected = (bool)item[3], Expanded = (bool)item[4] };
                nodes.Add(node);
                LoadNodes(node.TreeNodes, (ArrayList)item[5]);
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (CheckBoxes && Page != null) Page.RegisterRequiresPostBack(this);
        }

        public bool LoadPostData(string postDataKey, NameValueCollection postCollection)
        {
            if (CheckBoxes)
            {
                foreach (var node in AllNodes(treeNodes))
                {
                    node.Selected = postCollection[UniqueID + "$" + node.Key] != null;
                }
            }
            return false;
        }

        public void RaisePostDataChangedEvent()
        {
        }

        protected override HtmlTextWriterTag TagKey
        {
            get { return HtmlTextWriterTag.Div; }
        }

        protected override void RenderContents(HtmlTextWriter writer)
        {
            RenderNodes(writer, treeNodes, true);
        }

        private void RenderNodes(HtmlTextWriter writer, TreeNodeCollection nodes, bool visible)
        {
            writer.Write("<ul style=\"list-style:none;padding-left:" + IndentWidth + "px;" + (visible ? "" : "display:none") + "\">");
            foreach (TreeNode node in nodes)
            {
                writer.Write("<li>");
                if (node.TreeNodes.Count > 0)
                {
                    writer.Write("<img src=\"" + HttpUtility.HtmlAttributeEncode(node.Expanded ? ExpandedNodeImage : CollapsedNodeImage) +
                        "\" alt=\"\" onclick=\"var l=this.parentNode.lastChild;l.style.display=l.style.display=='none'?'':'none';\" /> ");
                }
                if (CheckBoxes)
                {
                    writer.Write("<input type=\"checkbox\" name=\"" + UniqueID + "$" + HttpUtility.HtmlAttributeEncode(node.Key) + "\"" + (node.Selected ? " checked=\"checked\"" : "") + " /> ");
                }
                writer.Write("<span title=\"" + HttpUtility.HtmlAttributeEncode(node.ToolTip) + "\">" + HttpUtility.HtmlEncode(node.Text) + "</span>");
                if (node.TreeNodes.Count > 0) RenderNodes(writer, node.TreeNodes, node.Expanded);
                writer.Write("</li>");
            }
            writer.Write("</ul>");
        }
    }
}
