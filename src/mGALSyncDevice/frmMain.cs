/*
 * Runs a Windows CE tray form that checks every five seconds whether the host name PPP_PEER
 * resolves, and looks in the device root for trigger files, starting at most one background job
 * per tick. The jobs add GAL contacts to Pocket Outlook from a tab-separated file of six or
 * twenty-four fields, delete GAL contacts named in a list, or remove every contact in the GAL
 * category. Each job runs on a worker thread and reports progress by setting the shared Message
 * field and then invoking a UI handler. Each job ends by re-enabling Exit and clearing
 * boThreadRunning, which the timer checks before it starts the next job. The two add jobs also
 * write the GAL contacts back out to a .bak file in the layout they read.
 */
namespace mGALSyncDevice
{
	using Microsoft.WindowsCE.Forms;
	using System;
	using System.ComponentModel;
	using System.Drawing;
	using System.Net;
	using System.IO;
	using System.Threading;
	using System.Windows.Forms;

	/// <summary>
	/// The form is both the user interface and the scheduler: the timer on the UI thread picks a
	/// job, and the job runs on a worker thread that reaches the controls mostly through Invoke.
	/// </summary>
	public class frmMain : System.Windows.Forms.Form
	{
		// Declare Win32 functions, constants and variables
		[System.Runtime.InteropServices.DllImport("coredll.dll")]
		public static extern IntPtr FindWindow(string lpClassName, string lpWindowName);

		[System.Runtime.InteropServices.DllImport("CoreDll")]
		public static extern bool ShowWindow(IntPtr hwnd, Int32 nCmdShow);

		[System.Runtime.InteropServices.DllImport("coredll.dll")]
		internal static extern int SetForegroundWindow(IntPtr hWnd);

		//Outlook Contact Folder
		private const int folderContactsConst = 10;

		//Define form objects

		// Required designer variable.
		private System.Windows.Forms.MainMenu mainMenu;
		private System.Windows.Forms.MenuItem menuItem1;
		private System.Windows.Forms.MenuItem mnuToolsExit;
		private System.Windows.Forms.MenuItem menuItem3;
		private System.Windows.Forms.MenuItem mnuHelpAbout;
		private System.Windows.Forms.Timer timer;
		/// <summary>
		/// Each job sets this to the GAL-category view of the Contacts folder. The delete job
		/// reassigns it again for each name it looks up, so what it holds depends on the job that
		/// ran last.
		/// </summary>
		private PocketOutlook.ItemCollection poicContactsCollection;
		private MyNotifyIcon myNotifyIcon;

		private System.Windows.Forms.ListBox ListBox1;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label lblStatus;

		public Thread myThread;
 		private Microsoft.WindowsCE.Forms.InputPanel inputPanel1;
 		/// <summary>
 		/// True from the moment a starter launches a job on the UI thread until that job's worker
 		/// reaches its exit label. While it is set, timer_Tick starts nothing and frmMain_Closing
 		/// does not exit.
 		/// </summary>
 		public bool boThreadRunning;

		/// <summary>
		/// Passes text from a worker to the UI: the worker assigns it, then Invoke runs
		/// myStatusUpdate or myStatusLabelUpdate on the UI thread, which reads it. Invoke waits for
		/// the handler, so each value is read before the next one is assigned.
		/// </summary>
		public string Message = " ";

