using System;
using System.Collections;
using System.Windows.Forms;
using xmldanet;
using xmldanet.xmlda;

namespace OpcDXClient
{
	/// <summary>
	/// Shows the server's address space as a tree of branches (Browse with the branch filter) and,
	/// for the selected branch, its items in a list (Browse with the item filter). Each list row
	/// and each branch node carries its BrowseElement in Tag.
	/// </summary>
	public class ShowBrowseTreeList : IDisposable
	{
		private XmlServer srv;
		private TreeView tv;
		private ListView lv;
		// child of a branch whose children are browsed when it is expanded
		private const string NotBrowsed = "...";

		/// <summary>True: a branch's children are browsed when it is expanded. False: the whole
		/// tree is browsed at once.</summary>
		public bool BrowseModeOneLevel = true;

		public ShowBrowseTreeList(XmlServer server, TreeView tree, ListView list)
		{
			srv = server;
			tv = tree;
			lv = list;
			tv.BeforeExpand += new TreeViewCancelEventHandler(tv_BeforeExpand);
			tv.AfterSelect += new TreeViewEventHandler(tv_AfterSelect);
		}

		/// <summary>Browses the server from its root; the root node is named by url. Returns the
		/// errors of the server, or null.</summary>
		public OPCError[] Show(string url)
		{
			TreeNode root = new TreeNode(url, 0, 0);
			OPCError[] err = AddBranches(root, BrowseModeOneLevel ? 1 : int.MaxValue);
			tv.Nodes.Add(root);
			root.Expand();
			tv.SelectedNode = root;
			return err;
		}

		/// <summary>The elements directly below a node (the root node has no BrowseElement).</summary>
		internal BrowseElement[] Browse(TreeNode node, browseFilter filter, out OPCError[] err)
		{
			BrowseElement be = node.Tag as BrowseElement;
			string path = be == null ? null : be.ItemPath;
			string name = be == null ? null : be.ItemName;
			string cp = null;
			bool more;
			ArrayList all = new ArrayList();
			do
			{
				BrowseElement[] els;
				srv.Browse(null, Form1.Options.config.LocaleID, "", path, name, ref cp, 0, filter, "", "",
					false, false, true, out els, out err, out more);
				if (els != null) all.AddRange(els);
				if (err != null && err.Length == 0) err = null;
			} while (err == null && more && cp != null);
			return (BrowseElement[])all.ToArray(typeof(BrowseElement));
		}

		private OPCError[] AddBranches(TreeNode node, int depth)
		{
			OPCError[] err;
			foreach (BrowseElement be in Browse(node, browseFilter.branch, out err))
			{
				TreeNode child = new TreeNode(be.Name, 0, 0);
				child.Tag = be;
				node.Nodes.Add(child);
				if (be.HasChildren)
				{
					if (depth > 1)
					{
						OPCError[] e = AddBranches(child, depth - 1);
						if (err == null) err = e;
					}
					else child.Nodes.Add(NotBrowsed);
				}
			}
			return err;
		}

		private void tv_BeforeExpand(object sender, TreeViewCancelEventArgs e)
		{
			TreeNode n = e.Node;
			if (n.Nodes.Count == 1 && n.Nodes[0].Tag == null && n.Nodes[0].Text == NotBrowsed)
			{
				n.Nodes.Clear();
				OPCError[] err = AddBranches(n, 1);
				if (err != null) MessageBox.Show(err[0].Text, "Error at browsing the item tree");
			}
		}

		private void tv_AfterSelect(object sender, TreeViewEventArgs e)
		{
			lv.Items.Clear();
			OPCError[] err;
			foreach (BrowseElement be in Browse(e.Node, browseFilter.item, out err))
			{
				ListViewItem row = lv.Items.Add(be.Name, 1);
				row.SubItems.Add(be.ItemName);
				row.Tag = be;
			}
		}

		public void Dispose()
		{
			tv.BeforeExpand -= new TreeViewCancelEventHandler(tv_BeforeExpand);
			tv.AfterSelect -= new TreeViewEventHandler(tv_AfterSelect);
		}
	}

	public partial class Form1
	{
		/// <summary>The items of a branch of the browse tree.</summary>
		private BrowseElement[] getBranchItems(TreeNode tn)
		{
			OPCError[] err;
			if (btl == null || tn == null) return new BrowseElement[0];
			return btl.Browse(tn, browseFilter.item, out err);
		}
	}
}
