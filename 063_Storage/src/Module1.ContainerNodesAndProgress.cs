/*
 * Low-level helpers that work on raw 32-bit native layouts. They allocate and free fixed-size node
 * blocks for tree and list containers, and move and release small string and buffer holders. They
 * also bridge native progress callbacks to managed progress objects through GCHandle values stored
 * as 32-bit integers. Node allocators cap the count so count times node size fits in 32 bits, send
 * blocks of 4096 bytes or more to ctk and smaller ones to @new, and the free helpers pass the
 * matching node size to delete. The remaining methods track module load and unload state in shared
 * static fields, with OnModuleUnload latched so its exit work runs at most once per latch reset.
 */
using System;
using System.Diagnostics;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

internal partial class Module1
{
	/// <summary>
	/// Copies three 32-bit words from _Right into r and zeroes them in _Right, so destroying the
	/// source afterwards leaves r intact. Whatever r held is overwritten without being released;
	/// MoveAssignContainer is the variant that calls doy on r first.
	/// </summary>
	internal unsafe static std.er* MoveContainer(std.er* r, std.er* _Right)
	{
		*(int*)r = *(int*)_Right;
		*(int*)((nint)r + 4) = *(int*)((nint)_Right + 4);
		*(int*)((nint)r + 8) = *(int*)((nint)_Right + 8);
		*(int*)_Right = 0;
		*(int*)((nint)_Right + 4) = 0;
		*(int*)((nint)_Right + 8) = 0;
		return r;
	}

	internal unsafe static void DestroyContainer(std.er* r)
	{
		doy(r);
	}

	internal unsafe static void ReleaseStringHolder(aac.qp* r)
	{
		FreeOwnedBuffer((aac.qv*)r);
	}

	internal unsafe static void ClearNodeMap(std.qq* r)
	{
		dpn((std.qx*)r, (std.qy*)r);
	}

	/// <summary>
	/// Zeroes the head word and the word at offset 4 before allocating, so both hold defined
	/// values, then stores the new sentinel head from AllocateTreeHead in the first word.
	/// </summary>
	internal unsafe static std.qq* InitializeTreeHead(std.qq* r)
	{
		*(int*)r = 0;
		*(int*)((nint)r + 4) = 0;
		*(int*)r = (int)AllocateTreeHead((std.qy*)r);
		return r;
	}

	internal unsafe static void ClearSetNodes(std.qu* r)
	{
		dpn((std.qx*)r, (std.qy*)r);
	}

	/// <summary>
	/// Sets the flag byte to 1 only when ptr is non-null and stores the pointer at offset 4. A
	/// buffer already held is overwritten without being freed, unlike in SetOwnedStringPointer.
	/// </summary>
	internal unsafe static aac.qp* SetStringPointer(aac.qp* r, char* ptr)
	{
		*(sbyte*)r = (sbyte)((ptr != null) ? 1 : 0);
		*(int*)((nint)r + 4) = (int)ptr;
		return r;
	}

	/// <summary>
	/// Returns the pointer word at offset 4 whether or not the ownership flag is set.
	/// </summary>
	internal unsafe static char* GetStringPointer(aac.qv* r)
	{
		return (char*)(*(int*)((nint)r + 4));
	}

	internal unsafe static void ResetStringBuffer(aac.qv* r)
	{
		FreeOwnedBuffer(r);
	}

	/// <summary>
	/// Byte 0 is an ownership flag and offset 4 holds the buffer address. The buffer goes to ebp
	/// only when the flag is set and the address is non-zero, and the flag is cleared in that
	/// branch. The address is zeroed in every case, so a second call finds nothing to release.
	/// </summary>
	internal unsafe static void FreeOwnedBuffer(aac.qv* r)
	{
		if (*(byte*)r != 0)
		{
			uint num = (uint)(*(int*)((nint)r + 4));
			if (num != 0)
			{
				ebp(num);
			}
			*(sbyte*)r = 0;
		}
		*(int*)((nint)r + 4) = 0;
	}

	/// <summary>
	/// Builds a sentinel head: the links at offsets 0, 4 and 8 all point back to the node itself,
	/// and bytes 12 and 13 are set to 1. DestroyNodeTree stops on a node whose byte 13 is non-zero,
	/// so an empty tree is just this self-linked head.
	/// </summary>
	internal unsafe static std.qw* AllocateTreeHead(std.qy* _Al)
	{
		std.qw* ptr = AllocateNodes(_Al, 1u);
		*(int*)ptr = (int)ptr;
		*(int*)((nint)ptr + 4) = (int)ptr;
		*(int*)((nint)ptr + 8) = (int)ptr;
		*(sbyte*)((nint)ptr + 12) = 1;
		*(sbyte*)((nint)ptr + 13) = 1;
		return ptr;
	}

	internal unsafe static void FreeNodeArray(std.ra* r)
	{
		FreeNodeStorage((std.rb*)r);
	}

	internal unsafe static std.qw* AllocateNodes(std.qy* r, uint _Count)
	{
		if (_Count > 178956970u)
		{
			cts();
		}
		uint num = _Count * 24;
		void* ptr;
		if (num >= 4096u)
		{
			ptr = ctk(num);
		}
		else
		{
			ptr = ((num != 0) ? ((void*)@new(num)) : null);
		}
		return (std.qw*)ptr;
	}

	internal unsafe static void FreeNodeBlock(std.rc* r)
	{
		FreeNodeStorage((std.rb*)r);
	}

