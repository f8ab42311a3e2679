/*
 * Names three entitlement states, numbered 0, 1 and 2 in order.
 */
namespace Autodesk.Connectivity.VaultConnect
{
	public enum EntitlementStatus
	{
		NonSubscriber,
		NotAssignedAccess,
		Entitled,
	}
}
