/*
 * Declares an internal enum with two change-state values, New and Modified.
 */
namespace Bentley.REST.Yarc.Constants
{
	internal enum ChangeState
	{
		New,
		Modified,
	}
}
