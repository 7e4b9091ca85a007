/*
 * Windows Forms handlers that call an XML-DA server and show its replies: server status, item
 * reads and writes, and namespace browsing, each creating a fresh server instance through
 * CreateServerInstance, timing the call and printing the reply times, server state and any
 * OPCError entries. Read and write requests are built from the rows of lvRWData and lvWData
 * (column 0 item path, column 1 item name), and the replies are written back into those rows by
 * position. Browse output goes into tbBrowse as lines prefixed "+ " for branches and two spaces
 * for items. tbBrowse_Click and menuAddSubsAppendSel_Click parse that prefix to pick browse paths
 * or subscription items. Context-menu handlers add, clear or blank list rows and columns.
 */
using System;
using System.Drawing;
using System.Collections;
using System.Windows.Forms;
using System.Resources;
using xmldanet;
using xmldanet.xmlda;
using System.Xml;

namespace OpcDXClient
{
    public partial class Form1 : System.Windows.Forms.Form
    {

        /// <summary>
        /// Windows Forms needs a single-threaded apartment on the UI thread for COM-based features
        /// such as the clipboard and drag and drop.
        /// </summary>
        [STAThread]
	static void Main()
	{
	    // Blocks in the message loop until the main form closes.
	    Application.Run(new Form1());
	}

	/// <summary>
	/// Clicked GetStatus button
	/// </summary>
        private void ButtonGetSrvStatus_Click(object sender, EventArgs e)
        {
            string s;
            // The instance is kept in the shared srv field, replacing whatever an earlier handler
            // stored there.
            srv = CreateServerInstance();
            ReplyBase sts = new ReplyBase();
            ServerStatus srvSts = new ServerStatus();
            String localeIDs;
            String interfaceVers;
            String StartTimeString;
            String StateString;
            String RcvTimeString;
            String replyTimeString;
            try
            {
                statusBarAccess.Text = "Waiting for Service Reply";
                tbCmdSrvStatus.Text = "";
                // Forces a repaint so the "waiting" text shows before the blocking GetStatus call.
                this.Update();
                // Sends the configured locale and client handle. The ServerStatus body arrives
                // through the out parameter, and the reply header (state, receive/reply times,
                // revised locale) is the return value.
                sts = srv.GetStatus(Options.config.LocaleID, Options.config.ClientHandle, out srvSts);
                statusBarAccess.Text = "";

                // Joins the supported locale IDs with ",  ". The separator is added only before
                // the second and later entries, so ["en","de"] becomes "en,  de" and an empty list
                // leaves an empty string.
                localeIDs = "";
                foreach (string locID in srvSts.SupportedLocaleIDs)
                {
                    if (localeIDs != "")
                    {
                        localeIDs += ",  ";
                    }
                    localeIDs += locID;
                }
                // Joins the supported interface versions the same way as the locale IDs, using
                // each enum value's ToString name.
                interfaceVers = "";
                foreach (interfaceVersion intVer in srvSts.SupportedInterfaceVersions)
                {
                    if (interfaceVers != "")
                    {
                        interfaceVers += ",  ";
                    }
                    interfaceVers += intVer.ToString();
                }

                StartTimeString = "Server started at :\t" + MsTimeString(srvSts.StartTime) + "\r\n";
                StateString = "Server State :\t" + sts.ServerState.ToString() + "\r\n";
                RcvTimeString = "Receive Time :\t" + MsTimeString(sts.RcvTime) + "\r\n";
                replyTimeString = "Reply Time :\t" + MsTimeString(sts.ReplyTime) + "\r\n";

                // Builds one tab-aligned text block from the vendor and product fields of
                // ServerStatus and the timing and locale fields of the reply header.
                tbCmdSrvStatus.Text = "Vendor :           \t" + srvSts.VendorInfo + "\r\nProduct Version :\t" + srvSts.ProductVersion +
                                            "\r\nStatus Info :\t" + srvSts.StatusInfo + "\r\nInterface Version :\t" + interfaceVers + "\r\nLocale Ids     :\t" + localeIDs + "\r\n" +
                                           StartTimeString + "\r\n" + StateString + RcvTimeString + replyTimeString +
                                           "Revised Locale Id:\t" + sts.RevisedLocaleID;
            }
            catch (Exception ex)
            {
                // Shows the exception message, plus the inner exception's message when there is
                // one, in place of the status text.
                s = ex.Message;
                if (ex.InnerException != null)
                {
                    s += "\r\nInner Exception:\r\n" + ex.InnerException.Message;
                }
                tbCmdSrvStatus.Text = s;
                statusBarAccess.Text = "";
                // Disposes the instance created at the top of this handler.
                srv.Dispose();
            }
            
        }


