// Stand-in for Microsoft's IE WebControls (Microsoft.Web.UI.WebControls: TreeView, TreeNode,
// TreeNodeCollection), which are not served anywhere. Only the members the site calls: a server control
// that keeps its nodes in view state and renders them as a tree of links. A click on a node selects it
// (SelectedNodeIndex, "0.1.2" as the original numbers nodes) and then follows its NavigateUrl.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace Microsoft.Web.UI.WebControls
{
    public class TreeNodeStyle
    {
        public string CssText { get; set; }
    }

    [Serializable]
    public class TreeNode
    {
        readonly TreeNodeCollection nodes;
        [NonSerialized] TreeNodeStyle defaultStyle;

        public TreeNode() { nodes = new TreeNodeCollection(this); }

        public string ID { get; set; }
        public string Text { get; set; }
        public string NavigateUrl { get; set; }
        public string Target { get; set; }
        public string NodeData { get; set; }
        public string CssText { get; set; }
        public TreeNodeCollection Nodes { get { return nodes; } }
        public TreeNodeStyle DefaultStyle
        {
            get
            {
                if (defaultStyle == null) defaultStyle = new TreeNodeStyle { CssText = CssText };
                return defaultStyle;
            }
        }

        internal void Keep() { if (defaultStyle != null) CssText = defaultStyle.CssText; foreach (TreeNode n in nodes) n.Keep(); }
    }

    [Serializable]
    public class TreeNodeCollection : IEnumerable
    {
        readonly List<TreeNode> items = new List<TreeNode>();
        readonly TreeNode parent;

        public TreeNodeCollection() { }
        public TreeNodeCollection(TreeNode parent) { this.parent = parent; }

        public TreeNode Parent { get { return parent; } }
        public int Count { get { return items.Count; } }
        public TreeNode this[int index] { get { return items[index]; } }
        public void Add(TreeNode node) { items.Add(node); }
        public void Clear() { items.Clear(); }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class TreeView : WebControl, IPostBackDataHandler
    {
        TreeNodeCollection nodes = new TreeNodeCollection();

        public TreeNodeCollection Nodes { get { return nodes; } }

        public string SelectedNodeIndex
        {
            get { return (string)ViewState["SelectedNodeIndex"] ?? "0"; }
            set { ViewState["SelectedNodeIndex"] = value; }
        }

        public TreeNode GetNodeFromIndex(string index)
        {
            TreeNode node = null;
            TreeNodeCollection level = nodes;
            foreach (string part in index.Split('.'))
            {
                node = level[int.Parse(part)];
                level = node.Nodes;
            }
            return node;
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);
            Page.RegisterRequiresPostBack(this);
        }

        protected override void LoadViewState(object savedState)
        {
            var pair = (Pair)savedState;
            base.LoadViewState(pair.First);
            if (pair.Second != null) nodes = (TreeNodeCollection)pair.Second;
        }

        protected override object SaveViewState()
        {
            foreach (TreeNode n in nodes) n.Keep();
            return new Pair(base.SaveViewState(), nodes);
        }

        public bool LoadPostData(string postDataKey, System.Collections.Specialized.NameValueCollection postCollection)
        {
            string selected = postCollection[postDataKey];
            if (!string.IsNullOrEmpty(selected)) SelectedNodeIndex = selected;
            // LoadPostData always returns false and RaisePostDataChangedEvent is empty, so picking
            // a new node raises no event. The IE WebControls TreeView raises SelectedIndexChange
            // when the selected node changes.
            return false;
        }

        public void RaisePostDataChangedEvent() { }

        protected override void Render(HtmlTextWriter writer)
        {
            string field = ClientID + "_selected";
            writer.Write("<input type=\"hidden\" id=\"" + field + "\" name=\"" + UniqueID + "\" value=\"" + HttpUtility.HtmlAttributeEncode(SelectedNodeIndex) + "\" />");
            writer.Write("<div id=\"" + ClientID + "\">");
            RenderNodes(writer, nodes, "", field);
            writer.Write("</div>");
        }

        void RenderNodes(HtmlTextWriter writer, TreeNodeCollection level, string prefix, string field)
        {
            if (level.Count == 0) return;
            writer.Write("<ul>");
            for (int i = 0; i < level.Count; i++)
            {
                TreeNode n = level[i];
                string index = prefix + i;
                writer.Write("<li><a href=\"" + HttpUtility.HtmlAttributeEncode(string.IsNullOrEmpty(n.NavigateUrl) ? "javascript:void(0)" : n.NavigateUrl) + "\"");
                if (!string.IsNullOrEmpty(n.Target)) writer.Write(" target=\"" + HttpUtility.HtmlAttributeEncode(n.Target) + "\"");
                string style = n.DefaultStyle.CssText;
                if (!string.IsNullOrEmpty(style)) writer.Write(" style=\"" + HttpUtility.HtmlAttributeEncode(style) + "\"");
                writer.Write(" data-id=\"" + HttpUtility.HtmlAttributeEncode(n.ID) + "\" data-index=\"" + index + "\" onclick=\"document.getElementById('" + field + "').value='" + index + "'\">");
                writer.Write(HttpUtility.HtmlEncode(n.Text));
                writer.Write("</a>");
                RenderNodes(writer, n.Nodes, index + ".", field);
                writer.Write("</li>");
            }
            writer.Write("</ul>");
        }
    }
}
