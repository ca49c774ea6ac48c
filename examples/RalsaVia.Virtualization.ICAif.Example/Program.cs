// A named-pipe server and client in one process: the client sends a line, the server echoes it.
using System;
using System.Text;
using RalsaVia.Virtualization.ICAif;

static class Program
{
	static void Main()
	{
		string name = "RalsaVia.Example." + Environment.TickCount;
		using (NamedPipe server = new NamedPipe(name, NamedPipeServiceType.Server, 4096))
		using (NamedPipe client = new NamedPipe(name, NamedPipeServiceType.Client, 4096)) {
			Console.WriteLine("Pipe " + server.Name() + ", client status " + client.Status());
			byte[] b = Encoding.UTF8.GetBytes("hello");
			client.Write(b, 0, b.Length);
			byte[] r = new byte[16];
			int n = server.Read(r, 0, r.Length, 5000);
			server.Write(r, 0, n);
			n = client.Read(r, 0, r.Length, 5000);
			Console.WriteLine("Echo: " + Encoding.UTF8.GetString(r, 0, n) + ", server sees " + server.DataAvailable);
		}
	}
}