       /// <summary>
       /// Click on Button read.
       /// </summary>
       /// <param name="sender">The sender object.</param>
        /// <param name="e">The event that invoked this method.</param>
        private void buttRead_Click(object sender, EventArgs e)
        {
           // Row count sizes the request array, and each list row becomes one request item at the
           // same index.
           int i = lvRWData.Items.Count;
           ReadRequestItemList r = new ReadRequestItemList();

            // Apply options:
            if (tbMaxAge.Text != "")
            {
                try
                {
                    // MaxAge is sent only when the box is non-empty. If the text does not parse as
                    // an integer, 1000 is used instead and written back to the box so the user
                    // sees the value actually sent.
                    r.MaxAge = Convert.ToInt32(tbMaxAge.Text);
                    r.MaxAgeSpecified = true;
                }
                catch
                {
                    r.MaxAge = 1000;
                    tbMaxAge.Text = r.MaxAge.ToString();
                    r.MaxAgeSpecified = true;
                }
            }

            r.Items = new ReadRequestItem[i];

           int ItemHandle = 0;
            // first create the request with the paths and names in the list:
            foreach (ListViewItem lvr in lvRWData.Items)
            {
                r.Items[ItemHandle] = new ReadRequestItem();
                // Every item uses an empty client handle, so reply items are matched to rows
                // purely by their position.
                r.Items[ItemHandle].ClientItemHandle = "";
                r.Items[ItemHandle].ItemPath = lvr.Text;
                r.Items[ItemHandle].ItemName = lvr.SubItems[1].Text;

                // Removes everything after the path and name columns so that the reply columns
                // appended below always land at indices 2 (value), 3 (error), 4 (quality) and 5
                // (timestamp).
                while (lvRWData.Items[ItemHandle].SubItems.Count > 2)
                { 
                    lvRWData.Items[ItemHandle].SubItems.RemoveAt(2); 
                }
                ItemHandle++;
            }

           RequestOptions opt = new RequestOptions();
           // Asks the server to return item timestamps and names with each value.
           opt.ReturnItemTime = true;
           opt.ReturnItemName = true;
           opt.LocaleID = Options.config.LocaleID;
            opt.ClientRequestHandle = Options.config.ClientHandle;
            // all clientHandles default to an empty string.
            string s;
            try
            {
                // create Server instance   
                srv = CreateServerInstance();
                // write to status bar that waiting for reply
                statusBarAccess.Text = "Waiting for Service Reply";
                tbCmdResult.Text = "";

                this.Update();
                // call actual method
                DateTime reqTime = System.DateTime.Now;
                ReplyItemList values;

                OPCError[] errors;
                // Request-level errors come back separately in errors. Per-item results are in
                // values.Items, which this handler expects in the same order as the request items.
                ReplyBase rplBase = srv.Read(opt, r, out values, out errors);
                DateTime recvTime = System.DateTime.Now;
                statusBarAccess.Text = "";
                
                //display time info.
                s = "";
                s += "Server State: \t\t" + rplBase.ServerState.ToString() + "\r\n";
                s += "Client request at: \t\t" + MsTimeString(reqTime) + "\r\n";
                s += "Server received at: \t\t" + MsTimeString(rplBase.RcvTime) + "\r\n";
                s += "Server replied at: \t\t" + MsTimeString(rplBase.ReplyTime) + "\r\n";
                s += "Client received reply at: \t" + MsTimeString(recvTime);
                
                // Null entries in the error array are skipped; each remaining error adds a line
                // with its ID name and text.
                if (errors != null)
                {
                    foreach (OPCError oe in errors)
                    {
                        if (oe != null)
                        {
                            s += "\r\n" + oe.ID.Name + "     " + oe.Text;
                        }
                    }
                }
                tbCmdResult.Text = s;


                // read all values in reply:
                ItemHandle = 0;
                // Reply item k is written into list row k, so the reply must not contain more
                // items than the list has rows.
                foreach (ItemValue iv in values.Items)
                {
                    if (iv.Value != null)
                    {
                        // The raw typed value is stored in Tag, and the displayed column holds
                        // only its string form.
                        lvRWData.Items[ItemHandle].Tag = iv.Value;
                        lvRWData.Items[ItemHandle].SubItems.Add(iv.Value.ToString());
                        // Leaves the error column empty for a successful value so that quality and
                        // timestamp stay in columns 4 and 5.
                        lvRWData.Items[ItemHandle].SubItems.Add("");
                        if (iv.Quality != null)
                        {
                            lvRWData.Items[ItemHandle].SubItems.Add(iv.Quality.QualityField.ToString());
                        }
                        else
                        {
                            // A reply without quality is shown as good rather than left blank.
                            lvRWData.Items[ItemHandle].SubItems.Add(qualityBits.good.ToString());
                        }
                        if (iv.TimestampSpecified)
                        {
                            lvRWData.Items[ItemHandle].SubItems.Add(MsTimeString(iv.Timestamp));
                        }
                        else
                        {
                            lvRWData.Items[ItemHandle].SubItems.Add("");
                        }
                    }
                    else  // no "Value" in Reply, so Error may be present:
                    {
                        // With no value, the value column is left blank and the error column shows
                        // the ResultID name, or "value is null" when the server gave no ResultID
                        // either.
                        lvRWData.Items[ItemHandle].SubItems.Add("");
                        if (iv.ResultID != null)
                        {
                            lvRWData.Items[ItemHandle].SubItems.Add(iv.ResultID.Name);
                        }
                        else
                        {
                            lvRWData.Items[ItemHandle].SubItems.Add("value is null");
                        }
                        if (iv.Quality != null)
                        {
                            lvRWData.Items[ItemHandle].SubItems.Add(iv.Quality.QualityField.ToString());
                        }
                        else
                        {
                            lvRWData.Items[ItemHandle].SubItems.Add(qualityBits.good.ToString());
                        }
                        if (iv.TimestampSpecified)
                        {
                            lvRWData.Items[ItemHandle].SubItems.Add(MsTimeString(iv.Timestamp));
                        }
                        else
                        {
                            lvRWData.Items[ItemHandle].SubItems.Add("");
                        }
                    }
                    ++ItemHandle;
                }

            }
            catch (Exception ex)
            {
                s = ex.Message;
                if (ex.InnerException != null)
                {
                    s += "\r\nInner Exception:\r\n" + ex.InnerException.Message;
                }
                tbCmdResult.Text = s;
                statusBarAccess.Text = "";
            }
        }

