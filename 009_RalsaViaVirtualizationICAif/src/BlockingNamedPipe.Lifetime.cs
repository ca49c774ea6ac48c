namespace RalsaVia.Virtualization.ICAif
{
	public partial class BlockingNamedPipe
	{
		public BlockingNamedPipe(string Name, NamedPipeServiceType TypeOfEndpoint, uint uPipeSize)
		{
			this.NPInit(ref Name, TypeOfEndpoint, uPipeSize);
		}

		/// <summary>
		/// 0 once open; 40965 or 40966 from NPInit, else the Win32 error of the open.
		/// </summary>
		public uint Status()
		{
			return this.m_dwStatus;
		}

		private void DestroyUnmanaged()
		{
			this.Release();
		}

		protected override void OnShutdown(string source)
		{
			if (this.m_ShutdownSource == null) this.m_ShutdownSource = source;
		}
	}
}
