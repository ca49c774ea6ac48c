using System;
using System.IO;

namespace RalsaVia.Virtualization.ICAif
{
	public partial class Transport
	{
		/// <summary>
		/// The wait, in ms, that the constructors give the native calls; Write waits as long for a
		/// server's client.
		/// </summary>
		protected const int Timeout = 1000000;

		protected unsafe DataAvailableType getDataAvailable()
		{
			TransportChannel c = Unmanaged.Channel(this.umThis);
			if (c == null) return DataAvailableType.RemoteShutdown;
			DataAvailableType t = c.Available();
			if (t == DataAvailableType.RemoteShutdown) this.OnShutdown(c.ShutdownSource);
			return t;
		}

		/// <summary>
		/// Reads what has arrived, at most count bytes, waiting up to timeout ms. 0 means the
		/// wait ran out or the transport is shut down (see DataAvailable).
		/// </summary>
		public unsafe int Read(byte[] buffer, int offset, int count, int timeout)
		{
			TransportChannel c = Unmanaged.Channel(this.umThis);
			if (c == null) return 0;
			int n = c.Read(buffer, offset, count, timeout);
			if (n == 0) this.getDataAvailable();
			return n;
		}

		public unsafe void Write(byte[] buffer, int offset, int count)
		{
			TransportChannel c = Unmanaged.Channel(this.umThis);
			if (c == null) throw new IOException("The transport is not open");
			c.Write(buffer, offset, count, Timeout);
		}

		/// <summary>
		/// Closes and frees the native object; the shared part of both pipes' DestroyUnmanaged and
		/// VirtualChannel's Destroy.
		/// </summary>
		protected unsafe void Release()
		{
			TransportChannel c = Unmanaged.Channel(this.umThis);
			Unmanaged.Destroy(this.umThis);
			this.umThis = null;
			if (c != null) this.OnShutdown(c.ShutdownSource);
		}

		/// <summary>
		/// Source is "Remote" when the other end closed, "Local" when this end did.
		/// </summary>
		protected virtual void OnShutdown(string source)
		{
		}
	}
}