        /// <summary>
        /// Clicked Write Button
        /// </summary>
        private void ButtonWrite_Click(object sender, EventArgs e)
        {
            // itemHandleIndex maps each position in the write list to its row in lvWData. For
            // example, if only rows 0 and 2 have values, it becomes [0, 2], and the reply loop
            // uses it to find the row for each reply item.
            int i = lvWData.Items.Count;
            int[] itemHandleIndex = new int[i];
            WriteRequestItemList r = new WriteRequestItemList();

            ArrayList writeList = new ArrayList();

            int nItem = 0;    // item number within the list view.
            int nWrItem = 0;  // item within the write list

            foreach (ListViewItem lvr in lvWData.Items)
            {
                // Rows whose Tag is null hold no value to write and are skipped entirely, so they
                // are not sent and get no result.
                if (lvr.Tag != null)               // only deal with elements that have values.
                {
                    itemHandleIndex[nWrItem] = nItem;
                    ItemValue iv = new ItemValue();
                    writeList.Add(iv);
                    iv.ClientItemHandle = "";
                    iv.ItemPath = lvr.Text;
                    iv.ItemName = lvr.SubItems[1].Text;
                    iv.Value = lvr.Tag;
                    if (chkWriteValuesOnly.Checked == false)
                    {
                        // Unless "values only" is checked, the item also carries the XML type name
                        // of the Tag's .NET type, plus quality (column 4) and timestamp (column 5)
                        // when those cells exist and are non-empty.
                        iv.ValueTypeQualifier = OPCDX.Type.GetQName(lvr.Tag.GetType());

                        // The dialog object is created here only to reuse its GetQuality parser
                        // for the quality text; it is never shown.
                        RWItemModify aModify = new RWItemModify(ref lvWData, "w", 0);
                        if ((lvr.SubItems.Count > 4) && (lvr.SubItems[4].Text != ""))
                        {
                            iv.Quality = aModify.GetQuality(lvr.SubItems[4].Text);
                        }
                        if ((lvr.SubItems.Count > 5) && (lvr.SubItems[5].Text != ""))
                        {
                            // Parsed with the current culture's date format, so a malformed
                            // timestamp cell throws here, before any request is sent and outside
                            // the try block.
                            iv.Timestamp = Convert.ToDateTime(lvr.SubItems[5].Text);
                            iv.TimestampSpecified = true;
                        }
                    }
                    // Clears the previous result in the error column before the new write. This
                    // needs every row with a value to have at least four sub-items.
                    lvr.SubItems[3].Text = "";
                    ++nWrItem;
                }
                ++nItem;
            }

            // ArrayList.ToArray with a type argument produces a typed ItemValue array in
            // write-list order.
            r.Items = (ItemValue[])writeList.ToArray(typeof(ItemValue));


            RequestOptions opt = new RequestOptions();
            opt.ReturnItemTime = true;
            opt.ReturnItemName = true;
            opt.LocaleID = Options.config.LocaleID;
            opt.ClientRequestHandle = Options.config.ClientHandle;

            string s;
            statusBarAccess.Text = "Waiting for Service Reply";
            tbWriteResult.Text = "";
            this.Update();
            try
            {
                // create Server instance   
                srv = CreateServerInstance();
                // call actual method
                DateTime reqTime = System.DateTime.Now;
                ReplyItemList values;

                OPCError[] errors;
                // Per-item results arrive in values.Items, one for each written item, in request
                // order, and request-level errors arrive in errors.
                ReplyBase rplBase = srv.Write(opt, r, false, out values, out errors);
                DateTime recvTime = System.DateTime.Now;

                statusBarAccess.Text = "";

                //display time info.
                s = "";
                s += "Server State: \t\t" + rplBase.ServerState.ToString() + "\r\n";
                s += "Client request at: \t\t" + MsTimeString(reqTime) + "\r\n";
                s += "Server received at: \t\t" + MsTimeString(rplBase.RcvTime) + "\r\n";
                s += "Server replied at: \t\t" + MsTimeString(rplBase.ReplyTime) + "\r\n";
                s += "Client received reply at: \t" + MsTimeString(recvTime);

                if (errors != null)
                {
                    foreach (OPCError oe in errors)
                    {
                        if (oe != null)
                        {
                            s += "\r\n" + oe.ID.Name + "     " + oe.Text;
                        }
                    }
                }
                tbWriteResult.Text = s;

                nItem = 0;
                nWrItem = 0;
                // read all values in reply:
                foreach (ItemValue iv in values.Items)
                {
                   // Advances nItem to the list row of the current written item. With
                   // itemHandleIndex [0, 2], the first reply goes to row 0; after nItem++ it is 1,
                   // and this loop moves it on to 2 for the second reply.
                   for ( ; nItem < itemHandleIndex[nWrItem]; ++nItem);

                    // Only items with a ResultID get text in the error column; rows without one
                    // keep the empty text set before the write.
                    if (iv.ResultID != null)
                    {
                        if (lvWData.Items[nItem].SubItems.Count < 3)
                        {
                            lvWData.Items[nItem].SubItems.Add(iv.ResultID.Name);
                        }
                        else
                        {
                            lvWData.Items[nItem].SubItems[3].Text = iv.ResultID.Name;
                        }
                    }
                    nItem++;
                    nWrItem++;
                }
            }
            catch (Exception ex)
            {
                s = ex.Message;
                if (ex.InnerException != null)
                {
                    s += "\r\nInner Exception:\r\n" + ex.InnerException.Message;
                }
                tbWriteResult.Text = s;
                statusBarAccess.Text = "";
            }

        }

