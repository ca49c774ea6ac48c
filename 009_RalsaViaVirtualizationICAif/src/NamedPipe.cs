/*
 * Follows the same lifecycle as BlockingNamedPipe for the native object built by
 * ConstructNamedPipe. NPInit allocates and constructs that object, opens it by name and records
 * the result in m_dwStatus. Dispose and the finalizer both free it through DestroyUnmanaged. The
 * DataAvailableType values are what the inherited DataAvailable property reports.
 */
using System;
using System.Runtime.InteropServices;

namespace RalsaVia.Virtualization.ICAif
{
	public enum DataAvailableType : int
	{
		DataAvailable = 0x1,
		DataNotAvailable = 0x2,
		RemoteShutdown = 0x3
	}

	public partial class NamedPipe : Transport, IDisposable
	{
		private unsafe void* m_hChannel;
		private string m_NamedPipeName;
		private uint m_dwStatus;
		private unsafe void* m_hLock;
		private string m_ShutdownSource;

		private unsafe void NPInit(ref string Name, NamedPipeServiceType TypeOfEndpoint, uint uPipeSize)
		{
			umNamedPipe* pumNamedPipe = null;
			umNamedPipe* pMemory = (umNamedPipe*)Unmanaged.@new(1180u);
			try
			{
				if (pMemory != null) {
					pumNamedPipe = Unmanaged.ConstructNamedPipe(pMemory);
				}
			}
			catch
			{
				Unmanaged.delete(pMemory);
				throw;
			}
			this.umThis = ((umPacketBuilder*)pumNamedPipe);
			if (pumNamedPipe != null) {
				Name = Name.Trim();
				uint length = (uint)Name.Length;
				if (length > 260u) {
					length = 260u;
				}
				string pipeName = Name.Substring(0, (int)length);
				this.m_NamedPipeName = pipeName;
				// The name is copied to unmanaged UTF-16 memory only for the duration of
				// OpenNamedPipe and freed right after. If the copy yields null, the open is
				// skipped and status 40965 is recorded.
				char* ptr = (char*)Marshal.StringToHGlobalUni(pipeName);
				if (ptr != null) {
					// The native open takes an int flag: 1 for a Server endpoint, and 0 for Client
					// or any other value.
					int server = (TypeOfEndpoint == NamedPipeServiceType.Server ? 1 : 0);
					this.m_dwStatus = Unmanaged.OpenNamedPipe((umNamedPipe*)this.umThis, ptr, server, uPipeSize, Timeout, 0);
					Marshal.FreeHGlobal((IntPtr)ptr);
				}
				else
				{
					this.m_dwStatus = 40965u;
				}
			}
			else
			{
				this.m_dwStatus = 40966u;
			}
		}

		~NamedPipe()
		{
			this.Destroy();
		}

		private void Destroy()
		{
			this.DestroyUnmanaged();
		}

		public string Name()
		{
			return this.m_NamedPipeName;
		}

		public string ShutdownSource()
		{
			return this.m_ShutdownSource;
		}

		protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool t)
		{
			if (t)
			{
				this.Destroy();
			}
			else
			{
				this.Destroy();
			}
		}

		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}
	}
}
