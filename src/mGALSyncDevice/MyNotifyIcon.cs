/*
 * Puts the executing program's first icon in the system tray and raises Click when that icon is
 * tapped. SystemTrayIcon fills a NOTIFYICONDATA naming the hidden window of the nested WindowSink
 * as receiver and WM_NOTIFY_TRAY as callback message. WindowSink's WndProc filters those callbacks
 * before raising Click. The finalizer calls Remove to delete the icon.
 */
using System;
using System.Reflection;
using System.Runtime.InteropServices;
using Microsoft.WindowsCE.Forms;

namespace mGALSyncDevice
{
	public class MyNotifyIcon
	{
		#region API Interface

		internal const int WM_LBUTTONDOWN= 0x201;
		/// <summary>
		/// Callback message id posted to the sink window for tray events: WM_USER (0x0400) plus
		/// 2001.
		/// </summary>
		internal const int WM_NOTIFY_TRAY= 0x0400 + 2001;

		internal const int NIM_ADD = 0x00000000;
		internal const int NIM_MODIFY = 0x00000001;
		internal const int NIM_DELETE = 0x00000002;

		private const int NIF_MESSAGE = 0x00000001;
		private const int NIF_ICON = 0x00000002;

		internal struct NOTIFYICONDATA
		{
			internal int cbSize; //initialized to 152 on PocketPC Systems
			internal IntPtr hWnd;
			internal uint uID;
			internal uint uFlags;
			internal uint uCallbackMessage;
			internal IntPtr hIcon;  // here reprensented without szTip attribute.
		}
		
		[DllImport("coredll")]
		public static extern IntPtr ExtractIconEx(string lpszFile, int nIconIndex, int hiconLarge, ref IntPtr hIcon, uint nIcons);

		[DllImport("coredll.dll")]
		internal static extern int Shell_NotifyIcon(int dwMessage, ref NOTIFYICONDATA pnid);
		#endregion

		public event EventHandler Click;

		private WindowSink windowSink;

		/// <summary>
		/// Icon id shared by Add, Remove and the sink's WParam check.
		/// </summary>
		private int uID = 8000;

		public MyNotifyIcon()
		{
			windowSink          = new WindowSink(this);
			// The sink needs the same id so its WndProc reacts only to this icon.
			windowSink.uID		= uID;
		}

		~MyNotifyIcon()
		{
			Remove();
		}

		public void Add()
		{
			IntPtr hIcon = new IntPtr();
			
			// Icon index 0 of the first module goes into hIcon; passing 0 for hiconLarge asks for
			// no large icon.
			string strPath = Assembly.GetExecutingAssembly().GetModules()[0].FullyQualifiedName;					
			ExtractIconEx(strPath, 0,0, ref hIcon,1);
		
			SystemTrayIcon(windowSink.Hwnd , NIM_ADD, (uint)uID, hIcon);
		}

		public void Remove()
		{
			SystemTrayIcon(windowSink.Hwnd, NIM_DELETE, (uint)uID, System.IntPtr.Zero);
		}

		private void SystemTrayIcon(IntPtr hwnd, int dwMessage, uint uID, IntPtr hIcon)
		{
			NOTIFYICONDATA st = new NOTIFYICONDATA();
			st.cbSize = 152;
			st.hIcon  = hIcon;
			st.hWnd   = hwnd;
			st.uCallbackMessage = WM_NOTIFY_TRAY;
			// Marks hIcon and uCallbackMessage as valid; adding the two distinct bits equals
			// OR-ing them.
			st.uFlags = (NIF_ICON + NIF_MESSAGE);
			st.uID    = uID;
			Shell_NotifyIcon(dwMessage, ref st);
		}

		#region Native Message Window
		internal class WindowSink : MessageWindow
		{
			private MyNotifyIcon myNotifyIcon;
			private int m_uID = 0;

			public WindowSink(MyNotifyIcon notIcon)
			{
				myNotifyIcon = notIcon;
			}

			public int uID
			{
				set { m_uID = value;}
			}

			protected override void WndProc(ref Message msg)
			{
				// For tray callbacks LParam carries the mouse message and WParam the icon id.
				if ((msg.Msg == MyNotifyIcon.WM_NOTIFY_TRAY)
					&& (int)msg.LParam == MyNotifyIcon.WM_LBUTTONDOWN
					&& (int)msg.WParam == m_uID
					&& myNotifyIcon.Click != null)
				{
					myNotifyIcon.Click(myNotifyIcon, null);
                    
				}
			}
		}
		#endregion
	}

}