		/// <summary>
		/// Executed when tbBrowse.Click
		/// Check whether a selectable item is selected and select it.
		/// </summary>
        private void tbBrowse_Click(object sender, System.EventArgs e)
        {
            // The selection end is kept so the highlight can cover every line the user touched,
            // while the name itself is taken only from the line holding the selection start.
            int selStart = tbBrowse.SelectionStart;
            int selEnd = selStart + tbBrowse.SelectionLength;
            int i;
            int iSelStart;
            int iSelEnd;
            string s;

            s = tbBrowse.Text;
            
            // A caret past the last character is moved back onto text.
            if (selStart >= tbBrowse.TextLength)
            {
                --selStart;
            }

            if (selStart < 0)       // nothing.
            {
                return;
            }

            // If the caret sits on the CR or LF that ends a line, it is stepped back up to twice
            // to get past the CRLF pair onto that line's last visible character.
            if ((s[selStart] < ' '))     // at end of line
            {
                --selStart;
            }

            if (selStart < 0)        // nothing.
            {
                return;
            }

            if ((s[selStart] < ' '))    // at end of line
            {
                --selStart;
            }
            if (selStart < 0)
            {
                return;
            }

            // find the string.
            for (i = selStart; s[i] >= ' '; --i)
            { 
                if (i == 0)
                {
                    break;
                }
            }
            if (i != 0)     // first character belongs to item name!
            {
                ++i;
            }
            iSelStart = selStart;
            // iSelStart runs forward to the end of the caret's line, and iSelEnd does the same
            // from the selection end, so a multi-line selection is widened to whole lines.
            for ( ; (iSelStart < s.Length) && (s[iSelStart] >= ' ');++iSelStart)
            { }

            iSelEnd = selEnd;
            for ( ; (iSelEnd < s.Length) && (s[iSelEnd] >= ' ');++iSelEnd)
            { }
            tbBrowse.Select(i, iSelEnd - i);

            // For text "+ Dev\r\n  T1" and a caret at index 3, i is 0 and iSelStart is 5, giving
            // "+ Dev".
            string fullName = s.Substring(i, (iSelStart - i));

            // Only branch lines, marked "+ " by ButtonBrowse_Click, are taken: the prefix is
            // dropped and the name is pushed to the top of the path history and selected as the
            // next browse path.
            if (fullName.StartsWith("+ "))
            {
                cbBrowseItemPath.Items.Insert(0, fullName.Substring(2));
                cbBrowseItemPath.SelectedIndex = 0;
            }
        }

