/*
 * Chooses which end of the pipe NPInit opens; only Server sets the server flag.
 */
namespace RalsaVia.Virtualization.ICAif
{
	public enum NamedPipeServiceType : int
	{
		Client = 0x1,
		Server = 0x2
	}
}
