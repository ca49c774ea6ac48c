/*
 * Base for the pipe and channel wrappers, which store their native object in umThis.
 */
namespace RalsaVia.Virtualization.ICAif
{
	public partial class Transport
	{
		protected unsafe umPacketBuilder* umThis;

		public DataAvailableType DataAvailable
		{
			get
			{
				return this.getDataAvailable();
			}
		}
	}
}