        private void cbBrowseItemPath_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            // Enter (character 13) records the typed path at the top of the history list and
            // selects it. Repeated entries are inserted again.
            if (e.KeyChar == 13)
            {
                string theItem = cbBrowseItemPath.Text;
                cbBrowseItemPath.Items.Insert(0, theItem);
                cbBrowseItemPath.SelectedIndex = 0;
            }
        }

        private void btnBrowseClearAll_Click(object sender, System.EventArgs e)
        {
            // Clears the path history as well as both path boxes, whereas the handler below only
            // blanks the boxes.
            cbBrowseItemPath.Items.Clear();
            cbBrowseItemPath.Text = "";
            tbBrowseItemPath.Text = "";
        }

        private void btnBrowseClear_Click(object sender, System.EventArgs e)
        {
            cbBrowseItemPath.Text = "";
            tbBrowseItemPath.Text = "";
        }

        private void lvRWData_Click(object sender, System.EventArgs e)
        {
            if (lvRWData.SelectedIndices != null)
            {
                // Opens a modal editor on the first selected row, passing the list by reference
                // with mode "r". Edits the dialog makes are visible in lvRWData when it closes.
                RWItemModify aModify = new RWItemModify(ref lvRWData, "r", lvRWData.SelectedIndices[0]);
                // Places the dialog at a fixed offset from the main form's position.
                aModify.Location = this.Location + new Size(50,350);
                aModify.ShowDialog();
            }
        }

        private void lvRWData_ColClick(object sender, System.Windows.Forms.ColumnClickEventArgs e)
        {
            // Clicking a column header shows the context menu for that column, placed at a fixed x
            // position near the column. Path and name share one menu, and columns beyond Error
            // have none.
            switch (e.Column)
            {
                case 0:    // Item Path
                case 1:  // Item Name
                    ctxMenuRWDataItem.Show(lvRWData, new Point(20, 5));
                    break;
                case 2:   // Value
                    ctxMenuRWDataValue.Show(lvRWData, new Point(170, 5));
                    break;
                case 3:    // Error
                    ctxMenuRWDataError.Show(lvRWData, new Point(320, 5));
                    break;
                default:
                    break;
            }
        }

        private void menuRWItemClear_Click(object sender, System.EventArgs e)
        {
            lvRWData.Items.Clear();
        }

        private void menuRWItemAdd_Click(object sender, System.EventArgs e)
        {
            // A new row starts with an empty path and the name "new", giving the two columns that
            // buttRead_Click reads.
            ListViewItem theRow = lvRWData.Items.Add("", 0);
            theRow.SubItems.Add("new");
        }

