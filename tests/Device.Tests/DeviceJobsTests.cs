/*
 * Runs frmMain's private job methods and event handlers by reflection, each test in a new
 * temporary folder made current, and checks the results through the contacts file that
 * PocketOutlook.Application keeps there. Seed and Names each open their own Application, so they
 * see only what has been saved to that file, and Seed must run before the form job it prepares.
 * Sync files are written with a leading backslash, which Windows resolves against the root of the
 * current drive, not the temporary folder. Tick drives the timer by hand, since the constructor
 * stops the form's timer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using mGALSyncDevice;
using Xunit;

// The tests change the current folder, which is the device folder of the program.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Device.Tests
{
	/// <summary>
	/// The device program's jobs, run through frmMain's own code in a temporary device folder. Job
	/// methods are called on the test thread, so their Invoke calls run at once.
	/// </summary>
	public class DeviceJobsTests : IDisposable
	{
		private readonly string oldFolder = Environment.CurrentDirectory;
		/// <summary>
		/// The Guid keeps each test's folder apart from those of earlier runs.
		/// </summary>
		private readonly string folder = Path.Combine(Path.GetTempPath(), "mGALSyncDevice." + Guid.NewGuid().ToString("N"));
		private readonly frmMain form;

		public DeviceJobsTests()
		{
			Directory.CreateDirectory(folder);
			Environment.CurrentDirectory = folder;
			form = new frmMain();
			// Invoke needs the window's handle.
			Assert.NotEqual(IntPtr.Zero, form.Handle);
			// The tests run the timer's tick themselves.
			((Timer)Field("timer")).Enabled = false;
		}

		public void Dispose()
		{
			// The form goes first, and the current folder is restored before the delete, because
			// Windows will not delete a process's current directory.
			form.Dispose();
			Environment.CurrentDirectory = oldFolder;
			Directory.Delete(folder, true);
		}

		private object Field(string name)
		{
			return typeof(frmMain).GetField(name, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
		}

		private void Run(string method, params object[] args)
		{
			// With no args, null is passed for the parameter list; timer_Tick and the click
			// handlers get a sender of null and EventArgs.Empty.
			typeof(frmMain).GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(form, args.Length == 0 ? null : args);
		}

		// One tick of the timer, then the messages of the job it started until the job ends.
		private void Tick()
		{
			Run("timer_Tick", null, EventArgs.Empty);
			// Waits up to 20 seconds, pumping messages so the job thread's Invoke calls onto the
			// form can run; the assert fails the test if the job is still running.
			DateTime end = DateTime.Now.AddSeconds(20);
			while (form.boThreadRunning && DateTime.Now < end)
			{
				Application.DoEvents();
			}
			Assert.False(form.boThreadRunning);
		}

		private static void Seed(string categories, params string[] names)
		{
			PocketOutlook.Application outlook = new PocketOutlook.Application();
			outlook.Logon();
			foreach (string name in names)
			{
				PocketOutlook.Contact contact = outlook.GetDefaultFolder(10).Items.Add();
				contact.FileAs = name;
				contact.Categories = categories;
				contact.Save();
			}
		}

		private static List<string> Names(string query)
		{
			PocketOutlook.Application outlook = new PocketOutlook.Application();
			outlook.Logon();
			PocketOutlook.ItemCollection items = outlook.GetDefaultFolder(10).Items.Restrict(query);
			List<string> names = new List<string>();
			// Items count from 1, and Count and Item each search the store again on every call.
			for (int i = 1; i <= items.Count; i++)
			{
				names.Add(items.Item(i).FileAs);
			}
			return names;
		}

		private const string Gal = "[Categories] = \"GAL\"";

		[Fact]
		public void NoDetailsImportAddsGalContactsAndWritesBak()
		{
			// The third line has only two fields, so only two entries are expected; the backup
			// lists them in FileAs order, which puts Adams before Smith.
			File.WriteAllLines("\\mGALNoDetails.dat", new[] {
				"Smith, John\tJohn\tSmith\t+44 1\t+44 7\tjohn@example.com",
				"Adams, Ann\tAnn\tAdams\t+44 2\t\tann@example.com",
				"Short, Line\tonly" });

			Run("mySyncGALNoDetails");

			Assert.Equal(new[] { "Adams, Ann", "Smith, John" }, Names(Gal));
			Assert.Equal(new[] {
				"Adams, Ann\tAnn\tAdams\t+44 2\t\tann@example.com",
				"Smith, John\tJohn\tSmith\t+44 1\t+44 7\tjohn@example.com" }, File.ReadAllLines("\\mGALNoDetails.bak"));
			Assert.Contains(((ListBox)Field("ListBox1")).Items.Cast<object>(), item => item.ToString().EndsWith(": 2 GAL entries added"));
			Assert.False(File.Exists("\\mGALNoDetails.dat") || File.Exists("\\mGALSync.dat"));
		}

		[Fact]
		public void FullDetailsImportStoresAllButFields14And17AndWritesBak()
		{
			// Twenty-four fields named v00 to v23 show by their text which field indexes reach the
			// store.
			string[] fields = new string[24];
			for (int i = 0; i < 24; i++)
			{
				fields[i] = "v" + i.ToString("00");
			}
			File.WriteAllText("\\mGALFullDetails.dat", string.Join("\t", fields) + "\n");

			Run("mySyncGALFullDetails");

			Assert.Equal(new[] { "v00" }, Names(Gal));
			Assert.Equal(new[] { string.Join("\t", fields) }, File.ReadAllLines("\\mGALFullDetails.bak"));
			string stored = File.ReadAllText(PocketOutlook.Application.ContactsFile);
			Assert.Contains("v23", stored);
			Assert.DoesNotContain("v14", stored);
			Assert.DoesNotContain("v17", stored);
			Assert.False(File.Exists("\\mGALFullDetails.dat"));

			// An empty file still writes the GAL contacts to the backup.
			File.WriteAllText("\\mGALFullDetails.dat", "");
			Run("mySyncGALFullDetails");
			// The backup is rebuilt from the stored contact, so fields 14 and 17, which were never
			// stored, come back empty.
			fields[14] = fields[17] = "";
			Assert.Equal(new[] { string.Join("\t", fields) }, File.ReadAllLines("\\mGALFullDetails.bak"));
		}

		[Fact]
		public void DeleteRemovesTheNamedGalContacts()
		{
			Seed("GAL", "Adams, Ann", "Baker, Bob", "Cole, Cat");
			File.WriteAllLines("\\mGALDelete.dat", new[] { "Adams, Ann", "Cole, Cat" });

			Run("mySyncGALDelete");

			Assert.Equal(new[] { "Baker, Bob" }, Names(Gal));
			Assert.False(File.Exists("\\mGALDelete.dat"));
		}

		[Fact]
		public void ResetRemovesEveryGalContactAndTheSyncFiles()
		{
			Seed("GAL", "Adams, Ann", "Baker, Bob", "Cole, Cat");
			Seed("", "Own, Contact");
			string[] files = { "\\mGALReset.dat", "\\mGALNoDetails.dat", "\\mGALFullDetails.dat", "\\mGALSync.dat", "\\mGALNoDetails.bak", "\\mGALFullDetails.bak" };
			foreach (string file in files)
			{
				File.WriteAllText(file, "");
			}

			Run("myDeviceReset");

			Assert.Empty(Names(Gal));
			// A contact with no Categories matches an empty value, because Contact.Get returns an
			// empty string for a missing property.
			Assert.Equal(new[] { "Own, Contact" }, Names("[Categories] = \"\""));
			Assert.DoesNotContain(files, File.Exists);
		}

		[Fact]
		public void TimerRunsDeleteBeforeResetBeforeImports()
		{
			Seed("GAL", "Adams, Ann", "Baker, Bob");
			File.WriteAllLines("\\mGALDelete.dat", new[] { "Adams, Ann" });
			File.WriteAllText("\\mGALReset.dat", "");
			File.WriteAllLines("\\mGALNoDetails.dat", new[] { "Cole, Cat\tCat\tCole\t\t\t" });

			// The first tick only deletes Adams, leaving the reset and import files; the second
			// resets, removing all GAL contacts and every sync file; only the third imports.
			Tick();
			Assert.Equal(new[] { "Baker, Bob" }, Names(Gal));
			Assert.True(File.Exists("\\mGALReset.dat") && File.Exists("\\mGALNoDetails.dat"));

			Tick();
			Assert.Empty(Names(Gal));
			Assert.False(File.Exists("\\mGALReset.dat") || File.Exists("\\mGALNoDetails.dat"));

			File.WriteAllLines("\\mGALNoDetails.dat", new[] { "Cole, Cat\tCat\tCole\t\t\t" });
			File.WriteAllText("\\mGALFullDetails.dat", "");
			Tick();
			Assert.Equal(new[] { "Cole, Cat" }, Names(Gal));
			Assert.True(File.Exists("\\mGALNoDetails.bak"));
			Assert.False(File.Exists("\\mGALFullDetails.dat"));
		}

		[Fact]
		public void StartShowsTheWindowFoundByItsTitle()
		{
			form.Show();
			Application.DoEvents();

			Assert.True(form.Visible);
			Assert.StartsWith("ActiveSync is ", ((Label)Field("lblStatus")).Text);
			// FindWindow is given a null class name, so it matches the window by its title alone.
			Assert.NotEqual(IntPtr.Zero, frmMain.FindWindow(null, "mGALSync"));
		}

		[Fact]
		public void AboutOpensAndItsOkButtonClosesIt()
		{
			Run("mnuHelpAbout_Click", null, EventArgs.Empty);
			// Single also checks that exactly one About form is open.
			Form about = Application.OpenForms.OfType<frmAbout>().Single();
			Application.DoEvents();

			// The About form has a single Button, its OK button, whose handler closes the form.
			about.Controls.OfType<Button>().Single().PerformClick();

			Assert.True(about.IsDisposed);
		}

		[Fact]
		public void TrayIconClickShowsTheWindowAndClosingItExits()
		{
			form.Show();
			form.Visible = false;
			// The message goes straight to the notify icon's hidden window, with no real tray
			// click.
			object sink = Field("myNotifyIcon").GetType().GetField("windowSink", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(Field("myNotifyIcon"));
			Microsoft.WindowsCE.Forms.Message click = new Microsoft.WindowsCE.Forms.Message();
			// The message number is WM_USER plus 2001; LParam 0x201 is WM_LBUTTONDOWN.
			click.Msg = 0x0400 + 2001;
			click.WParam = (IntPtr)8000;
			click.LParam = (IntPtr)0x201;
			sink.GetType().GetMethod("WndProc", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(sink, new object[] { click });
			Assert.True(form.Visible);

			// Closing the window is expected to dispose the form.
			form.Close();

			Assert.True(form.IsDisposed);
		}
	}
}