		public frmMain()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			// The icon is only added to the tray in frmMain_Load; its Click brings this window
			// back to the front.
			myNotifyIcon = new MyNotifyIcon();
			myNotifyIcon.Click += new EventHandler(myNotifyIcon_Click); 
		}
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(frmMain));
			this.mainMenu = new System.Windows.Forms.MainMenu();
			this.menuItem1 = new System.Windows.Forms.MenuItem();
			this.mnuToolsExit = new System.Windows.Forms.MenuItem();
			this.menuItem3 = new System.Windows.Forms.MenuItem();
			this.mnuHelpAbout = new System.Windows.Forms.MenuItem();
			this.timer = new System.Windows.Forms.Timer();
			this.ListBox1 = new System.Windows.Forms.ListBox();
			this.lblStatus = new System.Windows.Forms.Label();
			this.label1 = new System.Windows.Forms.Label();
			this.inputPanel1 = new Microsoft.WindowsCE.Forms.InputPanel();
			
			// 
			// mainMenu
			// 
			this.mainMenu.MenuItems.Add(this.menuItem1);
			this.mainMenu.MenuItems.Add(this.menuItem3);
			// 
			// menuItem1
			// 
			this.menuItem1.MenuItems.Add(this.mnuToolsExit);
			this.menuItem1.Text = "&Tools";
			// 
			// mnuToolsExit
			// 
			this.mnuToolsExit.Text = "E&xit";
			this.mnuToolsExit.Click += new System.EventHandler(this.mnuToolsExit_Click);
			// 
			// menuItem3
			// 
			this.menuItem3.MenuItems.Add(this.mnuHelpAbout);
			this.menuItem3.Text = "&Help";
			// 
			// mnuHelpAbout
			// 
			this.mnuHelpAbout.Text = "&About mGALSync...";
			this.mnuHelpAbout.Click += new System.EventHandler(this.mnuHelpAbout_Click);
			// 
			// timer
			// 
			this.timer.Enabled = true;
			this.timer.Interval = 5000;
			this.timer.Tick += new System.EventHandler(this.timer_Tick);
			// 
			// ListBox1
			// 
			this.ListBox1.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular);
			this.ListBox1.Location = new System.Drawing.Point(8, 24);
			this.ListBox1.Size = new System.Drawing.Size(224, 236);
			// 
			// lblStatus
			// 
			this.lblStatus.Font = new System.Drawing.Font("Tahoma", 8F, System.Drawing.FontStyle.Regular);
			this.lblStatus.Location = new System.Drawing.Point(64, 8);
			this.lblStatus.Size = new System.Drawing.Size(168, 16);
			this.lblStatus.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// label1
			// 
			this.label1.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular);
			this.label1.Location = new System.Drawing.Point(8, 8);
			this.label1.Size = new System.Drawing.Size(40, 16);
			this.label1.Text = "Status:";
			// 
			// frmMain
			//
			this.Controls.Add(this.label1);
			this.Controls.Add(this.lblStatus);
			this.Controls.Add(this.ListBox1);
			this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular);
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Menu = this.mainMenu;
			this.Text = "mGALSync";
			this.Closing += new System.ComponentModel.CancelEventHandler(this.frmMain_Closing);
			this.Load += new System.EventHandler(this.frmMain_Load);
			this.Activated += new System.EventHandler(this.frmMain_Activated);

		}
		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		static void Main()
		{
			Application.Run(new frmMain());
		}

		private void mnuToolsExit_Click(object sender, System.EventArgs e)
		{
			// Every job starter disables Exit while its job runs, so this handler runs only
			// between jobs.
			myNotifyIcon.Remove();
			Application.Exit();
		}

		private void mnuHelpAbout_Click(object sender, System.EventArgs e)
		{
			Form frm = new frmAbout();
			frm.Show();
		}

		private void frmMain_Load(object sender, System.EventArgs e)
		{
			// Shows the tray icon and does the same connection check as timer_Tick, so the status
			// label is filled before the first tick five seconds later. An empty AddressList
			// throws on index 0, which also ends in the disconnected branch.
			myNotifyIcon.Add();
			boThreadRunning = false;
			try
			{
				IPHostEntry ipHost = Dns.GetHostByName("PPP_PEER");
				string ipAddr = ipHost.AddressList[0].ToString();
				lblStatus.Text = "ActiveSync is connected";
			}
			catch
			{
				lblStatus.Text= "ActiveSync is disconnected";
			}
		}

		private void frmMain_Activated(object sender, System.EventArgs e)
		{
			this.Refresh();
		}


		/// <summary>
		/// Fires every 5000 ms on the UI thread, and while a job runs it does nothing, not even the
		/// connection check. The trigger files are tested in a fixed order: mGALDelete.dat,
		/// mGALReset.dat, mGALNoDetails.dat, then mGALFullDetails.dat. A file later in that order
		/// waits until the earlier ones are gone. On their normal paths the jobs rename or delete
		/// their own trigger file, which keeps a later tick from starting the same job again.
		/// </summary>
		private void timer_Tick(object sender, System.EventArgs e)
		{
			Application.DoEvents();
			if (boThreadRunning)
			{
				//Do nothing...
			} 
			else
			{
				try
				{
					IPHostEntry ipHost = Dns.GetHostByName("PPP_PEER");
					string ipAddr = ipHost.AddressList[0].ToString();
					lblStatus.Text = "ActiveSync is connected";
				}
				catch
				{
					lblStatus.Text= "ActiveSync is disconnected";
				}
				if (File.Exists("\\mGALDelete.dat"))
				{
					mySyncGALDeleteThread();
				}
				else if (File.Exists("\\mGALReset.dat"))
				{
					myDeviceResetThread();
				}
				else if (File.Exists("\\mGALNoDetails.dat"))
				{
					mySyncGALNoDetailsThread();
				}
				else if (File.Exists("\\mGALFullDetails.dat"))
				{
					mySyncGALFullDetailsThread();
				}
			}
		}

		/// <summary>
		/// Appends Message to the log with a time stamp, or as a bare blank line when it is empty;
		/// the jobs post an empty Message first to separate runs. The log keeps at most 17 lines.
		/// When the 18th line is added at pos 17, item 0 is dropped and the new line moves to index
		/// 16, which pos - 1 selects, so the newest line is always the selected one.
		/// </summary>
		private void myStatusUpdate(object sender, System.EventArgs e)
		{
			int pos = 0;
			string myText = Message;

			if (myText.Length==0)
			{
				pos = ListBox1.Items.Add(myText);
			} 
			else
			{
				pos = ListBox1.Items.Add(DateTime.Now.ToLongTimeString() + ": " + myText);
			}
			if (ListBox1.Items.Count > 17)
			{
				ListBox1.Items.RemoveAt(0);
				ListBox1.SelectedIndex = pos - 1;
			}
			else
			{
				ListBox1.SelectedIndex = pos;
			}
			ListBox1.Refresh();
		}

		/// <summary>
		/// Overwrites the status label instead of adding a log line, so per-contact counters in the
		/// loops do not push older lines out of the 17-line log.
		/// </summary>
		private void myStatusLabelUpdate(object sender, System.EventArgs e)
		{
			lblStatus.Text = Message;
			lblStatus.Refresh();
		}

		/// <summary>
		/// Reverses the disable done by the job starters; every job invokes this at its exit label.
		/// </summary>
		private void myReEnableControls(object sender, System.EventArgs e)
		{
			mnuToolsExit.Enabled = true;
		}

		/// <summary>
		/// Imports the six-field layout. The trigger file mGALNoDetails.dat is renamed to
		/// mGALSync.dat and both .bak snapshots are removed. After logging on, every line of the
		/// file becomes a new contact in the GAL category. Then the trigger files and mGALSync.dat
		/// are deleted, all GAL contacts are written to mGALNoDetails.bak, and the job logs off. A
		/// failure before reading jumps to SyncGALNoDetailsOut.
		/// </summary>
		private void mySyncGALNoDetails()
		{
			// A non-empty log gets an empty Message, which myStatusUpdate turns into a blank
			// separator line.
			if (ListBox1.Items.Count > 0)
			{
				Message = "";
				this.Invoke(new EventHandler(myStatusUpdate));
			}

			PocketOutlook.Application outlookApp = new PocketOutlook.Application();
			PocketOutlook.Contact contact = null;
			PocketOutlook.Contact myContact = null;

			int contactid;
			int numbcount;
			int numbmax = 0;
			string[] stringArray = null;
			string textRec = null;

			Message = "Starting GAL Sync...";
			this.Invoke(new EventHandler(myStatusUpdate));

			// File.Move throws when the target exists, so a leftover mGALSync.dat from an earlier
			// run is removed first. A failed delete is ignored here and then surfaces as the move
			// failing below.
			if (File.Exists("\\mGALSync.dat"))
			{
				try
				{
					File.Delete("\\mGALSync.dat");
				}
				catch
				{
				}
			}
			if (File.Exists("\\mGALNoDetails.dat"))
			{
				try
				{
					// The rename takes the trigger out of timer_Tick's view while the job reads
					// the file under its new name. If the move fails, the trigger keeps its name
					// and a later tick starts this job again.
					File.Move("\\mGALNoDetails.dat","\\mGALSync.dat");
				}
				catch
				{
					Message = "Error... failed to read DAT file";
					this.Invoke(new EventHandler(myStatusUpdate));
					Message = "GAL Sync aborted";
					this.Invoke(new EventHandler(myStatusUpdate));
					goto SyncGALNoDetailsOut;
				}
			}

			// The old snapshots of both layouts are discarded before contacts are added; this run
			// writes only the six-field one.
			if (File.Exists("\\mGALNoDetails.bak"))
			{
				try
				{
					File.Delete("\\mGALNoDetails.bak");
				}
				catch
				{
				}
			}
			if (File.Exists("\\mGALFullDetails.bak"))
			{
				try
				{
					File.Delete("\\mGALFullDetails.bak");
				}
				catch
				{
				}
			}


			try
			{
				Message = "Logging on to Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				outlookApp.Logon();
			}
			catch
			{
				Message = "Outlook logon failed...";
				this.Invoke(new EventHandler(myStatusUpdate));
				Message = "GAL Sync aborted";
				this.Invoke(new EventHandler(myStatusUpdate));
				goto SyncGALNoDetailsOut;
			}

			// Restrict narrows the Contacts folder to items whose Categories equals GAL. New
			// contacts are created through Add on this same collection.
			string queryString = "[Categories] = \"GAL\"";
			Message = "Opening Outlook Contacts folder...";
			this.Invoke(new EventHandler(myStatusUpdate));
			try
			{
				poicContactsCollection = outlookApp.GetDefaultFolder(folderContactsConst).Items.Restrict(queryString);
			}
			catch
			{
				Message = "Failed to open Contacts folder...";
				this.Invoke(new EventHandler(myStatusUpdate));
				Message = "Logging off Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				try
				{
					outlookApp.Logoff();
				}
				catch
				{
				}
				Message = "Device Sync aborted";
				this.Invoke(new EventHandler(myStatusUpdate));
				goto SyncGALNoDetailsOut;
			}

			StreamReader sr = new StreamReader("\\mGALSync.dat");
			string line = sr.ReadLine();

			string delimStr = "\t";
           			char[] delimiter = delimStr.ToCharArray();
			contactid = 0;
			Message = "Adding GAL entries...";
			this.Invoke(new EventHandler(myStatusUpdate));
			// Each line is one contact in the order FileAs, FirstName, LastName, business phone,
			// mobile phone, email. For example, a\tb\tc\td\te\tf splits into fields 0 to 5, and
			// fields past index 5 are ignored. A line with fewer than six fields throws at the
			// first missing index, and its catch skips the rest of that line's work without
			// counting it.
			while (line != null)
			{
				try
				{
					stringArray = line.Split(delimiter);
					contact = (PocketOutlook.Contact)poicContactsCollection.Add();
					contact.FileAs = stringArray[0];
					contact.FirstName = stringArray[1];
					contact.LastName = stringArray[2];
					contact.BusinessTelephoneNumber = stringArray[3];
					contact.MobileTelephoneNumber = stringArray[4];
					contact.Email1Address = stringArray[5];
					// The GAL tag places the new contact inside the filter that the count, the
					// rewrite below and the reset and delete jobs use.
					contact.Categories = "GAL";
					contact.Save();
					contact = null;
					contactid ++;
					Message = "Adding GAL entries: " + contactid.ToString();
					lblStatus.Invoke(new EventHandler(myStatusLabelUpdate));
				}
				catch
				{
				}
				// The read has its own try, so a failing contact does not stop the loop; the loop
				// ends only when ReadLine returns null at end of file.
				try
				{
					line = sr.ReadLine();
				}
				catch
				{
				}
			}
			Message = contactid.ToString() + " GAL entries added";
			this.Invoke(new EventHandler(myStatusUpdate));
			try
			{
				sr.Close();
			}
			catch
			{
			}
			// Trigger files of both layouts that exist now are removed, so a request that arrived
			// during this run is dropped and not run next.
			if (File.Exists("\\mGALNoDetails.dat"))
			{
				try
				{
					File.Delete("\\mGALNoDetails.dat");
				}
				catch
				{
				}
			}
			if (File.Exists("\\mGALFullDetails.dat"))
			{
				try
				{
					File.Delete("\\mGALFullDetails.dat");
				}
				catch
				{
				}
			}
			if (File.Exists("\\mGALSync.dat"))
			{
				try
				{
					File.Delete("\\mGALSync.dat");
				}
				catch
				{
				}
			}

			// numbmax is read from the same restricted collection after the adds. If Count fails,
			// numbmax stays 0 and no .bak file is written.
			try
			{
				numbmax = poicContactsCollection.Count;
			}
			catch
			{
				numbmax = 0;
				Message = "Warning: Failed to count GAL entries";
				this.Invoke(new EventHandler(myStatusUpdate));
			}
			if (numbmax > 0)
			{
				Message = "Re-checking " + numbmax.ToString() + " GAL entries...";
				this.Invoke(new EventHandler(myStatusUpdate));
				StreamWriter sw = new StreamWriter("\\mGALNoDetails.bak");
				// stringArray, the array from the last Split, is reused as a buffer of the six
				// fields; an empty file leaves it null and a short last line too short.
				Array.Resize(ref stringArray, 6);
				// Item is 1-based, so the loop runs from 1 to numbmax inclusive. textRec starts as
				// null, and C# concatenation treats null as empty, so for fields a to f the record
				// grows to a\tb\tc\td\te\t and then gets f with no trailing tab. A contact whose
				// read throws is left out of the file.
				for (contactid=1;contactid<=numbmax;contactid++)
				{
					try
					{
						myContact = (PocketOutlook.Contact)poicContactsCollection.Item(contactid);
						stringArray[0] = myContact.FileAs;
						stringArray[1] = myContact.FirstName;
						stringArray[2] = myContact.LastName;
						stringArray[3] = myContact.BusinessTelephoneNumber;
						stringArray[4] = myContact.MobileTelephoneNumber;
						stringArray[5] = myContact.Email1Address;
						textRec = null;
						for (numbcount=0;numbcount<=4;numbcount ++)
						{
							textRec = textRec + stringArray[numbcount] + delimStr;
						}
						textRec = textRec + stringArray[5];
						sw.WriteLine(textRec);
						myContact = null;
						Message = "Re-checking GAL entries: " + contactid.ToString();
						lblStatus.Invoke(new EventHandler(myStatusLabelUpdate));
					}
					catch
					{
					}				
				}
				sw.Close();
				Message = numbmax.ToString() + " GAL entries re-checked";
				this.Invoke(new EventHandler(myStatusUpdate));
			}

			try
			{
				Message = "Logging off Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				outlookApp.Logoff();
			}
			catch
			{
			}

			Message = "GAL Sync Completed!";
			this.Invoke(new EventHandler(myStatusUpdate));

		// Every path ends here, failed or not: Exit is re-enabled on the UI thread, then
		// boThreadRunning is cleared so the next tick may start another job.
		SyncGALNoDetailsOut:
				this.Invoke(new EventHandler(myReEnableControls));
			boThreadRunning = false;
		}

		/// <summary>
		/// Follows the same flow as mySyncGALNoDetails with the 24-field layout; it uses
		/// mGALFullDetails.dat as its trigger and writes mGALFullDetails.bak.
		/// </summary>
		private void mySyncGALFullDetails()
		{
			if (ListBox1.Items.Count > 0)
			{
				Message = "";
				this.Invoke(new EventHandler(myStatusUpdate));
			}

			PocketOutlook.Application outlookApp = new PocketOutlook.Application();
			PocketOutlook.Contact contact = null;
			PocketOutlook.Contact myContact = null;

			int contactid;
			int numbcount;
			int numbmax = 0;
			string[] stringArray = null;
			string textRec = null;

			Message = "Starting GAL Sync...";
			this.Invoke(new EventHandler(myStatusUpdate));

			if (File.Exists("\\mGALSync.dat"))
			{
				try
				{
					File.Delete("\\mGALSync.dat");
				}
				catch
				{
				}
			}
			// As in the six-field import, the rename hides the trigger from the timer, and a
			// failed move leaves it for a later tick.
			if (File.Exists("\\mGALFullDetails.dat"))
			{
				try
				{
					File.Move("\\mGALFullDetails.dat","\\mGALSync.dat");
				}
				catch
				{
					Message = "Error... failed to read DAT file";
					this.Invoke(new EventHandler(myStatusUpdate));
					Message = "GAL Sync aborted";
					this.Invoke(new EventHandler(myStatusUpdate));
					goto SyncGALFullDetailsOut;
				}
			}
			if (File.Exists("\\mGALFullDetails.bak"))
			{
				try
				{
					File.Delete("\\mGALFullDetails.bak");
				}
				catch
				{
				}
			}
			if (File.Exists("\\mGALNoDetails.bak"))
			{
				try
				{
					File.Delete("\\mGALNoDetails.bak");
				}
				catch
				{
				}
			}

			try
			{
				Message = "Logging on to Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				outlookApp.Logon();
			}
			catch
			{
				Message = "Outlook logon failed...";
				this.Invoke(new EventHandler(myStatusUpdate));
				Message = "GAL Sync aborted";
				this.Invoke(new EventHandler(myStatusUpdate));
				goto SyncGALFullDetailsOut;
			}

			string queryString = "[Categories] = \"GAL\"";
			Message = "Opening Outlook Contacts folder...";
			this.Invoke(new EventHandler(myStatusUpdate));
			try
			{
				poicContactsCollection = outlookApp.GetDefaultFolder(folderContactsConst).Items.Restrict(queryString);
			}
			catch
			{
				Message = "Failed to open Contacts folder...";
				this.Invoke(new EventHandler(myStatusUpdate));
				Message = "Logging off Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				try
				{
					outlookApp.Logoff();
				}
				catch
				{
				}
				Message = "Device Sync aborted";
				this.Invoke(new EventHandler(myStatusUpdate));
				goto SyncGALFullDetailsOut;
			}

			StreamReader sr = new StreamReader("\\mGALSync.dat");
			string line = sr.ReadLine();

			string delimStr = "\t";
            char[] delimiter = delimStr.ToCharArray();
			contactid = 0;
			Message = "Adding GAL entries...";
			this.Invoke(new EventHandler(myStatusUpdate));
			// Field order: 0 FileAs, 1 FirstName, 2 LastName, then business street, job title,
			// company, city, department, state, office, postal code, assistant and country up to
			// 12. Business phone is 13, second business phone 15, fax 16, home phones 18 and 19,
			// mobile 20, pager 21, Body 22 and email 23. A line with only 23 fields throws on
			// index 23, and that contact is not counted.
			while (line != null)
			{
				try
				{
					stringArray = line.Split(delimiter);
					contact = (PocketOutlook.Contact)poicContactsCollection.Add();
					contact.FileAs = stringArray[0];
					contact.FirstName = stringArray[1];
					contact.LastName = stringArray[2];
					contact.BusinessAddressStreet = stringArray[3];
					contact.JobTitle = stringArray[4];
					contact.CompanyName = stringArray[5];
					contact.BusinessAddressCity = stringArray[6];
					contact.Department = stringArray[7];
					contact.BusinessAddressState = stringArray[8];
					contact.OfficeLocation = stringArray[9];
					contact.BusinessAddressPostalCode = stringArray[10];
					contact.AssistantName = stringArray[11];
					contact.BusinessAddressCountry = stringArray[12];
					contact.BusinessTelephoneNumber = stringArray[13];
					//stringArray[14] is ignored!
					contact.Business2TelephoneNumber = stringArray[15];
					contact.BusinessFaxNumber = stringArray[16];
					//stringArray[17] is ignored!
					contact.HomeTelephoneNumber = stringArray[18];
					contact.Home2TelephoneNumber = stringArray[19];
					contact.MobileTelephoneNumber = stringArray[20];
					contact.PagerNumber = stringArray[21];
					contact.Body = stringArray[22];
					contact.Email1Address = stringArray[23];
					contact.Categories = "GAL";
					contact.Save();
					contact = null;
					contactid ++;
					Message = "Adding GAL entries: " + contactid.ToString();
					lblStatus.Invoke(new EventHandler(myStatusLabelUpdate));
				}
				catch
				{
				}
				try
				{
					line = sr.ReadLine();
				}
				catch
				{
				}
			}
			Message = contactid.ToString() + " GAL entries added";
			this.Invoke(new EventHandler(myStatusUpdate));
			try
			{
				sr.Close();
			}
			catch
			{
			}
			// As at the end of the six-field import, the working file and the trigger files of
			// both layouts are removed.
			if (File.Exists("\\mGALSync.dat"))
			{
				try
				{
					File.Delete("\\mGALSync.dat");
				}
				catch
				{
				}
			}
			if (File.Exists("\\mGALFullDetails.dat"))
			{
				try
				{
					File.Delete("\\mGALFullDetails.dat");
				}
				catch
				{
				}
			}
			if (File.Exists("\\mGALNoDetails.dat"))
			{
				try
				{
					File.Delete("\\mGALNoDetails.dat");
				}
				catch
				{
				}
			}

			try
			{
				numbmax = poicContactsCollection.Count;
			}
			catch
			{
				numbmax = 0;
				Message = "Warning: Failed to count GAL entries";
				this.Invoke(new EventHandler(myStatusUpdate));
			}
			if (numbmax > 0)
			{
				Message = "Re-checking " + numbmax.ToString() + " GAL entries...";
				this.Invoke(new EventHandler(myStatusUpdate));
				// Receives one 24-field line per GAL contact.
				StreamWriter sw = new StreamWriter("\\mGALFullDetails.bak");
				// The buffer of the last Split, grown to the 24 fields if that line was shorter.
				Array.Resize(ref stringArray, 24);
				for (contactid=1;contactid<=numbmax;contactid++)
				{
					try
					{
						myContact = (PocketOutlook.Contact)poicContactsCollection.Item(contactid);
						stringArray[0] = myContact.FileAs;
						stringArray[1] = myContact.FirstName;
						stringArray[2] = myContact.LastName;
						stringArray[3] = myContact.BusinessAddressStreet;
						stringArray[4] = myContact.JobTitle;
						stringArray[5] = myContact.CompanyName;
						stringArray[6] = myContact.BusinessAddressCity;
						stringArray[7] = myContact.Department;
						stringArray[8] = myContact.BusinessAddressState;
						stringArray[9] = myContact.OfficeLocation;
						stringArray[10] = myContact.BusinessAddressPostalCode;
						stringArray[11] = myContact.AssistantName;
						stringArray[12] = myContact.BusinessAddressCountry;
						stringArray[13] = myContact.BusinessTelephoneNumber;
						//stringArray[14] is ignored!
						stringArray[15] = myContact.Business2TelephoneNumber;
						stringArray[16] = myContact.BusinessFaxNumber;
						//stringArray[17] is ignored!
						stringArray[18] = myContact.HomeTelephoneNumber;
						stringArray[19] = myContact.Home2TelephoneNumber;
						stringArray[20] = myContact.MobileTelephoneNumber;
						stringArray[21] = myContact.PagerNumber;
						stringArray[22] = myContact.Body;
						stringArray[23] = myContact.Email1Address;
						textRec = null;
						// Fields 0 to 22 are each followed by a tab and field 23 closes the line:
						// 24 fields, the full-details input layout. Indexes 14 and 17 keep
						// whatever the buffer held from the last parsed line, if anything.
						for (numbcount=0;numbcount<=22;numbcount ++)
						{
							textRec = textRec + stringArray[numbcount] + delimStr;
						}
						textRec = textRec + stringArray[23];
						sw.WriteLine(textRec);
						myContact = null;
						Message = "Re-checking GAL entries: " + contactid.ToString();
						lblStatus.Invoke(new EventHandler(myStatusLabelUpdate));
					}
					catch
					{
					}				
				}
				sw.Close();
				Message = numbmax.ToString() + " GAL entries re-checked";
				this.Invoke(new EventHandler(myStatusUpdate));
			}

			try
			{
				Message = "Logging off Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				outlookApp.Logoff();
			}
			catch
			{
			}

			Message = "GAL Sync Completed!";
			this.Invoke(new EventHandler(myStatusUpdate));

		SyncGALFullDetailsOut:
				this.Invoke(new EventHandler(myReEnableControls));
			boThreadRunning = false;
		}

		/// <summary>
		/// Removes every contact in the GAL category and deletes the trigger, working and .bak
		/// files. timer_Tick calls it only when mGALReset.dat exists, which counts as a Yes answer,
		/// so the prompt appears only if that file is gone by the time the count is known.
		/// Declining logs off and leaves the files in place.
		/// </summary>
		private void myDeviceReset()
		{
			if (ListBox1.Items.Count > 0)
			{
				Message = "";
				this.Invoke(new EventHandler(myStatusUpdate));
			}

			Message = "Starting Device Sync reset...";
			this.Invoke(new EventHandler(myStatusUpdate));

			PocketOutlook.Application outlookApp = new PocketOutlook.Application();

			int contactid;
			int numbmax = 0;

			try
			{
				Message = "Logging on to Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				outlookApp.Logon();
			}
			catch
			{
				Message = "Outlook logon failed...";
				this.Invoke(new EventHandler(myStatusUpdate));
				Message = "Device Sync reset aborted";
				this.Invoke(new EventHandler(myStatusUpdate));
				goto SyncDeviceResetOut;
			}

			string queryString = "[Categories] = \"GAL\"";
			Message = "Opening Outlook Contacts folder...";
			this.Invoke(new EventHandler(myStatusUpdate));
			try
			{
				poicContactsCollection = outlookApp.GetDefaultFolder(folderContactsConst).Items.Restrict(queryString);
			}
			catch
			{
				Message = "Failed to open Contacts folder...";
				this.Invoke(new EventHandler(myStatusUpdate));
				Message = "Logging off Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				try
				{
					outlookApp.Logoff();
				}
				catch
				{
				}
				Message = "Device Sync reset aborted";
				this.Invoke(new EventHandler(myStatusUpdate));
				goto SyncDeviceResetOut;
			}

			try
			{
				numbmax = poicContactsCollection.Count;
			}
			catch
			{
				numbmax = 0;
				Message = "Warning: Failed to count GAL entries";
				this.Invoke(new EventHandler(myStatusUpdate));
			}
			if (numbmax > 0)
			{
				string msgText;
				string msgTitle;
				msgTitle = "Reset Device Sync?";
				msgText = "This will remove " + numbmax.ToString() + " GAL Contacts. Continue with Device Sync Reset?";
				MessageBoxButtons myButtons = MessageBoxButtons.YesNo;
				DialogResult result;
				if (File.Exists("\\mGALReset.dat"))
				{
					result = DialogResult.Yes;
				} 
				else
				{
					result = MessageBox.Show(msgText, msgTitle, myButtons, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);
				}
				if (result == DialogResult.Yes)
				{
					// The sync trigger files go first so no import runs right after the reset,
					// then the working file and both .bak snapshots.
					if (File.Exists("\\mGALFullDetails.dat"))
					{
						try
						{
							File.Delete("\\mGALFullDetails.dat");
						}
						catch
						{
						}
					}
					if (File.Exists("\\mGALNoDetails.dat"))
					{
						try
						{
							File.Delete("\\mGALNoDetails.dat");
						}
						catch
						{
						}
					}
					if (File.Exists("\\mGALSync.dat"))
					{
						try
						{
							File.Delete("\\mGALSync.dat");
						}
						catch
						{
						}
					}
					if (File.Exists("\\mGALFullDetails.bak"))
					{
						try
						{
							File.Delete("\\mGALFullDetails.bak");
						}
						catch
						{
						}
					}
					if (File.Exists("\\mGALNoDetails.bak"))
					{
						try
						{
							File.Delete("\\mGALNoDetails.bak");
						}
						catch
						{
						}
					}
					contactid = 0;
					Message = "Removing " + numbmax.ToString() + " GAL entries...";
					this.Invoke(new EventHandler(myStatusUpdate));
					// The loop makes numbmax attempts but always deletes Item(1), relying on each
					// deleted contact leaving the restricted view so the next one moves to index
					// 1. For example, with 3 GAL contacts it deletes Item(1) three times. A failed
					// delete is logged with its loop number, and the loop carries on.
					for (contactid=1;contactid<=numbmax;contactid++)
					{
						try
						{
							Message = "Removing GAL Contacts: " + contactid.ToString();
							lblStatus.Invoke(new EventHandler(myStatusLabelUpdate));
							poicContactsCollection.Item(1).Delete();
						}
						catch
						{
							Message = "Error removing: " + contactid.ToString();
							this.Invoke(new EventHandler(myStatusUpdate));
						}
					}
					Message = numbmax.ToString() + " GAL Contacts removed";
					this.Invoke(new EventHandler(myStatusUpdate));
					// mGALReset.dat is removed only after the deletions, so if the job stops
					// before this point, the timer starts the reset again.
					if (File.Exists("\\mGALReset.dat"))
					{
						try
						{
							File.Delete("\\mGALReset.dat");
						}
						catch
						{
						}
					}
					try
					{
						Message = "Logging off Outlook...";
						this.Invoke(new EventHandler(myStatusUpdate));
						outlookApp.Logoff();
					}
					catch
					{
					}
					Message = "Device Sync reset completed!";
					this.Invoke(new EventHandler(myStatusUpdate));
				} 
				else
				{
					Message = "Logging off Outlook...";
					this.Invoke(new EventHandler(myStatusUpdate));
					outlookApp.Logoff();
					Message = "Device Sync reset aborted";
					this.Invoke(new EventHandler(myStatusUpdate));
				}
			} 
			else
			{
				// With no GAL contacts, the same files as the Yes branch are removed without
				// asking, mGALReset.dat included; mGALDelete.dat is never touched by this job.
				if (File.Exists("\\mGALFullDetails.dat"))
				{
					File.Delete("\\mGALFullDetails.dat");
				}
				if (File.Exists("\\mGALNoDetails.dat"))
				{
					File.Delete("\\mGALNoDetails.dat");
				}
				if (File.Exists("\\mGALFullDetails.bak"))
				{
					File.Delete("\\mGALFullDetails.bak");
				}
				if (File.Exists("\\mGALNoDetails.bak"))
				{
					File.Delete("\\mGALNoDetails.bak");
				}
				if (File.Exists("\\mGALReset.dat"))
				{
					File.Delete("\\mGALReset.dat");
				}
				if (File.Exists("\\mGALSync.dat"))
				{
					File.Delete("\\mGALSync.dat");
				}
				Message = "No GAL entries to reset";
				this.Invoke(new EventHandler(myStatusUpdate));
				Message = "Logging off Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				outlookApp.Logoff();
				Message = "Device Sync reset completed!";
				this.Invoke(new EventHandler(myStatusUpdate));
			}


		SyncDeviceResetOut:
				this.Invoke(new EventHandler(myReEnableControls));
			boThreadRunning = false;
		}

		/// <summary>
		/// Deletes GAL contacts listed in mGALDelete.dat, one FileAs value per line, then removes
		/// that file. For each line a second Restrict matches both Categories and FileAs, and only
		/// the first match is deleted, so a name held by two GAL contacts needs two lines.
		/// contactid counts actual deletions; a name with no match changes nothing.
		/// </summary>
		private void mySyncGALDelete()
		{
			if (ListBox1.Items.Count > 0)
			{
				Message = "";
				this.Invoke(new EventHandler(myStatusUpdate));
			}

			PocketOutlook.Application outlookApp = new PocketOutlook.Application();

			StreamReader srDelete = null;

			int numbmax = 0;
			int contactid = 0;
			string line = null;
			string queryString = null;

			Message = "Removing GAL entries...";
			this.Invoke(new EventHandler(myStatusUpdate));

			try
			{
				Message = "Logging on to Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				outlookApp.Logon();
			}
			catch
			{
				Message = "Outlook logon failed...";
				this.Invoke(new EventHandler(myStatusUpdate));
				Message = "GAL Sync aborted";
				this.Invoke(new EventHandler(myStatusUpdate));
				goto SyncGALDeleteOut;
			}

			queryString = "[Categories] = \"GAL\"";
			Message = "Opening Outlook Contacts folder...";
			this.Invoke(new EventHandler(myStatusUpdate));
			try
			{
				poicContactsCollection = outlookApp.GetDefaultFolder(folderContactsConst).Items.Restrict(queryString);
			}
			catch
			{
				Message = "Failed to open Contacts folder...";
				this.Invoke(new EventHandler(myStatusUpdate));
				Message = "Logging off Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				try
				{
					outlookApp.Logoff();
				}
				catch
				{
				}
				Message = "Outlook Sync aborted";
				this.Invoke(new EventHandler(myStatusUpdate));
				goto SyncGALDeleteOut;
			}

			try
			{
				numbmax = poicContactsCollection.Count;
			}
			catch
			{
				numbmax = 0;
				Message = "Warning: Failed to count GAL entries";
				this.Invoke(new EventHandler(myStatusUpdate));
			}
			// The list is read only when the GAL view holds at least one contact; with none, the
			// file is deleted below unread. If the file cannot be opened, line becomes null and
			// the loop is skipped.
			if (numbmax > 0)
			{
				try
				{
					srDelete = new StreamReader("\\mGALDelete.dat");
					line = srDelete.ReadLine();
				}
				catch
				{
					line = null;
				}
				while (line != null)
				{
					try
					{
						// The line goes between the quotes as it stands: for the line Smith, the
						// query is [Categories] = "GAL" AND [FileAs] = "Smith".
						queryString = "[Categories] = \"GAL\" AND [FileAs] = \"" + line + "\"";
						poicContactsCollection = outlookApp.GetDefaultFolder(folderContactsConst).Items.Restrict(queryString);
						if (poicContactsCollection.Count > 0)
						{
							poicContactsCollection.Item(1).Delete();
							contactid++;
						}
					}
					catch
					{
					}				
					Message = "Removing GAL Contacts: " + contactid.ToString();
					lblStatus.Invoke(new EventHandler(myStatusLabelUpdate));
					line = srDelete.ReadLine();
				}
				try
				{
					srDelete.Close();
				}
				catch
				{
				}
			} 
			// Also reached when numbmax is 0, which reports 0 removed.
			Message = contactid.ToString() + " old GAL Contacts removed";
			this.Invoke(new EventHandler(myStatusUpdate));
			if (File.Exists("\\mGALDelete.dat"))
			{
				File.Delete("\\mGALDelete.dat");
			}
			try
			{
				Message = "Logging off Outlook...";
				this.Invoke(new EventHandler(myStatusUpdate));
				outlookApp.Logoff();
			}
			catch
			{
			}

		SyncGALDeleteOut:
				this.Invoke(new EventHandler(myReEnableControls));
			boThreadRunning = false;
		}

		/// <summary>
		/// Each starter runs on the UI thread from timer_Tick. It sets the flag and disables Exit
		/// before the worker starts, so the next tick already sees a job running. The Thread object
		/// is not kept, and the worker signals its end only through boThreadRunning and
		/// myReEnableControls.
		/// </summary>
		private void mySyncGALNoDetailsThread()
		{
			boThreadRunning = true;
			mnuToolsExit.Enabled = false;
			Thread thread = new Thread(new ThreadStart(mySyncGALNoDetails));
			thread.Start();
		}

		/// <summary>
		/// Uses the same starter pattern for the 24-field import.
		/// </summary>
		private void mySyncGALFullDetailsThread()
		{
			boThreadRunning = true;
			mnuToolsExit.Enabled = false;
			Thread thread = new Thread(new ThreadStart(mySyncGALFullDetails));
			thread.Start();
		}

		/// <summary>
		/// Uses the same starter pattern for the reset job.
		/// </summary>
		private void myDeviceResetThread()
		{
			boThreadRunning = true;
			mnuToolsExit.Enabled = false;
			Thread thread = new Thread(new ThreadStart(myDeviceReset));
			thread.Start();
		}

		/// <summary>
		/// Uses the same starter pattern for the delete-list job.
		/// </summary>
		private void mySyncGALDeleteThread()
		{
			boThreadRunning = true;
			mnuToolsExit.Enabled = false;
			Thread thread = new Thread(new ThreadStart(mySyncGALDelete));
			thread.Start();			
		}

		private void frmMain_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			e.Cancel = true; // Prevent the user from closing this window 
			// As Exit is disabled while a job runs, the window stays until the job has ended.
			if (boThreadRunning) return;
			myNotifyIcon.Remove();
			this.Closing -= new System.ComponentModel.CancelEventHandler(this.frmMain_Closing); // Application.Exit closes this form again
			Application.Exit(); //Application is terminated
		}

		/// <summary>
		/// Runs when the tray icon is clicked. The form is made visible, then FindWindow looks up
		/// the top-level window by the title set in InitializeComponent, and SetForegroundWindow
		/// brings that window forward.
		/// </summary>
		private void myNotifyIcon_Click (object sender, EventArgs e)
		{
			IntPtr myIntPtr = FindWindow(null,"mGALSync");
			this.Visible = true;
			SetForegroundWindow(myIntPtr);

		}
	}
}