        private void menuRWValueClear_Click(object sender, System.EventArgs e)
        {
            // remove the value entry from each row.
            for (int i = 0; i < lvRWData.Items.Count; i++)
            {
                // Rows with a value column get a blank cell in its place rather than losing it, so
                // the error, quality and timestamp columns keep their indices. Tag is cleared too,
                // so the row holds no typed value afterwards.
                if (lvRWData.Items[i].SubItems.Count > 2)
                {
                    lvRWData.Items[i].Tag = null;
                    lvRWData.Items[i].SubItems.RemoveAt(2);
                    lvRWData.Items[i].SubItems.Insert(2, new ListViewItem.ListViewSubItem());
                }
            }
        }

        private void menuRWErrorClear_Click(object sender, System.EventArgs e)
        {
            // remove the error entry from each row.
            for (int i = 0; i < lvRWData.Items.Count; i++)
            {
                // Only rows that already have an error column are touched; no column is added.
                if (lvRWData.Items[i].SubItems.Count > 3)
                {
                    lvRWData.Items[i].SubItems[3].Text = "";
                }
            }

        }

        private void lvWData_Click(object sender, System.EventArgs e)
        {
            if (lvWData.SelectedIndices != null)
            {
                // Same modal row editor as for the read list, opened in mode "w" on the first
                // selected row of lvWData.
                RWItemModify aModify = new RWItemModify(ref lvWData, "w", lvWData.SelectedIndices[0]);
                aModify.Location = this.Location + new Size(50,350);
                aModify.ShowDialog();
            }
        }


        private void lvWData_ColClick(object sender, System.Windows.Forms.ColumnClickEventArgs e)
        {
            switch (e.Column)
            {
                case 0:   // Item Path
                case 1:  // Item Name
                    ctxMenuWDataItem.Show(lvWData, new Point(20, 5));
                    break;
                case 2:   // Value
                    ctxMenuWDataValue.Show(lvWData, new Point(170, 5));
                    break;
                case 3:    // Error
                    ctxMenuWDataError.Show(lvWData, new Point(320, 5));
                    break;
                default:
                    break;
            }
        }

        private void menuWItemClear_Click(object sender, System.EventArgs e)
        {
            lvWData.Items.Clear();
        }

        private void menuWItemAdd_Click(object sender, System.EventArgs e)
        {
            ListViewItem theRow = lvWData.Items.Add("", 0);
            theRow.SubItems.Add("new");

        }

        private void menuWValueClear_Click(object sender, System.EventArgs e)
        {
            // remove the value entry from each row.
            for (int i = 0; i < lvWData.Items.Count; i++)
            {
                if (lvWData.Items[i].SubItems.Count > 2)
                {
                    // Clearing Tag here means ButtonWrite_Click will skip these rows until new
                    // values are entered.
                    lvWData.Items[i].Tag = null;
                    lvWData.Items[i].SubItems.RemoveAt(2);
                    lvWData.Items[i].SubItems.Insert(2, new ListViewItem.ListViewSubItem());
                }
            }
        }

        private void menuWErrorClear_Click(object sender, System.EventArgs e)
        {
            // remove the error entry from each row.
            for (int i = 0; i < lvWData.Items.Count; i++)
            {
                if (lvWData.Items[i].SubItems.Count > 3)
                {
                    lvWData.Items[i].SubItems[3].Text = "";
                }
            }
        }

        private void tpGetProperties_Paint(object sender, System.Windows.Forms.PaintEventArgs e)
        {
            // Paint fires on every repaint, so the property ID list is filled only while it is
            // still empty.
            if (clbPropertyIds.Items.Count == 0)
            {
                clbPropertyIds.Items.Clear();
                clbPropertyIds.Items.AddRange(PropertyNames.PropertyIds);
            }
        }

        private void lvSubscriptionAdd_Click(object sender, System.EventArgs e)
        {
            if (lvSubscriptionAdd.SelectedIndices != null)
            {
                // Opens a modal name editor on the first selected row of the subscription list,
                // passing the list by reference.
                ItemNameChange aChange = new ItemNameChange(ref lvSubscriptionAdd, lvSubscriptionAdd.SelectedIndices[0]);
                aChange.Location = this.Location + new Size(50,350);
                aChange.ShowDialog();
            }
        }

