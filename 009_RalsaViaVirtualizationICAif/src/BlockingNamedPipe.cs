/*
 * Allocates, constructs and opens a native blocking named pipe in NPInit, and keeps its pointer in
 * the inherited umThis field. The object is released through Destroy from either Dispose or the
 * finalizer. The outcome of opening the pipe is recorded in m_dwStatus rather than thrown. Dispose
 * suppresses finalization so the finalizer does not release the native object again.
 */
using System;
using System.Runtime.InteropServices;

namespace RalsaVia.Virtualization.ICAif
{
	public enum PipeAvailableType : int
	{
		PipeError = 0x3,
		PipeTimeout = 0x2,
		PipeAvailable = 0x1
	}

	public partial class BlockingNamedPipe : Transport, IDisposable
	{
		private unsafe void* m_hChannel;
		private string m_NamedPipeName;
		private uint m_dwStatus;
		private unsafe void* m_hLock;
		private string m_ShutdownSource;

		private unsafe void NPInit(ref string Name, NamedPipeServiceType TypeOfEndpoint, uint uPipeSize)
		{
			umBlockingNamedPipe* pumBlockingNamedPipe = null;
			umBlockingNamedPipe* pMemory = (umBlockingNamedPipe*)Unmanaged.@new(1136u);
			try
			{
				if (pMemory != null) {
					pumBlockingNamedPipe = Unmanaged.ConstructBlockingNamedPipe(pMemory);
				}
			}
			catch
			{
				Unmanaged.delete(pMemory);
				throw;
			}
			// This is assigned even when the pointer is null, so a failed construction leaves
			// umThis null and m_dwStatus at 40966. If the constructor throws, the block is freed
			// and execution never reaches here.
			this.umThis = ((umPacketBuilder*)pumBlockingNamedPipe);
			if (pumBlockingNamedPipe != null) {
				Name = Name.Trim();
				uint length = (uint)Name.Length;
				// The trimmed name is capped at 260 characters, so a 300-character name keeps its
				// first 260. Through ref, the caller's variable receives the trimmed but uncapped
				// name.
				if (length > 260u) {
					length = 260u;
				}
				string pipeName = Name.Substring(0, (int)length);
				this.m_NamedPipeName = pipeName;
				char* ptr = (char*)Marshal.StringToHGlobalUni(pipeName);
				if (ptr != null) {
					int server = (TypeOfEndpoint == NamedPipeServiceType.Server ? 1 : 0);
					this.m_dwStatus = Unmanaged.OpenBlockingNamedPipe((umBlockingNamedPipe*)this.umThis, ptr, server, uPipeSize, Timeout, 0);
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

		~BlockingNamedPipe()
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
