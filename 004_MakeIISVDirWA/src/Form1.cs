/*
 * Creates or removes IIS virtual directories, either from a small window or unattended from
 * command-line arguments. Main stores the arguments in a static field before building the form,
 * and the constructor's Handler reads them. "-r" removes the named directories. "-f" and "-d" read
 * "name path" lines from a file to create or remove them. Any other first argument is a name to
 * create, optionally followed by a path and a file set to copy. Creation goes through the
 * server-management API when the registry reports IIS 7 or later and through metabase directory
 * entries otherwise. After a batch run, an idle handler closes the app unless ErrorFlag was set,
 * which keeps error boxes and the window on screen.
 */
namespace MakeIISVDirWA
{
    using System;
    using System.DirectoryServices;
    using System.Drawing;
    using System.Collections;
    using System.ComponentModel;
    using System.Windows.Forms;
    using System.Reflection;
    using System.IO;
    using Microsoft.Win32;

    /// <summary>
    /// Summary description for Form1.
    /// </summary>
    public class Form1 : System.Windows.Forms.Form
    {
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Button btnCreate;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.TextBox tbName;
        private System.Windows.Forms.TextBox tbPath;
        private System.Windows.Forms.Button btnRemove;
        private System.Windows.Forms.Button btnBrowse;
        private System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1;
        private System.Windows.Forms.Label lbIISVersion;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;
        /// <summary>
        /// Filled by Main before the form is constructed; Handler reads it during construction, so
        /// that order must hold.
        /// </summary>
        static string [] CLargs;
        /// <summary>
        /// Set by any failed create, copy or file read; while true, IdleHandler does not exit, so
        /// the user sees the window after an error.
        /// </summary>
        private static Boolean ErrorFlag;