        private void lvSubscriptionAdd_ColClick(object sender, System.Windows.Forms.ColumnClickEventArgs e)
        {
            switch (e.Column)
            {
                case 0:   // Item Path
                case 1:  // Item Name
                    ctxAddSubscriptionItem.Show(lvSubscriptionAdd, new Point(20, 5));
                    break;
                default:
                    break;
            }
        }

        private void menuSubsAddClear_Click(object sender, System.EventArgs e)
        {
            lvSubscriptionAdd.Items.Clear();
        }

        private void menuAddSubsAdd_Click(object sender, System.EventArgs e)
        {
            ListViewItem theRow = lvSubscriptionAdd.Items.Add("", 0);
            theRow.SubItems.Add("new");
        }

        private void menuAddSubsCopySel_Click(object sender, System.EventArgs e)
        {
            // Replaces the list's content with the current browse selection by clearing it and
            // then running the append handler.
            lvSubscriptionAdd.Items.Clear();
            menuAddSubsAppendSel_Click(sender, e);
        }

        private void menuAddSubsAppendSel_Click(object sender, System.EventArgs e)
        {
            string s;
            string fullName;

            // Works on the selected text of tbBrowse, line by line; a line ends at any control
            // character.
            s = tbBrowse.SelectedText;

            int i = 0;
            while (i < s.Length)
            {
                
                // read a the next line.
                for (fullName = ""; (i < s.Length) && (s[i] >= ' '); ++i)
                {
                    if (s[i] >= ' ')
                    {
                        fullName += s[i];
                    }
                }
                // Skips one control character after each line; for a CRLF the LF produces an empty
                // line, which the length check below ignores.
                if (i < s.Length)
                {
                    ++i;
                }

                if (fullName.Length > 0)
                {
                    // Branch lines ("+ ") are skipped. Item lines lose their two-space prefix, so
                    // "  Temp" adds a row with text "Temp". A selection that begins partway into a
                    // line loses its first two characters instead.
                    if (fullName.StartsWith("+ ") == false)    // only copy items.
                    {
                        // add a lines to the "Add" list.
                        lvSubscriptionAdd.Items.Add(fullName.Substring(2), 0);
                    }
                }
            }

        }

        private void menuAddSubsClear_Click(object sender, System.EventArgs e)
        {
            lvSubscriptionAdd.Items.Clear();
        }

        private void menuAddSubsErrClear_Click(object sender, System.EventArgs e)
        {
            // remove the error entry from each row.
            for (int i = 0; i < lvSubscriptionAdd.Items.Count; i++)
            {
                // Removes the second sub-item from each row that has one.
                if (lvSubscriptionAdd.Items[i].SubItems.Count > 1)
                {
                    lvSubscriptionAdd.Items[i].SubItems.RemoveAt(1);
                }
            }
        }

