/*
 * Hidden from COM; handles one sheet-set persist object, returning a flag.
 */
using System.Runtime.InteropServices;

namespace ODMAManagedArx 
{
	[ComVisible(false)]
	interface IPersistProcessor
	{
		bool ProcessPersist(Interop.ACSMCOMPONENTS19Lib.IAcSmPersist pPersist);
	}
}