	/// <summary>
	/// Reads the node pointer at offset 4 and deletes it as a 24-byte block; a zero pointer is
	/// skipped.
	/// </summary>
	internal unsafe static void FreeNodeStorage(std.rb* r)
	{
		uint num = (uint)(*(int*)((nint)r + 4));
		if (num != 0)
		{
			delete(num, 24u);
		}
	}

	/// <summary>
	/// Frees every node below _Rootnode and leaves the head alone. Each pass recurses into the
	/// subtree linked at offset 8, then steps to the link at offset 0 and deletes the node just
	/// left. Recursion therefore goes down one side while the loop walks the other, and the walk
	/// ends on a node with byte 13 set, which is the sentinel.
	/// </summary>
	internal unsafe static void DestroyNodeTree(std.qx* r, std.qy* _Al, std.qw* _Rootnode)
	{
		if (*(sbyte*)((nint)_Rootnode + 13) != 0)
		{
			return;
		}
		do
		{
			DestroyNodeTree(r, _Al, (std.qw*)(*(int*)((nint)_Rootnode + 8)));
			std.qw* ptr = _Rootnode;
			_Rootnode = (std.qw*)(*(int*)_Rootnode);
			delete(ptr, 24u);
		}
		while (*(sbyte*)((nint)_Rootnode + 13) == 0);
	}

	internal unsafe static int SendMessage(HWND__* hWnd, uint Msg, uint wParam, int lParam)
	{
		return SendMessageW(hWnd, Msg, wParam, lParam);
	}

	/// <summary>
	/// Passes the 32-bit value at offset 4 of the buffer object to
	/// aaApi_DmsDataBufferGetGuidProperty, together with the property id and the index converted to
	/// int.
	/// </summary>
	internal unsafe static _GUID* GetDmsBufferGuidProperty(aac.CDmsBuffer* r, int lPropId, uint ulIdx)
	{
		return aaApi_DmsDataBufferGetGuidProperty(*(int*)((nint)r + 4), lPropId, (int)ulIdx);
	}

	internal unsafe static void ClearMapStorage(std.sg* r)
	{
		dsc((std.sy*)r, (std.te*)r);
	}

	/// <summary>
	/// progress carries a GCHandle as a raw pointer, and a null pointer yields 0. Otherwise the
	/// handle's target is cast with as to IProgressControl, and its WasCanceled result comes back
	/// as 1 or 0.
	/// </summary>
	internal unsafe static int IsProgressDialogCancelled(char* __unnamed000, int __unnamed001, int __unnamed002, void* progress)
	{
		if (!((nint)progress != 0))
		{
			return 0;
		}
		IntPtr ptr = new IntPtr(progress);
		GCHandle gCHandle = GCHandle.FromIntPtr(ptr);
		return (gCHandle.Target as Bentley.Deliverables.Common.IProgressControl).WasCanceled() ? 1 : 0;
	}

	internal unsafe static void ClearSetHead(std.sh* r)
	{
		drz((std.sw*)r, (std.tc*)r);
	}

	internal unsafe static void ClearListHead(std.si* r)
	{
		dry((std.ta*)r, (std.tb*)r);
	}

	internal unsafe static void ReleaseOwnedBuffer(aac.sk* r)
	{
		ReleaseOwnedStorage((aac.sn*)r);
	}

	/// <summary>
	/// Works on the embedded object at offset 104 of r, calling dqs and then edd on that same
	/// address in that order.
	/// </summary>
	internal unsafe static void ResetEmbeddedState(std.sl* r)
	{
		std.sl* ptr = (std.sl*)((nint)r + 104);
		dqs(ptr);
		edd((std.nt*)ptr);
	}

