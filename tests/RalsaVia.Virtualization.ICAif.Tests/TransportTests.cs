using System;
using System.Threading;
using System.Threading.Tasks;
using RalsaVia.Virtualization.ICAif;
using Xunit;

public class TransportTests
{
	static string Unique() { return "rvt" + Guid.NewGuid().ToString("N").Substring(0, 12); }

	static string ReadText(Transport t, int count)
	{
		byte[] b = new byte[count];
		int n = 0, r;
		while (n < count && (r = t.Read(b, n, count - n, 5000)) > 0) n += r;
		return System.Text.Encoding.ASCII.GetString(b, 0, n);
	}

	static void Send(Transport t, string s)
	{
		byte[] b = System.Text.Encoding.ASCII.GetBytes(s);
		t.Write(b, 0, b.Length);
	}

	[Fact]
	public void NamedPipe_RoundTripAndShutdown()
	{
		string name = Unique();
		using (NamedPipe server = new NamedPipe("  " + name + " ", NamedPipeServiceType.Server, 4096)) {
			Assert.Equal(name, server.Name());
			Assert.Equal(DataAvailableType.DataNotAvailable, server.DataAvailable);
			NamedPipe client = new NamedPipe(name, NamedPipeServiceType.Client, 4096);
			Assert.Equal(0u, client.Status());
			Send(client, "ping");
			SpinWait.SpinUntil(() => server.DataAvailable == DataAvailableType.DataAvailable, 5000);
			Assert.Equal("ping", ReadText(server, 4));
			Send(server, "pong");
			Assert.Equal("pong", ReadText(client, 4));
			client.Dispose();
			Assert.Equal("Local", client.ShutdownSource());
			SpinWait.SpinUntil(() => server.DataAvailable == DataAvailableType.RemoteShutdown, 5000);
			Assert.Equal(DataAvailableType.RemoteShutdown, server.DataAvailable);
			Assert.Equal("Remote", server.ShutdownSource());
		}
	}

	[Fact]
	public void BlockingNamedPipe_WaitsForClient_MissingPipeFails()
	{
		string name = Unique();
		Assert.Equal(2u, new NamedPipe(name, NamedPipeServiceType.Client, 4096).Status());
		Task<BlockingNamedPipe> server = Task.Run(() => new BlockingNamedPipe(name, NamedPipeServiceType.Server, 4096));
		Assert.True(SpinWait.SpinUntil(() => System.IO.File.Exists(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "CoreFxPipe_" + name)), 5000));
		using (BlockingNamedPipe client = new BlockingNamedPipe(name, NamedPipeServiceType.Client, 4096))
		using (BlockingNamedPipe s = server.Result) {
			Assert.Equal(0u, s.Status());
			Send(s, "hello");
			Assert.Equal("hello", ReadText(client, 5));
		}
	}

	[Fact]
	public void VirtualChannel_ReachesClientEndThroughServerApi()
	{
		string channel = Unique().Substring(0, 8);
		Assert.NotEqual(0u, new VirtualChannel(3, channel).Status());
		using (NamedPipe clientEnd = new NamedPipe("ICA3_" + channel, NamedPipeServiceType.Server, 4096))
		using (VirtualChannel vc = new VirtualChannel(3, " " + channel + "X"))
		{
			Assert.Equal(0u, vc.Status());
			Assert.Equal(channel, vc.Name());
			Send(vc, "query");
			Assert.Equal("query", ReadText(clientEnd, 5));
			Send(clientEnd, "answer");
			Assert.Equal("answer", ReadText(vc, 6));
			clientEnd.Dispose();
			SpinWait.SpinUntil(() => vc.DataAvailable == DataAvailableType.RemoteShutdown, 5000);
			Assert.Equal("Remote", vc.ShutdownSource());
		}
	}
}
