using System;
using System.Runtime.InteropServices;

/**
<summary>
PocketOutlook is a library of routines and classes that make
it simple to access datafrom a Pocket PC's Contacts and
Calendar applications. 
</summary>
*/
namespace PocketOutlook
{
	/// <exclude />
	internal class PocketOutlook
	{
		/// <summary>
		/// Returns nonzero when the HRESULT denotes failure.
		/// </summary>
		[DllImport("PocketOutlook.dll", EntryPoint="PocketOutlook_IsFailure")]
		public static extern UInt32 Failed(Int32 hResult);
		[DllImport("PocketOutlook.dll", EntryPoint="PocketOutlook_ReleaseCOMPtr")]
		public static extern UInt32 ReleaseCOMPtr(IntPtr p);
		[DllImport("PocketOutlook.dll", EntryPoint="BSTR_SysFreeString")]
		public static extern void SysFreeString(IntPtr p);
		/// <summary>
		/// Any failing HRESULT becomes a plain Exception with no message or code attached.
		/// </summary>
		public static void CheckHRESULT(Int32 hResult)
		{
			if (Failed(hResult) != 0)
				throw new Exception();
		}
		public PocketOutlook()
		{
		}
	}
	
	/// <summary>
	/// Represents an Outlook time zone definition.
	/// </summary>
	public class TimeZone
	{
		private Application m_application;
		private IntPtr m_pITimeZone;

		/// <summary>
		/// Constructs a TimeZone object on the specfied <see cref="Application" />.
		/// </summary>
		/// <param name="application">Specifies the application associated with the time zone.</param>
		/// <param name="rpITimeZone">Specifies the constructed timezone.</param>
		public TimeZone(Application application, ref IntPtr rpITimeZone)
		{
			m_application = application;
			// Keeps the native interface pointer exactly as passed in, together with its owning
			// application.
			m_pITimeZone = rpITimeZone;
		}
	}
}
