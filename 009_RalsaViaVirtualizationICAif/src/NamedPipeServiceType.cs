namespace RalsaVia.Virtualization.ICAif
{
	/// <summary>
	/// Only Server changes the flag sent to native code. Client maps to 0.
	/// </summary>
	public enum NamedPipeServiceType : int
	{
		Client = (int)(0x1u),
		Server = (int)(0x2u)
	}
}
