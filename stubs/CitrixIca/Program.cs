// Stands in for the two Citrix host ends of RalsaVia.Virtualization.Citrix.Client: the ICA virtual
// driver in the ICA client, which serves the named pipe, and the agent in the Citrix session,
// which answers each request. The stand-in session shows one window, its desktop (handle 65552,
// the size given on the command line, 1024x768 by default); no window information is found at
// any point.
// Usage: CitrixIca.exe [pipe name] [width] [height]
using System;
using System.Drawing;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using RalsaVia.Virtualization.ICAif;

namespace CitrixIca
{
	public static class Program
	{
		public const int DesktopWindow = 65552;
		const int WindowInformationFromPoint = 1;
		const int WindowRectangle = 2;

		public static int Main(string[] args)
		{
			string name = args.Length > 0 ? args[0] : "RalsaVia.Virtualization";
			Size desktop = new Size(args.Length > 2 ? int.Parse(args[1]) : 1024, args.Length > 2 ? int.Parse(args[2]) : 768);
			Console.WriteLine("Serving pipe " + name);
			while (Serve(name, desktop)) { }
			return 1;
		}

		/// <summary>
		/// Serves one client until it leaves; False when the pipe could not be created.
		/// </summary>
		public static bool Serve(string name, Size desktop)
		{
			using (BlockingNamedPipe p = new BlockingNamedPipe(name, NamedPipeServiceType.Server, 65536)) {
				// 121: no client came within the pipe's wait; serve again.
				if (p.Status() != 0) return p.Status() == 121;
				BinaryFormatter f = new BinaryFormatter();
				byte[] h;
				while ((h = ReadBytes(p, 12)) != null) {
					byte[] payload = ReadBytes(p, BitConverter.ToInt32(h, 0));
					if (payload == null) break;
					object[] a = (object[])f.Deserialize(new MemoryStream(payload));
					object result = null;
					if (BitConverter.ToInt32(h, 4) == WindowRectangle && Convert.ToInt32(a[0]) == DesktopWindow) {
						result = new Rectangle(Point.Empty, desktop);
					}
					MemoryStream ms = new MemoryStream();
					if (result != null) f.Serialize(ms, result);
					byte[] answer = new byte[12 + ms.Length];
					BitConverter.GetBytes((int)ms.Length).CopyTo(answer, 0);
					Array.Copy(h, 4, answer, 4, 4);
					BitConverter.GetBytes(result != null ? 1 : 0).CopyTo(answer, 8);
					ms.ToArray().CopyTo(answer, 12);
					p.Write(answer, 0, answer.Length);
				}
			}
			return true;
		}

		static byte[] ReadBytes(Transport p, int count)
		{
			byte[] b = new byte[count];
			for (int n = 0; n < count; ) {
				int r = p.Read(b, n, count - n, int.MaxValue);
				if (r == 0) return null;
				n += r;
			}
			return b;
		}
	}
}