        private void ButtonBrowse_Click(object sender, System.EventArgs e)
        {
            string s;
            srv = CreateServerInstance();
            BrowseElement[] elements;
            OPCError[] isErrors;
            bool isMoreElements;
            ReplyBase sts = new ReplyBase();

            string cpContinuation = null;
            // The filter defaults to all elements and is narrowed to branches or items by the
            // radio buttons.
            browseFilter theFilter = browseFilter.all;
            if (rbBrowseBranches.Checked)
            {
                theFilter = browseFilter.branch;
            }
            else if (rbBrowseItem.Checked)
            {
                theFilter = browseFilter.item;
            }
            // Properties are requested only when the properties box is checked: either all of
            // them, or the IDs chosen through GetPropertyIdsDef. Otherwise PropId stays null and
            // returnAllProperties stays false.
            Boolean returnAllProperties = false;
            XmlQualifiedName[] PropId = null;
            if (cbBrowseProperties.Checked)
            {
                if (cbAllProperties.Checked)
                {
                    returnAllProperties = true;
                }
                else // install specified property Ids:
                {
                    GetPropertyIdsDef(out PropId);
                }
            }

            string path = cbBrowseItemPath.Text;
            // An empty path box is sent as null rather than an empty string.
            if (path == "")
            {
                path = null;
            }
            statusBarAccess.Text = "Waiting for Service Reply";
            tbBrowseReply.Text = "";
            DateTime reqTime = System.DateTime.Now;
            this.Update();
            try
            {
                // The continuation point starts as null and is passed by reference, so the server
                // can return one when it holds back elements; isMoreElements reports whether it
                // did.
                sts = srv.Browse(
                                 PropId, Options.config.LocaleID, Options.config.ClientHandle,
                                 tbBrowseItemPath.Text, path, ref cpContinuation, Convert.ToInt32(nudBrowseMaxElements.Value), 
                                 theFilter, tbBrowseNameFilter.Text,
                                 "", returnAllProperties, cbPropertyValues.Checked,
                                 true, out elements,
                                 out isErrors,
                                 out isMoreElements
                                 );
                // When the maximum-elements box is 0, browsing continues with the returned
                // continuation point until the server reports no more elements, so every page ends
                // up in one result.
                if (Convert.ToInt32(nudBrowseMaxElements.Value) == 0)
                {
                while (isMoreElements)
                {
                    BrowseElement[] moreElements;
                    OPCError[] moreErrors;
                    sts = srv.Browse(PropId, Options.config.LocaleID, Options.config.ClientHandle,
                                     tbBrowseItemPath.Text, path,
                                     ref cpContinuation, 0,
                                     theFilter, tbBrowseNameFilter.Text, "",
                                     returnAllProperties, cbPropertyValues.Checked,
                                     true,
                                     out moreElements,
                                     out moreErrors,
                                     out isMoreElements);
                    // Grows the result by copying into a new array: 10 existing and 5 new elements
                    // give a 15-element array, with the new ones at indices 10 to 14. Errors from
                    // these follow-up calls are not kept.
                    if (moreElements != null)
                    {
                        int i;
                        int j;
                        BrowseElement[] prevElements = elements;
                        elements = new BrowseElement[prevElements.Length + moreElements.Length];
                        for (i = 0; i < prevElements.Length; i++)
                        {
                            elements[i] = prevElements[i];
                        }
                        for (j = 0; j < moreElements.Length; ++j)
                        {
                            elements[prevElements.Length + j] = moreElements[j];
                        }
                    }
                }

                }
                DateTime recvTime = System.DateTime.Now;
                statusBarAccess.Text = "";

                //display time info.
                s = "";
                s += "Server State: \t" + sts.ServerState.ToString() + "\r\n";
                s += "Client request: \t" + MsTimeString(reqTime) + "\r\n";
                s += "Server received: \t" + MsTimeString(sts.RcvTime) + "\r\n";
                s += "Server replied: \t" + MsTimeString(sts.ReplyTime) + "\r\n";
                s += "Received reply: \t" + MsTimeString(recvTime);
                // Only the errors from the first Browse call are listed.
                if (isErrors != null)
                {
                    foreach (OPCError oe in isErrors)
                    {
                        if (oe != null)
                        {
                            s += "\r\n" + oe.ID.Name + "     " + oe.Text;
                        }
                    }
                }
                tbBrowseReply.Text = s;

                // display name list in window
                s = "";
                foreach (BrowseElement be in elements)
                {
                    if (be != null)
                    {
                        // Only items without children get the two-space prefix. Anything else is
                        // treated as a branch and gets "+ ", which tbBrowse_Click and
                        // menuAddSubsAppendSel_Click look for.
                        if (be.IsItem && !be.HasChildren)
                        {
                            // Shows the full item name when the full-names box is checked,
                            // otherwise the short browse name.
                            if (cbBrowseFullNames.Checked)
                            {
                                s += "  " + be.ItemName + "\r\n";
                            }
                            else
                            {
                                s += "  " + be.Name + "\r\n";
                            }
                        }
                        else
                        {
                            // it is a branch if it is no item or has children.
                            tbBrowseItemPath.Text = be.ItemPath;
                            if (cbBrowseFullNames.Checked)
                            {
                                s += "+ " + be.ItemName + "\r\n";
                            }
                            else
                            {
                                s += "+ " + be.Name + "\r\n";
                            }
                        }
                    }
                }
                tbBrowse.Text = s;

                if (cbBrowseProperties.Checked)
                {
                    // Property rows are shown only when properties were requested; lvProperties is
                    // passed by reference along with the full element list.
                    PropertyData.ListProperties(ref lvProperties, elements);
                }
            }
            catch (Exception ex)
            {
                s = ex.Message;
                if (ex.InnerException != null)
                {
                    s += "\r\nInner Exception:\r\n" + ex.InnerException.Message;
                }
                tbBrowseReply.Text = s;
                // On failure the browse text is also emptied, so the "+ " lines of an earlier
                // browse cannot be picked as paths.
                tbBrowse.Text = "";
                statusBarAccess.Text = "";
            }
        }
    }   // Class Form1
}   // Namespace
