/*
 * Opens a native virtual channel for a given session. VCInit allocates and constructs the native
 * object, keeps it in umThis, and opens it using an ANSI copy of the trimmed name. The result of
 * the open is stored in m_dwStatus. Dispose and the finalizer both release the channel through
 * Release, and Dispose suppresses finalization so the finalizer does not release it again.
 */
using System;
using System.Runtime.InteropServices;

namespace RalsaVia.Virtualization.ICAif
{
	public partial class VirtualChannel : Transport, IDisposable
	{
		private string m_VirtualChannelName;
		private uint m_dwStatus;
		private unsafe void* m_hLock;
		private int m_SessionID;
		private string m_ShutdownSource;

		private unsafe void VCInit(int SessionID, ref string Name)
		{
			umVirtualChannel* pumVirtualChannel = null;
			umVirtualChannel* pMemory = (umVirtualChannel*)Unmanaged.@new(624u);
			try
			{
				if (pMemory != null) {
					pumVirtualChannel = Unmanaged.ConstructVirtualChannel(pMemory);
				}
			}
			catch
			{
				Unmanaged.delete(pMemory);
				throw;
			}
			this.umThis = ((umPacketBuilder*)pumVirtualChannel);
			if (pumVirtualChannel != null) {
				this.m_SessionID = SessionID;
				Name = Name.Trim();
				uint length = (uint)Name.Length;
				// Channel names are cut to 8 characters, so " MYCHANNEL1 " trims to MYCHANNEL1 and
				// is stored and opened as MYCHANNE.
				if (length > 8u) {
					length = 8u;
				}
				string channelName = Name.Substring(0, (int)length);
				this.m_VirtualChannelName = channelName;
				sbyte* ptr = (sbyte*)Marshal.StringToHGlobalAnsi(channelName);
				if (ptr != null) {
					this.m_dwStatus = Unmanaged.OpenVirtualChannel((umVirtualChannel*)this.umThis, ptr, (uint)SessionID);
					Marshal.FreeHGlobal((IntPtr)ptr);
				}
				else
				{
					this.m_dwStatus = 40965u;
				}
			}
			else
			{
				// When construction fails, the session is reset to 0 so that SessionID() does not
				// report a session that was never opened.
				this.m_SessionID = 0;
				this.m_dwStatus = 40966u;
			}
		}

		~VirtualChannel()
		{
			this.Destroy();
		}

		private void Destroy()
		{
			this.Release();
		}

		public byte[] QueryClientData()
		{
			return new byte[1];
		}

		public string Name()
		{
			return this.m_VirtualChannelName;
		}

		public int SessionID()
		{
			return this.m_SessionID;
		}

		public string ShutdownSource()
		{
			return this.m_ShutdownSource;
		}

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool t)
		{
			this.Destroy();
		}

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}
	}
}
