// Stand-in for the device's forms library Microsoft.WindowsCE.Forms: MessageWindow, Message and
// InputPanel, with only the members the device program uses. A MessageWindow is a hidden window
// of this desktop's forms library; what the window receives reaches WndProc.
using System;

namespace Microsoft.WindowsCE.Forms
{
	public struct Message
	{
		public int Msg;
		public IntPtr WParam;
		public IntPtr LParam;
	}

	public class MessageWindow : IDisposable
	{
		private readonly Sink sink;

		public MessageWindow()
		{
			sink = new Sink(this);
			sink.CreateHandle(new System.Windows.Forms.CreateParams { Caption = "" });
		}

		public IntPtr Hwnd
		{
			get { return sink.Handle; }
		}

		protected virtual void WndProc(ref Message m)
		{
		}

		public void Dispose()
		{
			sink.DestroyHandle();
		}

		private class Sink : System.Windows.Forms.NativeWindow
		{
			private readonly MessageWindow owner;

			public Sink(MessageWindow owner)
			{
				this.owner = owner;
			}

			protected override void WndProc(ref System.Windows.Forms.Message m)
			{
				Message message = new Message();
				message.Msg = m.Msg;
				message.WParam = m.WParam;
				message.LParam = m.LParam;
				owner.WndProc(ref message);
				base.WndProc(ref m);
			}
		}
	}

	/// <summary>The device's soft keyboard; this desktop has none to show.</summary>
	public class InputPanel : System.ComponentModel.Component
	{
	}
}
