using System;
using System.IO;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Threading;

namespace RalsaVia.Virtualization.ICAif
{
	/// <summary>
	/// Base of every unmanaged transport object: hEndpoint is a GCHandle to the TransportChannel
	/// that carries the bytes.
	/// </summary>
	[StructLayout(LayoutKind.Sequential)]
	public struct umPacketBuilder
	{
		public IntPtr hEndpoint;
	}

	[StructLayout(LayoutKind.Sequential)]
	public struct umNamedPipe
	{
		public umPacketBuilder Base;
		public int bServer;
		public uint uPipeSize;
		public uint uTimeout;
	}

	[StructLayout(LayoutKind.Sequential)]
	public struct umBlockingNamedPipe
	{
		public umPacketBuilder Base;
		public int bServer;
		public uint uPipeSize;
		public uint uTimeout;
	}

	[StructLayout(LayoutKind.Sequential)]
	public struct umVirtualChannel
	{
		public umPacketBuilder Base;
		public IntPtr hChannel;
		public uint dwSessionID;
	}

	/// <summary>
	/// The Citrix server's virtual channel API (WFAPI, WF_CURRENT_SERVER is null).
	/// </summary>
	internal static class WFAPI
	{
		[DllImport("wfapi.dll", CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern IntPtr WFVirtualChannelOpen(IntPtr hServer, uint SessionId, string pVirtualName);

		[DllImport("wfapi.dll", SetLastError = true)]
		public static extern bool WFVirtualChannelClose(IntPtr hChannelHandle);

		[DllImport("wfapi.dll", SetLastError = true)]
		public static extern bool WFVirtualChannelRead(IntPtr hChannelHandle, uint TimeOut, byte[] Buffer, uint BufferSize, out uint pBytesRead);

		[DllImport("wfapi.dll", SetLastError = true)]
		public static extern bool WFVirtualChannelWrite(IntPtr hChannelHandle, byte[] Buffer, uint Length, out uint pBytesWritten);
	}

	/// <summary>
	/// A virtual channel handle as a stream; a read waits in slices until data comes or the
	/// channel closes.
	/// </summary>
	internal sealed class VirtualChannelStream : Stream
	{
		private IntPtr m_hChannel;

		public VirtualChannelStream(IntPtr hChannel)
		{
			m_hChannel = hChannel;
		}

		public override int Read(byte[] buffer, int offset, int count)
		{
			byte[] b = new byte[count];
			uint n = 0;
			while (n == 0) {
				IntPtr h = m_hChannel;
				if (h == IntPtr.Zero || !WFAPI.WFVirtualChannelRead(h, 500u, b, (uint)count, out n)) {
					return 0;
				}
			}
			Buffer.BlockCopy(b, 0, buffer, offset, (int)n);
			return (int)n;
		}

		public override void Write(byte[] buffer, int offset, int count)
		{
			byte[] b = new byte[count];
			Buffer.BlockCopy(buffer, offset, b, 0, count);
			uint n;
			if (m_hChannel == IntPtr.Zero || !WFAPI.WFVirtualChannelWrite(m_hChannel, b, (uint)count, out n) || n != (uint)count) {
				throw new IOException("Virtual channel write failed", Marshal.GetLastWin32Error());
			}
		}

		protected override void Dispose(bool disposing)
		{
			IntPtr h = Interlocked.Exchange(ref m_hChannel, IntPtr.Zero);
			if (h != IntPtr.Zero) {
				WFAPI.WFVirtualChannelClose(h);
			}
			base.Dispose(disposing);
		}

		public override bool CanRead { get { return true; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return true; } }
		public override long Length { get { throw new NotSupportedException(); } }
		public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
		public override void Flush() { }
		public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
		public override void SetLength(long value) { throw new NotSupportedException(); }
	}

	/// <summary>
	/// The connected end of a transport. A reader thread moves incoming bytes into a buffer, so
	/// availability can be asked without blocking; a server pipe first waits for its client there.
	/// </summary>
	internal sealed class TransportChannel
	{
		private readonly Stream m_Stream;
		private readonly NamedPipeServerStream m_Server;
		private readonly MemoryStream m_Buffer = new MemoryStream();
		private readonly object m_Lock = new object();
		private bool m_Connected;
		private bool m_Closed;
		public string ShutdownSource;

		public TransportChannel(Stream stream, bool connected)
		{
			m_Stream = stream;
			m_Server = stream as NamedPipeServerStream;
			m_Connected = connected;
			Thread t = new Thread(ReadLoop);
			t.IsBackground = true;
			t.Start();
		}

		private void ReadLoop()
		{
			byte[] b = new byte[4096];
			try {
				if (!m_Connected) {
					// An asynchronous wait, so an unused server does not hold the process at exit.
					m_Server.WaitForConnectionAsync().Wait();
					lock (m_Lock) { m_Connected = true; Monitor.PulseAll(m_Lock); }
				}
				int n;
				while ((n = m_Stream.ReadAsync(b, 0, b.Length).Result) > 0) {
					lock (m_Lock) {
						long p = m_Buffer.Position;
						m_Buffer.Seek(0, SeekOrigin.End);
						m_Buffer.Write(b, 0, n);
						m_Buffer.Position = p;
						Monitor.PulseAll(m_Lock);
					}
				}
			}
			catch {
			}
			lock (m_Lock) {
				if (ShutdownSource == null) ShutdownSource = "Remote";
				m_Closed = true;
				Monitor.PulseAll(m_Lock);
			}
		}

		public DataAvailableType Available()
		{
			lock (m_Lock) {
				if (m_Buffer.Position < m_Buffer.Length) return DataAvailableType.DataAvailable;
				return m_Closed ? DataAvailableType.RemoteShutdown : DataAvailableType.DataNotAvailable;
			}
		}

		/// <summary>
		/// Waits up to Timeout ms for data; 0 means shutdown or timeout.
		/// </summary>
		public int Read(byte[] buffer, int offset, int count, int timeout)
		{
			lock (m_Lock) {
				DateTime end = DateTime.UtcNow.AddMilliseconds(timeout);
				while (m_Buffer.Position == m_Buffer.Length && !m_Closed) {
					int left = (int)(end - DateTime.UtcNow).TotalMilliseconds;
					if (left <= 0 || !Monitor.Wait(m_Lock, left)) return 0;
				}
				int n = m_Buffer.Read(buffer, offset, count);
				if (m_Buffer.Position == m_Buffer.Length) m_Buffer.SetLength(0);
				return n;
			}
		}

		public void Write(byte[] buffer, int offset, int count, int timeout)
		{
			lock (m_Lock) {
				DateTime end = DateTime.UtcNow.AddMilliseconds(timeout);
				while (!m_Connected && !m_Closed) {
					int left = (int)(end - DateTime.UtcNow).TotalMilliseconds;
					if (left <= 0 || !Monitor.Wait(m_Lock, left)) throw new TimeoutException();
				}
				if (m_Closed) throw new IOException("The transport is shut down");
			}
			m_Stream.Write(buffer, offset, count);
			m_Stream.Flush();
		}

		public void Close()
		{
			lock (m_Lock) {
				if (ShutdownSource == null) ShutdownSource = "Local";
				m_Closed = true;
				Monitor.PulseAll(m_Lock);
			}
			m_Stream.Dispose();
		}
	}

	/// <summary>
	/// The unmanaged halves of the transports, on System.IO.Pipes and WFAPI. Statuses are Win32
	/// error numbers, 0 meaning success.
	/// </summary>
	internal static unsafe class Unmanaged
	{
		private const uint ERROR_FILE_NOT_FOUND = 2u;
		private const uint ERROR_SEM_TIMEOUT = 121u;
		private const uint ERROR_PIPE_BUSY = 231u;
		private const uint ERROR_PIPE_NOT_CONNECTED = 233u;

		public static void* @new(uint size)
		{
			byte* p = (byte*)Marshal.AllocHGlobal((int)size);
			for (uint i = 0; i < size; i++) p[i] = 0;
			return p;
		}

		public static void delete(void* p)
		{
			if (p != null) Marshal.FreeHGlobal((IntPtr)p);
		}

		public static umNamedPipe* ConstructNamedPipe(umNamedPipe* p)
		{
			*p = new umNamedPipe();
			return p;
		}

		public static umBlockingNamedPipe* ConstructBlockingNamedPipe(umBlockingNamedPipe* p)
		{
			*p = new umBlockingNamedPipe();
			return p;
		}

		public static umVirtualChannel* ConstructVirtualChannel(umVirtualChannel* p)
		{
			*p = new umVirtualChannel();
			return p;
		}

		public static uint OpenNamedPipe(umNamedPipe* p, char* name, int server, uint pipeSize, uint timeout, int flags)
		{
			p->bServer = server;
			p->uPipeSize = pipeSize;
			p->uTimeout = timeout;
			return Open(&p->Base, new string(name), server != 0, pipeSize, timeout, false);
		}

		public static uint OpenBlockingNamedPipe(umBlockingNamedPipe* p, char* name, int server, uint pipeSize, uint timeout, int flags)
		{
			p->bServer = server;
			p->uPipeSize = pipeSize;
			p->uTimeout = timeout;
			return Open(&p->Base, new string(name), server != 0, pipeSize, timeout, true);
		}

		public static uint OpenVirtualChannel(umVirtualChannel* p, sbyte* name, uint sessionID)
		{
			p->dwSessionID = sessionID;
			IntPtr h;
			try {
				h = WFAPI.WFVirtualChannelOpen(IntPtr.Zero, sessionID, new string(name));
			}
			catch (DllNotFoundException) {
				return ERROR_FILE_NOT_FOUND;
			}
			if (h == IntPtr.Zero) {
				uint e = (uint)Marshal.GetLastWin32Error();
				return e != 0 ? e : ERROR_FILE_NOT_FOUND;
			}
			p->hChannel = h;
			Attach(&p->Base, new TransportChannel(new VirtualChannelStream(h), true));
			return 0;
		}

		/// <summary>
		/// A server pipe is created at once; the blocking kind also waits for its client here. A
		/// client fails at once when no server has created the pipe.
		/// </summary>
		private static uint Open(umPacketBuilder* p, string name, bool server, uint pipeSize, uint timeout, bool blocking)
		{
			try {
				if (server) {
					NamedPipeServerStream s = new NamedPipeServerStream(name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous, (int)pipeSize, (int)pipeSize);
					if (blocking && !s.WaitForConnectionAsync().Wait((int)timeout)) {
						s.Dispose();
						return ERROR_SEM_TIMEOUT;
					}
					Attach(p, new TransportChannel(s, blocking));
				}
				else {
					if (Environment.OSVersion.Platform == PlatformID.Unix && !File.Exists(Path.Combine(Path.GetTempPath(), "CoreFxPipe_" + name))) {
						return ERROR_FILE_NOT_FOUND;
					}
					NamedPipeClientStream c = new NamedPipeClientStream(".", name, PipeDirection.InOut);
					c.Connect((int)timeout);
					Attach(p, new TransportChannel(c, true));
				}
				return 0;
			}
			catch (TimeoutException) {
				return ERROR_SEM_TIMEOUT;
			}
			catch (AggregateException) {
				return ERROR_PIPE_BUSY;
			}
			catch (Exception) {
				return ERROR_PIPE_NOT_CONNECTED;
			}
		}

		private static void Attach(umPacketBuilder* p, TransportChannel channel)
		{
			p->hEndpoint = GCHandle.ToIntPtr(GCHandle.Alloc(channel));
		}

		public static TransportChannel Channel(umPacketBuilder* p)
		{
			if (p == null || p->hEndpoint == IntPtr.Zero) return null;
			return (TransportChannel)GCHandle.FromIntPtr(p->hEndpoint).Target;
		}

		/// <summary>
		/// Closes the channel and frees the object, as the destructors of the native classes did.
		/// </summary>
		public static void Destroy(umPacketBuilder* p)
		{
			if (p == null) return;
			TransportChannel c = Channel(p);
			if (c != null) {
				GCHandle.FromIntPtr(p->hEndpoint).Free();
				p->hEndpoint = IntPtr.Zero;
				// At process exit the system closes the handles; closing a pipe that still waits
				// for its client from the finalizer then would hang the exit.
				if (!Environment.HasShutdownStarted) c.Close();
			}
			delete(p);
		}
	}
}
