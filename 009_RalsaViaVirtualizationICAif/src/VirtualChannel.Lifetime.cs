namespace RalsaVia.Virtualization.ICAif
{
	public partial class VirtualChannel
	{
		/// <summary>
		/// SessionID -1 is the current session (WF_CURRENT_SESSION).
		/// </summary>
		public VirtualChannel(int SessionID, string Name)
		{
			this.VCInit(SessionID, ref Name);
		}

		/// <summary>
		/// 0 once open; 40965 or 40966 from VCInit, else the error of WFVirtualChannelOpen.
		/// </summary>
		public uint Status()
		{
			return this.m_dwStatus;
		}

		protected override void OnShutdown(string source)
		{
			if (this.m_ShutdownSource == null) this.m_ShutdownSource = source;
		}
	}
}