        public Form1()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            // Runs after InitializeComponent because it writes into the text boxes; with no
            // arguments it only fills defaults and the window stays open for interactive use.
            Handler();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(Form1));
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.btnCreate = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.tbName = new System.Windows.Forms.TextBox();
            this.tbPath = new System.Windows.Forms.TextBox();
            this.btnRemove = new System.Windows.Forms.Button();
            this.btnBrowse = new System.Windows.Forms.Button();
            this.folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
            this.lbIISVersion = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(10, 18);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(57, 19);
            this.label1.TabIndex = 0;
            this.label1.Text = @"Name";
            // 
            // label2
            // 
            this.label2.Location = new System.Drawing.Point(10, 46);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(57, 19);
            this.label2.TabIndex = 1;
            this.label2.Text = @"Path";
            // 
            // btnCreate
            // 
            this.btnCreate.Location = new System.Drawing.Point(8, 136);
            this.btnCreate.Name = "btnCreate";
            this.btnCreate.Size = new System.Drawing.Size(96, 27);
            this.btnCreate.TabIndex = 4;
            this.btnCreate.Text = @"Create";
            this.btnCreate.Click += new System.EventHandler(this.btnCreate_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Location = new System.Drawing.Point(520, 136);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(96, 27);
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = @"Exit";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // tbName
            // 
            this.tbName.Location = new System.Drawing.Point(58, 9);
            this.tbName.Name = "tbName";
            this.tbName.Size = new System.Drawing.Size(240, 22);
            this.tbName.TabIndex = 6;
            this.tbName.Text = "";
            // 
            // tbPath
            // 
            this.tbPath.Location = new System.Drawing.Point(58, 46);
            this.tbPath.Name = "tbPath";
            this.tbPath.Size = new System.Drawing.Size(556, 22);
            this.tbPath.TabIndex = 7;
            this.tbPath.Text = "";
            // 
            // btnRemove
            // 
            this.btnRemove.Location = new System.Drawing.Point(128, 136);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new System.Drawing.Size(96, 27);
            this.btnRemove.TabIndex = 8;
            this.btnRemove.Text = @"Remove";
            this.btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
            // 
            // btnBrowse
            // 
            this.btnBrowse.Location = new System.Drawing.Point(520, 80);
            this.btnBrowse.Name = "btnBrowse";
            this.btnBrowse.Size = new System.Drawing.Size(96, 27);
            this.btnBrowse.TabIndex = 9;
            this.btnBrowse.Text = @"Browse";
            this.btnBrowse.Click += new System.EventHandler(this.btnBrowse_Click);
            // 
            // lbIISVersion
            // 
            this.lbIISVersion.AutoSize = true;
            this.lbIISVersion.Location = new System.Drawing.Point(12, 80);
            this.lbIISVersion.Name = "lbIISVersion";
            this.lbIISVersion.Size = new System.Drawing.Size(13, 13);
            this.lbIISVersion.TabIndex = 10;
            this.lbIISVersion.Text = @"  ";
            // 
            // Form1
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(6, 15);
            this.ClientSize = new System.Drawing.Size(624, 176);
            this.Controls.Add(this.lbIISVersion);
            this.Controls.Add(this.btnBrowse);
            this.Controls.Add(this.btnRemove);
            this.Controls.Add(this.tbPath);
            this.Controls.Add(this.tbName);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnCreate);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "Form1";
            this.Text = "Create/Remove IIS Virtual Directory";
            this.ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string [] args)
        {
            // Must be assigned before new Form1(), since the constructor already consumes the
            // arguments.
            CLargs = args;
            Application.Run(new Form1());
        }
        
        private void IdleHandler (object sender, EventArgs e)
        {        
            // Fires on the first idle of the message loop after a batch mode registered it,
            // closing the app silently when everything succeeded.
            if (ErrorFlag == false) Application.Exit();
        }

        private void btnCreate_Click(object sender, System.EventArgs e)
        {
            // An empty path falls back to the executable's folder, e.g.
            // "...\Tools\MyApp\MakeIISVDirWA.exe" becomes "...\Tools\MyApp".
            if (tbPath.Text == "")
            {
                Assembly loadedAssembly = Assembly.GetExecutingAssembly();
                string dirName = loadedAssembly.Location;
                string standardPath = dirName.Substring(0, dirName.LastIndexOf (Path.DirectorySeparatorChar));
                tbPath.Text = standardPath;
            }
            // Passing true lets the metabase path create a bin subfolder; the IIS 7 path returns
            // before that step.
            CreateIISVirtualDirectory(tbName.Text, tbPath.Text, true);

            MessageBox.Show ("Successfully created.", "IIS Virtual Directory");


        }

        private void btnRemove_Click(object sender, System.EventArgs e)
        {
            int ver = getIISVersion();
            // Index 0 stays null because RemoveVirtualDirectories starts at index 1, the slot
            // after "-r" on the command line.
            String[] argList = new String[2]; argList[1] = tbName.Text; // just one required
            if (tbName.Text != "")
            {
				if (ver >= 7)
                {
                    String appPath = tbName.Text;
                    appPath = appPath.Trim();
                    // Application paths are site-relative and start with "/", e.g. " Demo "
                    // becomes "/Demo".
                    if (!appPath.StartsWith ("/")) appPath = "/" + appPath;    

                    Microsoft.Web.Administration.ServerManager s = new Microsoft.Web.Administration.ServerManager();
                    Microsoft.Web.Administration.Application myApp = s.Sites["Default Web Site"].Applications[appPath];
                    // The virtual directory is looked up under the same path as its application,
                    // matching how CreateIISVirtualDirectory adds both with one path.
                    Microsoft.Web.Administration.VirtualDirectory vDir = myApp.VirtualDirectories[appPath];
                    myApp.VirtualDirectories.Remove (vDir);
                    s.Sites["Default Web Site"].Applications.Remove (myApp);
                    s.CommitChanges();
                }
				else
				{
            	    // Below IIS 7 the metabase entry is removed by name, together with the copied
            	    // files under its physical path.
            	    RemoveVirtualDirectories (argList);
				}
            }

            MessageBox.Show ("Removed.", "IIS Virtual Directory");

        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            Close ();
        }

        private void Handler ( )
        {
        	 Assembly loadedAssembly = Assembly.GetExecutingAssembly();
             string dirName = loadedAssembly.Location;
             string standardPath = dirName.Substring(0, dirName.LastIndexOf (Path.DirectorySeparatorChar));
             String defaultPath = standardPath;
		     // The default name is the last folder of the executable's directory, e.g.
		     // "...\Tools\MyApp" gives "MyApp".
		     string defaultName = defaultPath.Substring (defaultPath. LastIndexOf (Path.DirectorySeparatorChar) + 1);
        	 tbPath.Text = defaultPath;
        	 tbName.Text = defaultName;
        	 lbIISVersion.Text = "IIS Version " + getIISVersion().ToString();

             // For "-r name1 name2" every name after the flag is removed; the auto-exit is
             // registered only if at least one entry was removed, otherwise the window stays.
             if ( ( CLargs.Length > 0 ) &&  ( CLargs[0] == "-r") ) // remove VDir
             {
                if ( RemoveVirtualDirectories (CLargs)) // all parameters relevant
                    Application.Idle += new System.EventHandler(this.IdleHandler);


             }
                
             else if ( ( CLargs.Length > 0 ) &&  ( CLargs[0] == "-f") ) // take VDir definitions from file
             {
                    string path = CLargs[1];
                    // A file name counts as absolute when it starts with a backslash or its second
                    // character is a colon; otherwise it is taken relative to the executable's
                    // folder, e.g. "list.txt" becomes standardPath + "\list.txt".
                    if ( (!path.StartsWith ("\\")) && ( path[1] != ':') ) path = standardPath + "\\" + path;
                    try
                    {
                        using (StreamReader sr = File.OpenText(path))
                        {
                            string s = "";
                            while ((s = sr.ReadLine()) != null)
                            {
                                char[] separator = {' '};
                                string [] args = s.Split( separator );
                                // Lines are split on single spaces and used only with exactly two
                                // fields, so blank lines, paths containing spaces and lines with
                                // extra fields are skipped.
                                if ( args.Length == 2 )   // no defaults
                                {
                                    String vDirPath = args[1];
                                    // ".\web" becomes standardPath + "\web", since Substring(1)
                                    // drops only the leading dot.
                                    if ( args[1].StartsWith (".\\"))
                        				vDirPath = standardPath + args[1].Substring (1);
                                    CreateIISVirtualDirectory ( args[0], vDirPath, false);
                                }
                            }
                            // Registered after the whole file even if some entries failed; such
                            // failures set ErrorFlag, which suppresses the exit.
                            Application.Idle += new System.EventHandler(this.IdleHandler);
                        }
                    }
                    catch (Exception ex)
                    {       	                	
                        // A read failure shows its message and registers no auto-exit, leaving the
                        // window open.
                        ErrorFlag = true;
                    	MessageBox.Show ( ex.Message, "Error in define from file");
                    }


             }
             else if ( ( CLargs.Length > 0 )  &&  ( CLargs[0] == "-d") ) // drop VDirs taken from file in batch mode
             {
                    string path = CLargs[1];
                    if ( (!path.StartsWith ("\\")) && ( path[1] != ':') ) path = standardPath + "\\" + path;
                    ArrayList args = new ArrayList();

                    // "-r" goes first so the list matches the command-line layout, where
                    // RemoveVirtualDirectories skips index 0.
                    args.Add ("-r");
                    try
                    {
                        using (StreamReader sr = File.OpenText(path))
                        {
                            string s = "";
                            while ((s = sr.ReadLine()) != null)
                            {
                                char[] separator = {' '};
                                string [] vPaths = s.Split( separator );
                                if ( vPaths.Length == 2 )   // no defaults
                                {
                                    // Only the name is used, but the path field must still be
                                    // present for the line to count.
                                    args.Add (vPaths[0]);  // name
                                }

                            }
                            string[] arguments = (string[])args.ToArray (typeof(string));
                            if ( RemoveVirtualDirectories ( arguments ))
                                Application.Idle += new System.EventHandler(this.IdleHandler);
                        }
                    }
                    catch (Exception ex)
                    {       	                	
                    	ErrorFlag = true;
                    	MessageBox.Show ( ex.Message, "Error in remove VDirs from file");
                    }
            }        
            else // normal mode
            {
            	// Arguments here are name [path [codeRoot]]; a missing path or "." keeps the
            	// executable's folder, ".\x" appends "\x" to it, and anything else replaces it.
            	if ( ( CLargs.Length > 1 ) && (! CLargs[1].Equals (".")) )
                {
            	
            		if ( CLargs[1].StartsWith (".\\"))
            			defaultPath +=  CLargs[1].Substring (1);
	            	else
    	                defaultPath = CLargs[1];
                }
                if ( CLargs.Length > 0 )  // defaults with command line information
                {
                	defaultName = CLargs[0];
                    tbPath.Text = defaultPath;
            	    tbName.Text = defaultName;
                
                    bool isExp = false;
                    String[] vDirPaths = new String[1]; vDirPaths[0] = defaultPath;
                    
                    // A trailing "\*" expands to one virtual directory per immediate subfolder,
                    // named after that subfolder, e.g. "D:\Sites\*" with folders A and B creates A
                    // and B pointing to D:\Sites\A and D:\Sites\B.
                    if (defaultPath.EndsWith ("\\*")) // define one VDir for all subdirectories
                    {        
                        String pathRoot = defaultPath.Substring (0, defaultPath.Length - 2);
                        vDirPaths = Directory.GetDirectories (pathRoot);
                        isExp = true;
                    }
                    foreach (String defaultVDirPath in vDirPaths)
                    {
                        if (isExp)
                        {
                            defaultName =  defaultVDirPath.Substring (defaultVDirPath.LastIndexOf ("\\")+1);        		
                        }
                
                		// False means no bin folder here; the copy step below creates bin itself
                		// when a code root is given.
                		CreateIISVirtualDirectory( defaultName, defaultVDirPath, false);
                		if ( CLargs.Length > 2 ) // copy files from common code root directory
                		{
			                if ( !Directory.Exists( defaultVDirPath ) )
					    		Directory.CreateDirectory( defaultVDirPath );
					    	if ( !Directory.Exists( defaultVDirPath + "\\bin" ) )
					    		Directory.CreateDirectory( defaultVDirPath + "\\bin" );

							// CLargs[2] is a base file name, e.g. "Service" copies Service.asmx
							// and Service.svc from the executable's folder; the other fixed files
							// go into the directory or its bin folder. Each copy runs only if its
							// source exists, and it overwrites any existing target.
							String codeRootPath = standardPath + "\\" + CLargs[2];
							try
							{
								String fileNameC = codeRootPath  + ".asmx";
								if ( System.IO.File.Exists( fileNameC ) )
									System.IO.File.Copy (fileNameC, defaultVDirPath + "\\" + CLargs[2] + ".asmx", true);

                                fileNameC = codeRootPath + ".svc";
                                if (System.IO.File.Exists(fileNameC))
                                    System.IO.File.Copy(fileNameC, defaultVDirPath + "\\" + CLargs[2] + ".svc", true);					

								fileNameC = standardPath + "\\PrecompiledApp.config";
								if ( System.IO.File.Exists( fileNameC ) )
									System.IO.File.Copy (fileNameC, defaultVDirPath +  "\\" + "PrecompiledApp.config", true);
																			
								fileNameC = standardPath +  "\\" + "App_Code.dll";
								if ( System.IO.File.Exists( fileNameC ) )
									System.IO.File.Copy (fileNameC, defaultVDirPath + "\\bin\\App_Code.dll" , true);
								
								fileNameC = standardPath + "\\" + "App_Code.compiled";
								if ( System.IO.File.Exists( fileNameC ) )
									System.IO.File.Copy (fileNameC, defaultVDirPath + "\\bin\\App_Code.compiled", true);

								fileNameC = standardPath +  "\\" + "App_WebReferences.dll";
								if ( System.IO.File.Exists( fileNameC ) )
									System.IO.File.Copy (fileNameC, defaultVDirPath + "\\bin\\App_WebReferences.dll" , true);
								
								fileNameC = standardPath + "\\" + "App_WebReferences.compiled";
								if ( System.IO.File.Exists( fileNameC ) )
									System.IO.File.Copy (fileNameC, defaultVDirPath + "\\bin\\App_WebReferences.compiled", true);

								fileNameC = standardPath + "\\" + "opcxmldaserver.asmx.cdcab7d2.compiled";
								if ( System.IO.File.Exists( fileNameC ) )
									System.IO.File.Copy (fileNameC, defaultVDirPath + "\\bin\\opcxmldaserver.asmx.cdcab7d2.compiled", true);
							}
							catch ( Exception ex)
							{
                    			// The first failing copy skips the remaining copies for this
                    			// directory, while the loop goes on with the next one.
                    			ErrorFlag = true;
                    			MessageBox.Show ( ex.Message, "Error at file copy");
							}
                		}
                	} 
                    // Registered after all directories are processed, even on failure; ErrorFlag
                    // decides whether the app actually exits.
                    Application.Idle += new System.EventHandler(this.IdleHandler);

                }
            }

            
        }
        
        /// <summary>
        /// Reads MajorVersion under the W3SVC Parameters key; a missing key or any read failure
        /// yields 0, which callers treat as a pre-7 server and route through the metabase.
        /// </summary>
        private static int getIISVersion()
        {
            int version = 0;
            try
            {
                Microsoft.Win32.RegistryKey lM = Microsoft.Win32.Registry.LocalMachine;

                Microsoft.Win32.RegistryKey key = lM.OpenSubKey ("SYSTEM\\CurrentControlSet\\Services\\W3SVC\\Parameters", true);
                version = Convert.ToInt32 (key.GetValue ("MajorVersion"));
            }
            catch
            {
            }
            return version;
        }
        private static bool CreateIISVirtualDirectory( String name, String path, bool doCreateBin)
        {
            int ver = getIISVersion();
            DirectoryEntry AD = null;
			try {
                if (ver >= 7)
                {
                    String appPath = name;
                    appPath = appPath.Trim();
                    if (!appPath.StartsWith ("/")) appPath = "/" + appPath;    

                    Microsoft.Web.Administration.ServerManager s = new Microsoft.Web.Administration.ServerManager();
                    // The application and its root virtual directory are both added at appPath,
                    // pointing to path, in the site named here; a name that already exists throws
                    // and lands in the catch.
                    Microsoft.Web.Administration.Application myApp = s.Sites["Default Web Site"].Applications.Add( appPath, path);
                    myApp.VirtualDirectories.Add( appPath, path);
                    s.CommitChanges();
                    return true;
                }
                // Metabase root of site number 1; the new child takes the root's own schema class.
                AD = new DirectoryEntry("IIS://localhost/W3SVC/1/Root");
                DirectoryEntry VDir;
                VDir = AD.Children.Add(name, AD.SchemaClassName);
                setProperties (VDir, name, path);
                if ( (doCreateBin) && (!Directory.Exists (path + "\\bin")) ) Directory.CreateDirectory (path + "\\bin");
                return true;

            }
            catch (Exception ex)
            {
                // Gets one recovery attempt: the existing entry with that name is removed and then
                // created again. If that also throws, the general error report below runs.
                if (ex.Message.StartsWith ("Cannot create a file when")) // problem with OPCXMLDAServer folder
                {
                    try
                    {
                        String [] argList = new String[2]; argList[1] = name;
                        RemoveVirtualDirectories( argList);
                        DirectoryEntry VDir = AD.Children.Add(name, AD.SchemaClassName);
                        setProperties ( VDir, name, path);
                        return true;
                    }
                    catch
                    {
                    }
                }
                
                // Sets ErrorFlag so batch modes stay open, then returns false; btnCreate still
                // shows its own message after this.
                ErrorFlag = true;
                MessageBox.Show (ex.Message + "\r\n" + "The Virtual Web Directory has to be created manually.", "Error creating " + name);
                return false;
            }

        }
        private static void setProperties (DirectoryEntry vDir, String name, String path)
        {
            // These property writes stay on the entry object until the single CommitChanges below
            // saves them to the metabase.
            vDir.Properties["Path"][0] = path;
            vDir.Invoke("AppCreate2", new object[]{true});
            vDir.Properties["AppFriendlyName"][0] = name;
            // Write access is switched off and script execution on for the new directory.
            vDir.Properties["AccessWrite"][0] = false;
            vDir.Properties["AccessScript"][0] = true;
            vDir.CommitChanges();

        }
        
        /// <summary>
        /// Entries from index 1 onward are names to remove, and index 0 is ignored. Returns true if
        /// at least one entry was deleted.
        /// </summary>
        private static bool RemoveVirtualDirectories( string[] args)
        {
            DirectoryEntry IISRoot = new DirectoryEntry("IIS://localhost/W3SVC/1/Root");

            bool done = false;
            // loop through each parameter and delete it
	        for(int i=1; i < args.Length; i++)
		    {
		        // Only the first child whose name matches is handled, because of the break below.
		        foreach (DirectoryEntry d in IISRoot.Children)
		        {
                    if (d.Name == args[i])
			        {		
			        	// probably should handle case where there are two identically named Applications - just remove first found
                        try
                        {
                            // The physical path is read before Delete because the entry no longer
                            // exists afterwards; it is needed to clean up the copied files.
                            string pathToRemove = (string)d.Properties["Path"][0];

    				        IISRoot.Invoke("Delete",new String[2] {d.SchemaClassName, args[i]});	
						    IISRoot.CommitChanges();
						    done = true;

                            // Deletes the fixed set of files that the create path's copy step
                            // places, each only if present; the folders themselves are left in
                            // place.
                            if (File.Exists (pathToRemove + "\\OpcXmlDaServer.asmx")) File.Delete (pathToRemove + "\\OpcXmlDaServer.asmx");
                            if (File.Exists (pathToRemove + "\\OpcXmlDaServer.svc")) File.Delete (pathToRemove + "\\OpcXmlDaServer.svc");

			                if (File.Exists (pathToRemove + "\\PrecompiledApp.config")) File.Delete ( pathToRemove + "\\PrecompiledApp.config");
			                if (File.Exists (pathToRemove + "\\bin\\App_Code.dll")) File.Delete ( pathToRemove + "\\bin\\App_Code.dll");
			                if (File.Exists (pathToRemove + "\\bin\\App_Code.compiled")) File.Delete (pathToRemove + "\\bin\\App_Code.compiled");

			                if (File.Exists (pathToRemove + "\\bin\\App_WebReferences.dll")) File.Delete ( pathToRemove + "\\bin\\App_WebReferences.dll");
			                if (File.Exists (pathToRemove + "\\bin\\App_WebReferences.compiled")) File.Delete (pathToRemove + "\\bin\\App_WebReferences.compiled");
			                if (File.Exists (pathToRemove + "\\bin\\opcxmldaserver.asmx.cdcab7d2.compiled")) 
			                	File.Delete (pathToRemove + "\\bin\\opcxmldaserver.asmx.cdcab7d2.compiled");
		                    break;	
					    }
                        catch (Exception ex)
                        {
                            // The message is only captured; the entry stays, done is unaffected,
                            // and the scan continues with the remaining children.
                            String res = ex.Message;
                        }	
    			    }
    		    }
    	    }
            return done;
		
        }

        private void btnBrowse_Click(object sender, System.EventArgs e)
        {
            folderBrowserDialog1.ShowNewFolderButton = true;
            // The dialog opens at the current path, and only an OK result replaces the text box.
            folderBrowserDialog1.SelectedPath = tbPath.Text;
            System.Windows.Forms.DialogResult fb = folderBrowserDialog1.ShowDialog ();
            if (fb == DialogResult.OK) tbPath.Text = folderBrowserDialog1.SelectedPath;

        }
    }
}