	/// <summary>
	/// The first 32-bit word of r is a GCHandle value; it is rebuilt into a handle and its target
	/// is cast back to the storage type. The slot must already have been filled by
	/// AllocateStorageHandle and not yet released by FreeStorageHandle.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static Bentley.Deliverables.Storage.ProjectWiseDocumentStorage GetStorageFromHandle(sm* r)
	{
		IntPtr ptr = new IntPtr(*(int*)r);
		GCHandle val = (GCHandle)ptr;
		return (Bentley.Deliverables.Storage.ProjectWiseDocumentStorage)val.Target;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static sm* SetStorageHandleTarget(sm* r, Bentley.Deliverables.Storage.ProjectWiseDocumentStorage docSystem)
	{
		IntPtr ptr = new IntPtr(*(int*)r);
		GCHandle val = (GCHandle)ptr;
		val.Target = docSystem;
		return r;
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void FreeStorageHandle(sm* r)
	{
		IntPtr ptr = new IntPtr(*(int*)r);
		GCHandle val = (GCHandle)ptr;
		val.Free();
		*(int*)r = 0;
	}

	[DebuggerStepThrough]
	[SecuritySafeCritical]
	internal unsafe static sm* AllocateStorageHandle(sm* r)
	{
		IntPtr val = (IntPtr)GCHandle.Alloc(null);
		*(int*)r = (int)val.ToPointer();
		return r;
	}

	/// <summary>
	/// Same pattern as InitializeTreeHead, but the head is a 24-byte set node from AllocateSetHead.
	/// </summary>
	internal unsafe static std.si* InitializeListHead(std.si* r)
	{
		*(int*)r = 0;
		*(int*)((nint)r + 4) = 0;
		*(int*)r = (int)AllocateSetHead((std.tb*)r);
		return r;
	}

	internal unsafe static void ClearNodeSet(std.sq* r)
	{
		drz((std.sw*)r, (std.tc*)r);
	}

	internal unsafe static void ClearVectorBuffer(std.rj* r)
	{
		drj(r);
	}

	/// <summary>
	/// Assigning to itself does nothing. Otherwise doy releases what r held before the three words
	/// are taken from _Right and zeroed there, keeping a single owner.
	/// </summary>
	internal unsafe static std.er* MoveAssignContainer(std.er* r, std.er* _Right)
	{
		if (r != _Right)
		{
			doy(r);
			*(int*)r = *(int*)_Right;
			*(int*)((nint)r + 4) = *(int*)((nint)_Right + 4);
			*(int*)((nint)r + 8) = *(int*)((nint)_Right + 8);
			*(int*)_Right = 0;
			*(int*)((nint)_Right + 4) = 0;
			*(int*)((nint)_Right + 8) = 0;
		}
		return r;
	}

	/// <summary>
	/// Passes the first word to duc only when it is non-zero.
	/// </summary>
	internal unsafe static void FreeSizedBlock(boost.ptr_container_detail.sz* r)
	{
		uint num = (uint)(*(int*)r);
		if (num != 0)
		{
			duc(num);
		}
	}

	/// <summary>
	/// Calls dlx on r first, then picks the source characters. A capacity word at offset 20 of 8 or
	/// more means the text is at the pointer stored in the first word; otherwise it sits inline at
	/// the start of the block. The length at offset 16 and the word at offset 60 of r are passed to
	/// dro with it.
	/// </summary>
	internal unsafe static void AssignStringFrom(std.np* r, AssignableBlock* _Newstr)
	{
		dlx(r);
		uint _Myres = (uint)(*(int*)((nint)_Newstr + 16));
		char* newStr = (char*)_Newstr;
		if ((uint)(*(int*)((nint)_Newstr + 20)) >= 8u)
		{
			newStr = (char*)(*(int*)_Newstr);
		}
		dro(r, newStr, _Myres, *(int*)((nint)r + 60));
	}

	/// <summary>
	/// Follows the same rules as FreeOwnedBuffer: ebp runs only for a flagged, non-zero buffer, the
	/// flag is cleared, and the address is always zeroed.
	/// </summary>
	internal unsafe static void ReleaseOwnedStorage(aac.sn* r)
	{
		if (*(byte*)r != 0)
		{
			uint num = (uint)(*(int*)((nint)r + 4));
			if (num != 0)
			{
				ebp(num);
			}
			*(sbyte*)r = 0;
		}
		*(int*)((nint)r + 4) = 0;
	}

	internal unsafe static void DestroyMapBuffer(std.tf* r)
	{
		FreeIndexBuffer(r);
	}

	internal unsafe static void InsertRangeStub(std.rj* r, _AADOC_ITEM* _First, _AADOC_ITEM* _Last)
	{
	}

	internal unsafe static void InitializeTreeStorage(std.st* r)
	{
		*(int*)r = (int)AllocateLookupHead((std.te*)r);
	}

	/// <summary>
	/// Gives dsh the head stored in the first word, then deletes the head itself as a 12-byte node.
	/// </summary>
	internal unsafe static void FreeIndexBuffer(std.tf* r)
	{
		dsh((std.th*)r, *(int*)r);
		delete(*(int*)r, 12u);
	}

	/// <summary>
	/// The head is one 12-byte node whose links at offsets 0 and 4 point to itself, forming an
	/// empty circular list; its address is stored in the first word of r.
	/// </summary>
	internal unsafe static void AllocateIndexBuffer(std.tf* r)
	{
		std.ti* ptr = AllocateIndexNodes((std.th*)r, 1u);
		*(int*)ptr = (int)ptr;
		*(int*)((nint)ptr + 4) = (int)ptr;
		*(int*)r = (int)ptr;
	}

	/// <summary>
	/// Same allocation rules as AllocateNodes, for 12-byte nodes; 357913941 × 12 = 4294967292 is
	/// the largest size that fits in 32 bits.
	/// </summary>
	internal unsafe static std.ti* AllocateIndexNodes(std.th* r, uint _Count)
	{
		if (_Count > 357913941u)
		{
			cts();
		}
		uint num = _Count * 12;
		void* ptr;
		if (num >= 4096u)
		{
			ptr = ctk(num);
		}
		else
		{
			ptr = ((num != 0) ? ((void*)@new(num)) : null);
		}
		return (std.ti*)ptr;
	}

	/// <summary>
	/// Uses the same inline-or-heap rule as AssignStringFrom, where a capacity of 8 or more at
	/// offset 20 selects the pointer in the first word. The length at offset 16 goes to dta, and
	/// dta's result is returned.
	/// </summary>
	internal unsafe static std.nr* ToStringCopy(std.nr* _Ostr, AssignableBlock* _Str)
	{
		uint num = (uint)(*(int*)((nint)_Str + 16));
		char* text = (char*)_Str;
		if ((uint)(*(int*)((nint)_Str + 20)) >= 8u)
		{
			text = (char*)(*(int*)_Str);
		}
		return dta(_Ostr, text, num);
	}

	/// <summary>
	/// Same self-linked sentinel as AllocateTreeHead, built from a 24-byte set node.
	/// </summary>
	internal unsafe static std.tl* AllocateSetHead(std.tb* _Al)
	{
		std.tl* ptr = AllocateSetNodes(_Al, 1u);
		*(int*)ptr = (int)ptr;
		*(int*)((nint)ptr + 4) = (int)ptr;
		*(int*)((nint)ptr + 8) = (int)ptr;
		*(sbyte*)((nint)ptr + 12) = 1;
		*(sbyte*)((nint)ptr + 13) = 1;
		return ptr;
	}

	/// <summary>
	/// Same sentinel shape, built from a 48-byte map node.
	/// </summary>
	internal unsafe static std.sv* AllocateMapHead(std.tc* _Al)
	{
		std.sv* ptr = AllocateMapNodes(_Al, 1u);
		*(int*)ptr = (int)ptr;
		*(int*)((nint)ptr + 4) = (int)ptr;
		*(int*)((nint)ptr + 8) = (int)ptr;
		*(sbyte*)((nint)ptr + 12) = 1;
		*(sbyte*)((nint)ptr + 13) = 1;
		return ptr;
	}

	/// <summary>
	/// Same sentinel shape, built from a 20-byte lookup node.
	/// </summary>
	internal unsafe static std.sx* AllocateLookupHead(std.te* _Al)
	{
		std.sx* ptr = AllocateLookupNodes(_Al, 1u);
		*(int*)ptr = (int)ptr;
		*(int*)((nint)ptr + 4) = (int)ptr;
		*(int*)((nint)ptr + 8) = (int)ptr;
		*(sbyte*)((nint)ptr + 12) = 1;
		*(sbyte*)((nint)ptr + 13) = 1;
		return ptr;
	}

	internal unsafe static void FreeBlockListStorage(std.tm* r)
	{
		FreeIndexNodes((std.tq*)r);
	}

	internal unsafe static void FreeNodeListStorage(std.tn* r)
	{
		FreeSetNodes((std.to*)r);
	}

	/// <summary>
	/// Allocates 24-byte nodes with the same limit and size split as AllocateNodes.
	/// </summary>
	internal unsafe static std.tl* AllocateSetNodes(std.tb* r, uint _Count)
	{
		if (_Count > 178956970u)
		{
			cts();
		}
		uint num = _Count * 24;
		void* ptr;
		if (num >= 4096u)
		{
			ptr = ctk(num);
		}
		else
		{
			ptr = ((num != 0) ? ((void*)@new(num)) : null);
		}
		return (std.tl*)ptr;
	}

	internal unsafe static std.sv* AllocateMapNodes(std.tc* r, uint _Count)
	{
		if (_Count > 89478485u)
		{
			cts();
		}
		uint num = _Count * 48;
		void* ptr;
		if (num >= 4096u)
		{
			ptr = ctk(num);
		}
		else
		{
			ptr = ((num != 0) ? ((void*)@new(num)) : null);
		}
		return (std.sv*)ptr;
	}

	/// <summary>
	/// Capacity is end-of-storage minus begin (offsets 8 and 0) divided by 8. The result is 1.5
	/// times the capacity, or _Newsize if that is larger: capacity 10 gives 15, and a request for
	/// 20 returns 20. When adding half the capacity would pass 536870911, the most 8-byte elements
	/// that fit in 32 bits, _Newsize is returned unchanged.
	/// </summary>
	internal unsafe static uint CalculateVectorGrowth(std.rj* r, uint _Newsize)
	{
		uint num = (uint)((*(int*)((nint)r + 8) - *(int*)r) >> 3);
		if (num > 536870911u - (num >> 1))
		{
			return _Newsize;
		}
		uint num2 = (num >> 1) + num;
		uint result;
		if (num2 < _Newsize)
		{
			result = _Newsize;
		}
		else
		{
			result = num2;
		}
		return result;
	}

	/// <summary>
	/// Allocates 8-byte elements; 536870911 × 8 = 4294967288 is the largest size that fits.
	/// </summary>
	internal unsafe static _AADOC_ITEM* AllocatePointerArray(std.td* r, uint _Count)
	{
		if (_Count > 536870911u)
		{
			cts();
		}
		uint num = _Count * 8;
		void* ptr;
		if (num >= 4096u)
		{
			ptr = ctk(num);
		}
		else
		{
			ptr = ((num != 0) ? ((void*)@new(num)) : null);
		}
		return (_AADOC_ITEM*)ptr;
	}

	/// <summary>
	/// Allocates 20-byte nodes; 214748364 × 20 = 4294967280 is the largest size that fits.
	/// </summary>
	internal unsafe static std.sx* AllocateLookupNodes(std.te* r, uint _Count)
	{
		if (_Count > 214748364u)
		{
			cts();
		}
		uint num = _Count * 20;
		void* ptr;
		if (num >= 4096u)
		{
			ptr = ctk(num);
		}
		else
		{
			ptr = ((num != 0) ? ((void*)@new(num)) : null);
		}
		return (std.sx*)ptr;
	}

	internal unsafe static void FreeNodeBufferOwner(std.tp* r)
	{
		FreeSetNodes((std.to*)r);
	}

	/// <summary>
	/// Deletes the pointer at offset 4 as a 12-byte node when it is non-zero.
	/// </summary>
	internal unsafe static void FreeIndexNodes(std.tq* r)
	{
		uint num = (uint)(*(int*)((nint)r + 4));
		if (num != 0)
		{
			delete(num, 12u);
		}
	}

	internal unsafe static void FreeSetNodes(std.to* r)
	{
		uint num = (uint)(*(int*)((nint)r + 4));
		if (num != 0)
		{
			delete(num, 24u);
		}
	}

	/// <summary>
	/// Same traversal as DestroyNodeTree, deleting 24-byte set nodes.
	/// </summary>
	internal unsafe static void DestroySetTree(std.ta* r, std.tb* _Al, std.tl* _Rootnode)
	{
		if (*(sbyte*)((nint)_Rootnode + 13) != 0)
		{
			return;
		}
		do
		{
			DestroySetTree(r, _Al, (std.tl*)(*(int*)((nint)_Rootnode + 8)));
			std.tl* ptr = _Rootnode;
			_Rootnode = (std.tl*)(*(int*)_Rootnode);
			delete(ptr, 24u);
		}
		while (*(sbyte*)((nint)_Rootnode + 13) == 0);
	}

	/// <summary>
	/// Same traversal, but each node goes to dty with the allocator instead of a direct delete.
	/// </summary>
	internal unsafe static void DestroyMapTree(std.sw* r, std.tc* _Al, std.sv* _Rootnode)
	{
		if (*(sbyte*)((nint)_Rootnode + 13) != 0)
		{
			return;
		}
		do
		{
			DestroyMapTree(r, _Al, (std.sv*)(*(int*)((nint)_Rootnode + 8)));
			std.sv* ptr = _Rootnode;
			_Rootnode = (std.sv*)(*(int*)_Rootnode);
			dty(_Al, ptr);
		}
		while (*(sbyte*)((nint)_Rootnode + 13) == 0);
	}

	/// <summary>
	/// Same traversal, deleting 20-byte lookup nodes.
	/// </summary>
	internal unsafe static void DestroyLookupTree(std.sy* r, std.te* _Al, std.sx* _Rootnode)
	{
		if (*(sbyte*)((nint)_Rootnode + 13) != 0)
		{
			return;
		}
		do
		{
			DestroyLookupTree(r, _Al, (std.sx*)(*(int*)((nint)_Rootnode + 8)));
			std.sx* ptr = _Rootnode;
			_Rootnode = (std.sx*)(*(int*)_Rootnode);
			delete(ptr, 20u);
		}
		while (*(sbyte*)((nint)_Rootnode + 13) == 0);
	}

	internal unsafe static void FreeLookupBlock(std.ua* r)
	{
		FreeLookupNodes((std.ub*)r);
	}

	internal unsafe static void FreeMapBlock(std.uc* r)
	{
		FreeMapNodes((std.tz*)r);
	}

	internal unsafe static void FreeLookupBuffer(std.ud* r)
	{
		FreeLookupNodes((std.ub*)r);
	}

	/// <summary>
	/// Deletes the pointer at offset 4 as a 48-byte node when it is non-zero.
	/// </summary>
	internal unsafe static void FreeMapNodes(std.tz* r)
	{
		uint num = (uint)(*(int*)((nint)r + 4));
		if (num != 0)
		{
			delete(num, 48u);
		}
	}

	internal unsafe static void FreeLookupNodes(std.ub* r)
	{
		uint num = (uint)(*(int*)((nint)r + 4));
		if (num != 0)
		{
			delete(num, 20u);
		}
	}

	internal unsafe static sbyte* GetOperationInfo(boost.bad_ptr_container_operation* r)
	{
		return (sbyte*)(*(int*)((nint)r + 12));
	}

	/// <summary>
	/// Builds a copy of s through eeq in the slot at the end pointer (offset 4), then advances that
	/// pointer by one 24-byte element. The caller must first confirm there is room, as
	/// AppendOrEmplaceString does.
	/// </summary>
	internal unsafe static void AppendStringElement(std.rl* r, AssignableBlock* s)
	{
		eeq((AssignableBlock*)(*(int*)((nint)r + 4)), s);
		*(int*)((nint)r + 4) = *(int*)((nint)r + 4) + 24;
	}

	/// <summary>
	/// Same 1.5× growth as CalculateVectorGrowth, for 24-byte elements with a ceiling of 178956970;
	/// for example, capacity 4 grows to 6.
	/// </summary>
	internal unsafe static uint CalculateStringVectorGrowth(std.rl* r, uint _Newsize)
	{
		uint num = (uint)((*(int*)((nint)r + 8) - *(int*)r) / 24);
		if (num > 178956970u - (num >> 1))
		{
			return _Newsize;
		}
		uint num2 = (num >> 1) + num;
		uint result;
		if (num2 < _Newsize)
		{
			result = _Newsize;
		}
		else
		{
			result = num2;
		}
		return result;
	}

	/// <summary>
	/// Allocates 24-byte elements with the same limit and size split as AllocateNodes.
	/// </summary>
	internal unsafe static AssignableBlock* AllocateStringElements(std.ul* r, uint _Count)
	{
		if (_Count > 178956970u)
		{
			cts();
		}
		uint num = _Count * 24;
		void* ptr;
		if (num >= 4096u)
		{
			ptr = ctk(num);
		}
		else
		{
			ptr = ((num != 0) ? ((void*)@new(num)) : null);
		}
		return (AssignableBlock*)ptr;
	}

	/// <summary>
	/// When the end pointer at offset 4 differs from the storage end at offset 8, there is spare
	/// room and the element is appended in place. Otherwise dus receives the end position and s.
	/// </summary>
	internal unsafe static void AppendOrEmplaceString(std.rl* r, AssignableBlock* s)
	{
		uint num = (uint)(*(int*)((nint)r + 4));
		if ((int)num != *(int*)((nint)r + 8))
		{
			AppendStringElement(r, s);
		}
		else
		{
			dus(r, num, s);
		}
	}

	internal unsafe static void ShrinkStringVector(std.rl* r)
	{
		dux(r);
	}

	internal unsafe static void DestroyLocaleFacet(boost.algorithm.detail.is_classifiedF* r)
	{
		djr((std.locale*)((nint)r + 4));
	}

	/// <summary>
	/// The IProgressIndicator helpers from here through GetProgressOwner ignore r and their
	/// arguments: getters return 0, false or null, and setters do nothing.
	/// </summary>
	internal unsafe static int GetProgressFlags(IProgressIndicator* r)
	{
		return 0;
	}

	internal unsafe static int GetProgressState(IProgressIndicator* r)
	{
		return 0;
	}

	internal unsafe static void SetProgressText(IProgressIndicator* r, char* A_1)
	{
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsProgressAborted(IProgressIndicator* r)
	{
		return false;
	}

	internal unsafe static void ResetProgress(IProgressIndicator* r)
	{
	}

	internal unsafe static int SetProgressHandle(IProgressIndicator* r, void* A_1)
	{
		return 0;
	}

	internal unsafe static void SetProgressMessage(IProgressIndicator* r, char* A_1)
	{
	}

	internal unsafe static char* GetProgressMessage(IProgressIndicator* r)
	{
		return null;
	}

	internal unsafe static void SetProgressStep(IProgressIndicator* r, int A_1)
	{
	}

	internal unsafe static int GetProgressStep(IProgressIndicator* r)
	{
		return 0;
	}

	internal unsafe static void SetProgressPercent(IProgressIndicator* r, uint A_1)
	{
	}

	internal unsafe static uint GetProgressPercent(IProgressIndicator* r)
	{
		return 0u;
	}

	internal unsafe static void SetProgressCount(IProgressIndicator* r, uint A_1)
	{
	}

	internal unsafe static void StartProgress(IProgressIndicator* r)
	{
	}

	internal unsafe static void CompleteProgress(IProgressIndicator* r)
	{
	}

	internal unsafe static void ShowProgress(IProgressIndicator* r)
	{
	}

	internal unsafe static void SetProgressTotal(IProgressIndicator* r, ulong* A_1)
	{
	}

	internal unsafe static ulong GetProgressTotal(IProgressIndicator* r, ulong* A_1)
	{
		return 0uL;
	}

	internal unsafe static void HideProgress(IProgressIndicator* r)
	{
	}

	internal unsafe static void SetProgressOwner(IProgressIndicator* r, void* A_1)
	{
	}

	internal unsafe static void* GetProgressOwner(IProgressIndicator* r)
	{
		return null;
	}

	/// <summary>
	/// Passes byteCount to dxa with the member at offset 24 and the word at offset 16. It then adds
	/// byteCount to the running 64-bit total at offset 8 and returns the new total, so 100 plus 50
	/// returns 150.
	/// </summary>
	internal unsafe static ulong AddProgressBytes(ProgressCtrlProgressIndicator* r, ulong* byteCount)
	{
		dxa((std.pf*)((nint)r + 24), *(int*)((nint)r + 16), byteCount);
		*(long*)((nint)r + 8) = *(long*)((nint)r + 8) + *(long*)byteCount;
		return (ulong)(*(long*)((nint)r + 8));
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool IsProgressCancelRequested(ProgressCtrlProgressIndicator* r)
	{
		// Returns dwz's answer for the member at offset 64 and the word at offset 16.
		return dwz((std.pe*)((nint)r + 64), *(int*)((nint)r + 16));
	}

	/// <summary>
	/// This and ClearProgressBytes only zero the total at offset 8; the members handed to dxa and
	/// dwz are left alone.
	/// </summary>
	internal unsafe static void ResetProgressBytes(ProgressCtrlProgressIndicator* r)
	{
		*(long*)((nint)r + 8) = 0L;
	}

	internal unsafe static void ClearProgressBytes(ProgressCtrlProgressIndicator* r)
	{
		*(long*)((nint)r + 8) = 0L;
	}

	internal unsafe static void ReleaseProgressFile(std.ol* r)
	{
		dnc((std.pf*)r);
	}

	internal unsafe static void ReleaseProgressStream(std.om* r)
	{
		dna((std.pe*)r);
	}

	/// <summary>
	/// param is a GCHandle value passed as a raw pointer. Its target is cast to
	/// ProjectWiseProgressControl and the 64-bit increment is forwarded to IncrementBytes.
	/// </summary>
	internal unsafe static void ReportProgressIncrement(e.__l5.uv* r, void* param, ulong* incrementBy)
	{
		IntPtr ptr = new IntPtr(param);
		GCHandle gCHandle = GCHandle.FromIntPtr(ptr);
		(gCHandle.Target as Bentley.Deliverables.Storage.ProjectWiseProgressControl).IncrementBytes(*(long*)incrementBy);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool CheckProgressCancelled(e.__l5.uu* r, void* param)
	{
		IntPtr ptr = new IntPtr(param);
		GCHandle gCHandle = GCHandle.FromIntPtr(ptr);
		return (gCHandle.Target as Bentley.Deliverables.Storage.ProjectWiseProgressControl).WasCanceled();
	}

	/// <summary>
	/// Deletes r as an 8-byte block only when _Dealloc is true; otherwise nothing happens.
	/// </summary>
	internal unsafe static void DestroyProgressControl(std.ux* r, [MarshalAs(UnmanagedType.U1)] bool _Dealloc)
	{
		if (_Dealloc)
		{
			void* ptr = r;
			delete(ptr, 8u);
		}
	}

	/// <summary>
	/// Returns the address of the inner object 4 bytes into the 8-byte block.
	/// </summary>
	internal unsafe static void* GetProgressControlPointer(std.ux* r)
	{
		return (void*)((nint)r + 4);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool CheckProgressCancelledHandle(std.ux* r, void** s)
	{
		return CheckProgressCancelled((e.__l5.uu*)((nint)r + 4), *s);
	}

	internal unsafe static void DestroyProgressBridge(std.uy* r, [MarshalAs(UnmanagedType.U1)] bool _Dealloc)
	{
		if (_Dealloc)
		{
			void* ptr = r;
			delete(ptr, 8u);
		}
	}

	internal unsafe static void* GetProgressBridgePointer(std.uy* r)
	{
		return (void*)((nint)r + 4);
	}

	/// <summary>
	/// Uses the same inner object at offset 4, dereferences s for the handle and forwards t to
	/// ReportProgressIncrement.
	/// </summary>
	internal unsafe static void ReportProgressBridgeBytes(std.uy* r, void** s, ulong* t)
	{
		ReportProgressIncrement((e.__l5.uv*)((nint)r + 4), *s, t);
	}

	/// <summary>
	/// Releases the current buffer through FreeOwnedBuffer before storing ptr, and sets the owned
	/// flag even when ptr is null; a later free skips a null address.
	/// </summary>
	internal unsafe static void SetOwnedStringPointer(aac.qv* r, char* ptr)
	{
		FreeOwnedBuffer(r);
		*(sbyte*)r = 1;
		*(int*)((nint)r + 4) = (int)ptr;
	}

	/// <summary>
	/// Stores only _Pnode; _Plist is not recorded.
	/// </summary>
	internal unsafe static std.vl* InitializeIteratorNode(std.vl* r, std.vj* _Pnode, std.vk* _Plist)
	{
		*(int*)r = (int)_Pnode;
		return r;
	}

	/// <summary>
	/// Allocates 44-byte nodes; 97612893 × 44 = 4294967292 is the largest size that fits in 32
	/// bits.
	/// </summary>
	internal unsafe static std.vj* AllocateRecordNodes(std.vm* r, uint _Count)
	{
		if (_Count > 97612893u)
		{
			cts();
		}
		uint num = _Count * 44;
		void* ptr;
		if (num >= 4096u)
		{
			ptr = ctk(num);
		}
		else
		{
			ptr = ((num != 0) ? ((void*)@new(num)) : null);
		}
		return (std.vj*)ptr;
	}

	/// <summary>
	/// Same traversal as DestroyNodeTree, with each node handed to dxz.
	/// </summary>
	internal unsafe static void DestroyRecordTree(std.vk* r, std.vm* _Al, std.vj* _Rootnode)
	{
		if (*(sbyte*)((nint)_Rootnode + 13) != 0)
		{
			return;
		}
		do
		{
			DestroyRecordTree(r, _Al, (std.vj*)(*(int*)((nint)_Rootnode + 8)));
			std.vj* ptr = _Rootnode;
			_Rootnode = (std.vj*)(*(int*)_Rootnode);
			dxz(_Al, ptr);
		}
		while (*(sbyte*)((nint)_Rootnode + 13) == 0);
	}

	internal unsafe static void FreeRecordBuffer(std.vr* r)
	{
		FreeRecordNodes((std.vq*)r);
	}

	internal unsafe static void FreeRecordNodes(std.vq* r)
	{
		uint num = (uint)(*(int*)((nint)r + 4));
		if (num != 0)
		{
			delete(num, 44u);
		}
	}

	/// <summary>
	/// Copies the first word, then builds a copy of the block at offset 4 through eeq.
	/// </summary>
	internal unsafe static std.vh* CopyRecordHandle(std.vh* r, std.vg* _Right)
	{
		*(int*)r = *(int*)_Right;
		eeq((AssignableBlock*)((nint)r + 4), (AssignableBlock*)((nint)_Right + 4));
		return r;
	}

	internal unsafe static char* wcschr(char* _String, [MarshalAs(UnmanagedType.U2)] char _C)
	{
		return eeu(_String, _C);
	}

	internal unsafe static void RegisterExitHandler()
	{
		_atexit_m((delegate*<void>)(&dyl));
	}

	internal unsafe static void ReleaseHandleBuffer(std.vx* r)
	{
		dyr(r);
	}

	internal unsafe static void ReleaseHandleStorage(std.vy* r)
	{
		edo((std.vv*)r);
	}

	internal unsafe static std.wa* SetCharValue(std.wa* r, [MarshalAs(UnmanagedType.U2)] char _Ch)
	{
		*(char*)r = _Ch;
		return r;
	}

	internal unsafe static void DestroyStreamBuffer(std.wc* r, [MarshalAs(UnmanagedType.U1)] bool _Dealloc)
	{
		if (_Dealloc)
		{
			void* ptr = r;
			delete(ptr, 8u);
		}
	}

	internal unsafe static void* GetStreamBufferPointer(std.wc* r)
	{
		return (void*)((nint)r + 4);
	}

	internal unsafe static void AssignStreamBuffer(std.wc* r, void** s)
	{
		edn((c.__l5.vu*)((nint)r + 4), *(int*)s);
	}

	internal unsafe static std.ios_base* ApplyStreamModeDefault(std.ios_base* _Iosbase)
	{
		// Passes the two fixed values to edr and returns the same pointer, so calls can be
		// chained.
		edr(_Iosbase, 2048, 3584);
		return _Iosbase;
	}

	internal unsafe static std.ios_base* ApplyStreamFlags(std.ios_base* _Iosbase)
	{
		eds(_Iosbase, 4);
		return _Iosbase;
	}

	internal unsafe static uint FormatMessage(uint dwFlags, void* lpSource, uint dwMessageId, uint dwLanguageId, char* lpBuffer, uint nSize, sbyte** Arguments)
	{
		return FormatMessageW(dwFlags, lpSource, dwMessageId, dwLanguageId, lpBuffer, nSize, Arguments);
	}

	internal static void ThrowNestedLoadException(Exception innerException, Exception nestedException)
	{
		throw new b.ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n", innerException, nestedException);
	}

	internal static void ThrowModuleLoadError(string errorMessage)
	{
		throw new b.ModuleLoadException(errorMessage);
	}

	internal static void ThrowModuleLoadError(string errorMessage, Exception innerException)
	{
		throw new b.ModuleLoadException(errorMessage, innerException);
	}

	internal static void RegisterUninitializeHandler(EventHandler handler)
	{
		b.ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
	}

	[SecuritySafeCritical]
	internal unsafe static Guid ToSystemGuid(_GUID* guid)
	{
		// Reads the fields in GUID memory order: 32 bits at offset 0, 16 bits at offsets 4 and 6,
		// then single bytes at offsets 8 through 15.
		return new Guid((uint)(*(int*)guid), *(ushort*)((nint)guid + 4), *(ushort*)((nint)guid + 6), *(byte*)((nint)guid + 8), *(byte*)((nint)guid + 9), *(byte*)((nint)guid + 10), *(byte*)((nint)guid + 11), *(byte*)((nint)guid + 12), *(byte*)((nint)guid + 13), *(byte*)((nint)guid + 14), *(byte*)((nint)guid + 15));
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool __scrt_is_safe_for_managed_code()
	{
		return __scrt_native_dllmain_reason > 1u;
	}

	[SecuritySafeCritical]
	internal unsafe static int KeepAliveCookie(void* cookie)
	{
		// cookie is not read, and the result is always 0.
		GC.KeepAlive(int.MaxValue);
		return 0;
	}

	[SecuritySafeCritical]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsNativeStartupIncomplete()
	{
		// True when dzo() returns true and crr is false, or when dzp() returns true, cry is false
		// and the native startup state is still uninitialized.
		return (dzo() && !crr) || (dzp() && !cry && __scrt_current_native_startup_state == __scrt_native_startup_state.uninitialized);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsNativeRuntimeReady()
	{
		return crp;
	}

	internal static void ResetUninitState()
	{
		// With StepIndex at zero, OnModuleUnload skips all of its work.
		StepIndex = 0;
	}

	internal static void ResetExitLatch()
	{
		// Zeroing StepCount reopens the latch that OnModuleUnload claims with
		// Interlocked.Exchange.
		StepCount = 0;
	}

	internal static void ClearPendingFlag()
	{
		IsInitialized = false;
	}

	internal static void ResetProgressState()
	{
		ProgressQuaternary = b.Progress.none;
	}

	internal static void ResetProgressCounter()
	{
		ProgressTertiary = b.Progress.none;
	}

	internal static void ResetProgressCheck()
	{
		ProgressPrimary = b.Progress.none;
	}

	internal static void ResetProgressMode()
	{
		ProgressSecondary = b.Progress.none;
	}

	[SecuritySafeCritical]
	internal unsafe static void InitializeDefaultAppDomain(b.LanguageSupport* r)
	{
		// Stores the failure message in the handle slot before calling dzs.
		SetHandleString((HandleSlot*)r, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
		dzs();
	}

	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void RegisterUnloadEvents(b.LanguageSupport* r)
	{
		// Stores the message first in the same way, then registers OnModuleUnload through the
		// ModuleUninitializer.
		SetHandleString((HandleSlot*)r, "The C++ module failed to load during registration for the unload events.\n");
		RegisterUninitializeHandler(new EventHandler(OnModuleUnload));
	}

	[SecurityCritical]
	internal static void RunAppExitCallback()
	{
		_app_exit_callback();
	}

	[SecurityCritical]
	internal unsafe static int RunExitCallbackAndCleanup(void* cookie)
	{
		// After _exit_callback, crr is cleared. _cexit runs and the native state returns to
		// uninitialized only when crv was set; crv is then cleared, so a repeat call skips _cexit.
		_exit_callback();
		crr = false;
		if (crv)
		{
			_cexit();
			__scrt_current_native_startup_state = __scrt_native_startup_state.uninitialized;
			crv = false;
		}
		cry = false;
		return 0;
	}

	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SecurityCritical]
	[PrePrepareMethod]
	internal static void OnModuleUnload(object A_0, EventArgs A_1)
	{
		// Proceeds only when StepIndex is non-zero, and only for the first caller whose
		// Interlocked.Exchange finds StepCount at 0. crs is decremented before RunAppExitCallback,
		// and eaj runs afterwards only if that decrement reached zero: 2 to 1 skips eaj, 1 to 0
		// calls it.
		if (StepIndex != 0 && Interlocked.Exchange(ref StepCount, 1) == 0)
		{
			bool num = Interlocked.Decrement(ref crs) == 0;
			RunAppExitCallback();
			if (num)
			{
				eaj();
			}
		}
	}

	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[SecurityCritical]
	[DebuggerStepThrough]
	internal unsafe static void HandleUnloadFailure(b.LanguageSupport* r, Exception innerException)
	{
		try
		{
			// Same decrement and callback as OnModuleUnload but without the latch. An Exception
			// raised there is wrapped with innerException by ThrowNestedLoadException, and a
			// non-Exception throw is wrapped with null as the nested exception.
			bool num = Interlocked.Decrement(ref crs) == 0;
			RunAppExitCallback();
			if (num)
			{
				eaj();
			}
		}
		catch (Exception nestedException)
		{
			ThrowNestedLoadException(innerException, nestedException);
		}
		catch
		{
			ThrowNestedLoadException(innerException, null);
		}
	}

	[SecurityCritical]
	internal unsafe static b.LanguageSupport* InitializeLanguageSupport(b.LanguageSupport* r)
	{
		// Fills the handle slot at the start of r through AllocateHandle; ShutdownLanguageSupport
		// releases it with FreeHandle.
		AllocateHandle((HandleSlot*)r);
		return r;
	}

	[SecurityCritical]
	internal unsafe static void ShutdownLanguageSupport(b.LanguageSupport* r)
	{
		FreeHandle((HandleSlot*)r);
	}
}
