/*
 * Builds a Windows Forms tree of an XML DA server's address space. The constructor points a server
 * proxy from the main form at the given URL. BrowseTreeXml pages through Browse results using a
 * continuation point, then splits them into branches and items. It recurses into every branch that
 * reports children, so one call returns the whole subtree below the start branch.
 */
using System;
using System.Windows.Forms;
using System.Collections;
using xmldanet.xmlda;

namespace OpcDXClient
{
	/// <summary>
	/// Class to Browse an XML DA Server
	/// </summary>
	public class XmlServerAccess
	{
	  private String serviceURL;
	  private xmldanet.xmlda.OpcXmlDA srv;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="url">serviceURL</param>
		public XmlServerAccess(String url)
		{
		  serviceURL = url;
	      srv = Form1.MainForm.CreateServerInstance();
	      srv.Url = url;
		}

		/// <summary>
		/// Retrieve branches and items of the XML DA Server
		/// </summary>
		public TreeNode[] BrowseTreeXml (String startBranch, out OPCError[] err)
		{
		  String ct = null;
		  BrowseElement[] bel;
		  bool MoreElements;

		  // An empty start branch is sent to the server as null rather than as an empty string.
		  if (startBranch == "") startBranch = null;

		  ArrayList all = new ArrayList();
		  do
		  {
		  // ct carries the continuation point from one call to the next. The loop keeps requesting
		  // while the server reports more elements and returns a non-empty point.
		  srv.Browse(
		       null,
		       "en-us",
		       "BrowseAll",
		       null,
		       startBranch,
		       ref ct,
		       1000,
		       browseFilter.all,
		       "*",
		       "",
		       false,
		       false,
		       true,
		       out bel,
		       out err,
		       out MoreElements);

		  // An error on any page discards everything gathered so far and returns null, with err
		  // handed back to the caller.
		  if (err != null && err.Length > 0) return null;
		  if (bel != null) all.AddRange(bel);
		  } while (MoreElements && ct != null && ct != "");

		  ArrayList br = new ArrayList();
		  ArrayList it = new ArrayList();

		  foreach (BrowseElement e in all)
		    if (e.IsItem) it.Add(e); else br.Add(e);

		  // Branches fill the first br.Count slots and items follow them; e.g. 2 branches and 3
		  // items put the branches at 0–1 and the items at 2–4.
		  TreeNode[] tn = new TreeNode[br.Count+it.Count];

		  for (int x=0;x<it.Count;x++) 
		  {
		    int z = br.Count+x;
		    BrowseElement be = (BrowseElement) it[x];
		    String name = be.Name;
		    if (name == null) name = be.ItemName;
		    tn[z] = new TreeNode(name);
		    // An item's Tag joins ItemPath and ItemName into one identifier string.
		    tn[z].Tag = be.ItemPath+be.ItemName;
		  }

		  for (int x=0;x<br.Count;x++) 
		  {
		    BrowseElement be = (BrowseElement) br[x];
		    String name = be.Name;
		    if (name == null) name = be.ItemPath;
		    tn[x] = new TreeNode(name, new TreeNode[0]);
		    tn[x].Tag = be.ItemPath;

		    if (be.HasChildren) 
		    {
		      // err is reused for the recursive call, so a failure at any depth returns null up
		      // every level and the partial tree is dropped.
		      TreeNode[] t = BrowseTreeXml (be.ItemName, out err);
		      if (err != null && err.Length > 0) return null;
		      tn[x].Nodes.AddRange(t);
		    }
		  }

		  return tn;
		}
	}
}
