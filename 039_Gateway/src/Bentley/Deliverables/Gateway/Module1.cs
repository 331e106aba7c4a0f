/*
 * Allocates, destroys, resizes and tears down native containers that hold the gateway's record
 * types, working on raw memory through fixed byte offsets. Array-like containers keep a begin
 * pointer in their first word, an end pointer at offset 4 and a limit pointer at offset 8; _Resize
 * reads all three and either runs a per-element cleanup over the trimmed tail or hands growth to a
 * helper chosen by that limit. Node containers keep a head node in their first word and a count at
 * offset 4; _Buynode0 builds that head with its three links pointing to itself and byte 13 set to
 * 1, and _Tidy and _Tidy_blocks stop walking whenever they reach a node with that byte set. The
 * _Allocate_slots overloads differ only in element size and count limit, and the two _Copy_to_
 * methods turn native attachment ranges into managed arrays one cdc call at a time.
 */
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Gateway.DocumentPackagesTypes;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using System.Collections.Generic;

namespace Bentley.Deliverables.Gateway
{
    internal unsafe partial class Module1 {
        /// <summary>
        /// Reserves raw, uninitialised room for _Count elements of 32 bytes each; no constructor
        /// runs, and _Al is not read, only used to pick this overload.
        /// </summary>
        internal static ForwardedResponsesConsolidationInfo* _Allocate_slots(std.wc* _Al, uint _Count) {
            // The limit is the largest count whose byte size still fits in a uint: 134217727 * 32
            // = 4294967264, while 134217728 * 32 would reach 2^32; larger counts go to bmt before
            // the multiplication.
            if (_Count > 134217727u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 32u;
            void* _Ptr;
            // Requests of 4096 bytes or more go to bml, smaller ones to @new; for example 127
            // slots is 4064 bytes and uses @new, while 128 slots is exactly 4096 and uses bml,
            // since the test is inclusive.
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                // A zero count produces zero bytes and returns null without calling either
                // allocator, so callers must accept a null block for an empty request.
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (ForwardedResponsesConsolidationInfo*)_Ptr;
        }
        
        /// <summary>
        /// Returns the same address viewed as the other pointer type; nothing is read or written.
        /// </summary>
        internal static std.wd* _Assign_ptr(std.si* _Val) {
            return (std.wd*)_Val;
        }
        
        internal static CopiedResponse* _Allocate_slots(std.wd* _Al, uint _Count) {
            if (_Count > 153391689u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 28u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (CopiedResponse*)_Ptr;
        }
        
        internal static RelatedVersion* _Allocate_slots(std.we* _Al, uint _Count) {
            if (_Count > 41297762u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 104u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (RelatedVersion*)_Ptr;
        }
        
        /// <summary>
        /// Exchanges only the first two 32-bit words of the two objects; any bytes beyond the first
        /// eight are left where they were.
        /// </summary>
        internal static void _Swap_val(std.kk* _Scary, std.kk* _Right) {
            int* _Left_words = (int*)_Scary;
            int* _Right_words = (int*)_Right;
            int _Oldproxy = _Left_words[0];
            _Left_words[0] = _Right_words[0];
            _Right_words[0] = _Oldproxy;
            int _Oldalloc = _Left_words[1];
            _Left_words[1] = _Right_words[1];
            _Right_words[1] = _Oldalloc;
        }
        
        /// <summary>
        /// cnw runs on _Scary before the swap, so afterwards _Scary holds the two words _Right had
        /// and _Right holds whatever cnw left in _Scary; reversing the order would hand _Right's
        /// old words to cnw instead.
        /// </summary>
        internal static void _Init_val(std.kk* _Scary, std.kk* _Right, std._Equal_allocators _Alset) {
            cnw(_Scary);
            _Swap_val(_Scary, _Right);
        }
        
        internal static ViewColumnTemplate* _Allocate_slots(std.wm* _Al, uint _Count) {
            if (_Count > 42949672u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 100u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (ViewColumnTemplate*)_Ptr;
        }
        
        /// <summary>
        /// Reinterprets the container address as the allocator type that the matching
        /// _Allocate_slots overload below expects.
        /// </summary>
        internal static std.wn* _Assign_ptr(std.sk* _Val) {
            return (std.wn*)_Val;
        }
        
        internal static std.np* _Allocate_slots(std.wn* _Al, uint _Count) {
            if (_Count > 536870911u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 8u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (std.np*)_Ptr;
        }
        
        internal static std.wp* _Assign_ptr(std.sm* _Val) {
            return (std.wp*)_Val;
        }
        
        /// <summary>
        /// Runs ccg on each Purpose in the half-open range [_First, _Last), one element at a time;
        /// the storage itself is not released here, and an empty range (_First == _Last) makes no
        /// call.
        /// </summary>
        internal static void _Destroy_range(std.sm* _Scary, Purpose* _First, Purpose* _Last) {
            Purpose* _Next;
            {
                _Next = _First;
                if (_First != _Last) {
                    do {
                        ccg(_Next);
                        _Next += 1;
                    } while (_Next != _Last);
                }
            }
        }
        
        internal static Purpose* _Allocate_slots(std.wp* _Al, uint _Count) {
            if (_Count > 48806446u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 88u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (Purpose*)_Ptr;
        }
        
        internal static std.wr* _Assign_ptr(std.sn* _Val) {
            return (std.wr*)_Val;
        }
        
        /// <summary>
        /// Runs dpz on each NotificationTemplate in [_First, _Last); the do-while sits behind the
        /// inequality test so an empty range makes no call.
        /// </summary>
        internal static void _Destroy_range(std.sn* _Scary, NotificationTemplate* _First, NotificationTemplate* _Last) {
            NotificationTemplate* _Next;
            {
                _Next = _First;
                if (_First != _Last) {
                    do {
                        dpz(_Next);
                        ++_Next;
                    } while (_Next != _Last);
                }
            }
        }
        
        internal static NotificationTemplate* _Allocate_slots(std.wr* _Al, uint _Count) {
            if (_Count > 33554431u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 128u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (NotificationTemplate*)_Ptr;
        }
        
        /// <summary>
        /// Stores a fresh self-linked head from _Buynode0 in the first word of the container, the
        /// word the tree walkers read the head from, so an empty tree is ready at once.
        /// </summary>
        internal static void _Alloc_sentinel(std.sv* _Scary) {
            *(std.uk**)_Scary = _Buynode0((std.xa*)_Scary);
        }
        
        /// <summary>
        /// Runs cfs on each ResponseAdditionalReview in [_First, _Last), walking forward one
        /// element at a time; with equal pointers nothing is touched.
        /// </summary>
        internal static void _Destroy_range(std.sz* _Scary, ResponseAdditionalReview* _First, ResponseAdditionalReview* _Last) {
            ResponseAdditionalReview* _Next;
            {
                _Next = _First;
                if (_First != _Last) {
                    do {
                        cfs(_Next);
                        ++_Next;
                    } while (_Next != _Last);
                }
            }
        }
        
        internal static ResponseAdditionalReview* _Allocate_slots(std.xe* _Al, uint _Count) {
            if (_Count > 21913098u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 196u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (ResponseAdditionalReview*)_Ptr;
        }
        
        internal static ResponseType* _Allocate_slots(std.xf* _Al, uint _Count) {
            if (_Count > 59652323u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 72u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (ResponseType*)_Ptr;
        }
        
        /// <summary>
        /// Same 8-byte scheme and limit as the std.np overload; only the returned pointer type
        /// differs.
        /// </summary>
        internal static std.ns* _Allocate_slots(std.xg* _Al, uint _Count) {
            if (_Count > 536870911u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 8u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (std.ns*)_Ptr;
        }
        
        internal static TrFolder* _Allocate_slots(std.xh* _Al, uint _Count) {
            if (_Count > 76695844u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 56u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (TrFolder*)_Ptr;
        }
        
        /// <summary>
        /// Same 8-byte scheme again, returning std.mz slots, which the _Resize and _Tidy code walks
        /// with a stride of 8 bytes.
        /// </summary>
        internal static std.mz* _Allocate_slots(std.xi* _Al, uint _Count) {
            if (_Count > 536870911u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 8u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (std.mz*)_Ptr;
        }
        
        internal static std.xk* _Assign_ptr(std.tf* _Val) {
            return (std.xk*)_Val;
        }
        
        /// <summary>
        /// Same 8-byte scheme for std.nt, the element type whose second word _Resize(std.tf) passes
        /// to dzu when trimming.
        /// </summary>
        internal static std.nt* _Allocate_slots(std.xk* _Al, uint _Count) {
            if (_Count > 536870911u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 8u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (std.nt*)_Ptr;
        }
        
        internal static RFICustomAttribute* _Allocate_slots(std.xl* _Al, uint _Count) {
            if (_Count > 24403223u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 176u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (RFICustomAttribute*)_Ptr;
        }
        
        internal static TrRecipient* _Allocate_slots(std.xo* _Al, uint _Count) {
            if (_Count > 14316557u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 300u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (TrRecipient*)_Ptr;
        }
        
        internal static std.xp* _Assign_ptr(std.tp* _Val) {
            return (std.xp*)_Val;
        }
        
        /// <summary>
        /// Runs cap on each ExternalUser in [_First, _Last); _Scary is not read, only used to pick
        /// this overload.
        /// </summary>
        internal static void _Destroy_range(std.tp* _Scary, ExternalUser* _First, ExternalUser* _Last) {
            ExternalUser* _Next;
            {
                _Next = _First;
                if (_First != _Last) {
                    do {
                        cap(_Next);
                        _Next += 1;
                    } while (_Next != _Last);
                }
            }
        }
        
        internal static ExternalUser* _Allocate_slots(std.xp* _Al, uint _Count) {
            if (_Count > 19884107u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 216u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (ExternalUser*)_Ptr;
        }
        
        internal static OrganizationMember_t* _Allocate_slots(std.xq* _Al, uint _Count) {
            if (_Count > 89478485u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 48u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (OrganizationMember_t*)_Ptr;
        }
        
        /// <summary>
        /// Runs cas on each PWValueListEntry in [_First, _Last); pointers must come from the same
        /// block, or the loop never meets _Last.
        /// </summary>
        internal static void _Destroy_range(std.tq* _Scary, PWValueListEntry* _First, PWValueListEntry* _Last) {
            PWValueListEntry* _Next;
            {
                _Next = _First;
                if (_First != _Last) {
                    do {
                        cas(_Next);
                        ++_Next;
                    } while (_Next != _Last);
                }
            }
        }
        
        internal static PWValueListEntry* _Allocate_slots(std.xr* _Al, uint _Count) {
            if (_Count > 59652323u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 72u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (PWValueListEntry*)_Ptr;
        }
        
        internal static _GUID* _Allocate_slots(std.xs* _Al, uint _Count) {
            if (_Count > 268435455u) {
                bmt();
            }

            uint _Size_in_bytes = _Count * 16u;
            void* _Ptr;
            if (_Size_in_bytes >= 4096u) {
                _Ptr = bml(_Size_in_bytes);
            } else {
                if (_Size_in_bytes == 0u) {
                    _Ptr = null;
                } else {
                    _Ptr = @new(_Size_in_bytes);
                }
            }

            return (_GUID*)_Ptr;
        }
        
        /// <summary>
        /// Writes the node pointer into the first word of _Left and returns _Left itself, so the
        /// caller gets back the iterator it passed in, now pointing at _Pnode.
        /// </summary>
        internal static std.xw* _Make_iter(std.xw* _Left, std.yb* _Pnode, std.ya* _Plist) {
            *(std.yb**)_Left = _Pnode;
            return _Left;
        }
        
        internal static std.yi* _Assign_ptr(std.tx* _Val) {
            return (std.yi*)_Val;
        }
        
        /// <summary>
        /// The body is empty, so no element of the range is visited for any pair of pointers.
        /// </summary>
        internal static void _Destroy_range(std.tx* _Scary, std.tw* _First, std.tw* _Last) {
        }
        
        /// <summary>
        /// Empties a node tree whose head sits in the first word of _Scary: each subtree under the
        /// head's offset-4 link is released, then the head's three links are pointed back at the
        /// head and the count at offset 4 of _Scary is zeroed, which is the same shape _Buynode0
        /// gives a new head.
        /// </summary>
        internal static void _Tidy(std.rr* _Scary) {
            std.yj* _Rmnode;
            std.yj* _Head;
            _Head = *(std.yj**)_Scary;
            // The walk starts at the head's offset-4 link and stops at the first node whose byte
            // 13 is nonzero; an empty tree links there to the head itself, whose byte 13 is 1, so
            // the loop body never runs.
            for (std.yj* _Pnext = *(std.yj**)((byte*)_Head + 4); *((sbyte*)_Pnext + 13) == 0; ) {
                // The subtree under offset 8 is cleared recursively, while the offset-0 side is
                // followed by this loop, so recursion depth grows only along offset-8 links.
                _Tidy_blocks((std.vd*)_Scary, (std.ve*)_Scary, *(std.yj**)((byte*)_Pnext + 8));
                _Rmnode = _Pnext;
                // The next pointer is read before doe releases the node, since the node's memory
                // must not be read after that call.
                _Pnext = *(std.yj**)_Pnext;
                doe((std.ve*)_Scary, _Rmnode);
            }

            *(std.yj**)((byte*)_Head + 4) = _Head;
            *(std.yj**)_Head = _Head;
            *(std.yj**)((byte*)_Head + 8) = _Head;
            *(int*)((byte*)_Scary + 4) = 0;
        }
        
        /// <summary>
        /// Same teardown as the std.rr overload for std.yk nodes, releasing each through dof and
        /// then restoring the self-linked head and a zero count.
        /// </summary>
        internal static void _Tidy(std.rs* _Scary) {
            std.yk* _Rmnode;
            std.yk* _Head;
            _Head = *(std.yk**)_Scary;
            for (std.yk* _Pnext = *(std.yk**)((byte*)_Head + 4); *((sbyte*)_Pnext + 13) == 0; ) {
                _Tidy_blocks((std.vg*)_Scary, (std.vh*)_Scary, *(std.yk**)((byte*)_Pnext + 8));
                _Rmnode = _Pnext;
                _Pnext = *(std.yk**)_Pnext;
                dof((std.vh*)_Scary, _Rmnode);
            }

            *(std.yk**)((byte*)_Head + 4) = _Head;
            *(std.yk**)_Head = _Head;
            *(std.yk**)((byte*)_Head + 8) = _Head;
            *(int*)((byte*)_Scary + 4) = 0;
        }
        
        /// <summary>
        /// Hands the whole tree, starting at the head's offset-4 link, to _Tidy_blocks in one call
        /// instead of walking the top level here, then restores the self-linked head and zeroes the
        /// count at offset 4.
        /// </summary>
        internal static void _Tidy(std.ry* _Scary) {
            std.yl* _Head = *(std.yl**)_Scary;
            _Tidy_blocks((std.vq*)_Scary, (std.vr*)_Scary, *(std.yl**)((byte*)_Head + 4));
            *(std.yl**)((byte*)_Head + 4) = _Head;
            *(std.yl**)_Head = _Head;
            *(std.yl**)((byte*)_Head + 8) = _Head;
            *(int*)((byte*)_Scary + 4) = 0;
        }
        
        /// <summary>
        /// Returns the pointer stored in the first word of the iterator, read directly from memory.
        /// </summary>
        internal static char* _Unchecked(std.gh* _It, int _Off) {
            return *(char**)_It;
        }
        
        /// <summary>
        /// Builds a managed array from a native range whose begin and end are 32-bit values at
        /// offsets 0 and 4 of native; each element is 8 bytes apart and is turned into a
        /// PWRFIAttachment by cdc.
        /// </summary>
        internal static Bentley.Deliverables.Gateway.TransmittalTypes.PWRFIAttachment[] _Copy_to_RFIAttachments_Val(DataCommunication* comp, RFIAttachments* native) {
            List<PWRFIAttachment> collection = new List<PWRFIAttachment>();
            // For example, a begin of 1000 and an end of 1024 makes three cdc calls with 1000,
            // 1008 and 1016; equal begin and end return an empty array.
            for (int it = *(int*)native; it != *(int*)((byte*)native + 4); it = it + 8) {
                collection.Add(cdc(comp, it));
            }

            return collection.ToArray();
        }

        /// <summary>
        /// Same walk as the RFI copy with the same 8-byte stride, collecting cdc results as
        /// PWResponseAttachment; the list is converted to an array only after the whole range is
        /// read.
        /// </summary>
        internal static Bentley.Deliverables.Gateway.TransmittalTypes.PWResponseAttachment[] _Copy_to_ResponseAttachments_Val(DataCommunication* comp, ResponseAttachments* native) {
            List<PWResponseAttachment> collection = new List<PWResponseAttachment>();
            for (int it = *(int*)native; it != *(int*)((byte*)native + 4); it = it + 8) {
                collection.Add(cdc(comp, it));
            }

            return collection.ToArray();
        }
        
        /// <summary>
        /// Releases a subtree: while the current node's byte 13 is 0, the subtree under offset 8 is
        /// cleared recursively, the offset-0 link is kept, the node is released by dmf, and the
        /// walk moves to the kept link.
        /// </summary>
        internal static void _Tidy_blocks(std.vv* _Pnode, std.vx* _Al, std.vw* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.vw**)((byte*)_Rootnode + 8));
                    // Read before dmf runs, because the node is gone afterwards.
                    std.vw* _Next = *(std.vw**)_Rootnode;
                    dmf(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Resizes a contiguous range of 604-byte elements in place or through helpers; equal old
        /// and new sizes leave the container untouched, as neither branch runs.
        /// </summary>
        internal static void _Resize(std.sg* _Left, uint _Newsize, std._Value_init_tag* _Val) {
            AdvisoryResponse* _Orig_last;
            AdvisoryResponse* _Trim_pos;
            uint _Oldsize;
            AdvisoryResponse* _First;
            _First = *(AdvisoryResponse**)_Left;
            _Orig_last = *(AdvisoryResponse**)((byte*)_Left + 4);
            // Old size is the byte distance from begin to end divided by 604; with end 1812 bytes
            // past begin, the size is 3.
            _Oldsize = (uint)(((byte*)_Orig_last - (byte*)_First) / 604);
            if (_Newsize < _Oldsize) {
                // Shrinking from 3 to 1 puts the trim point 604 bytes past begin, calls dpy on the
                // second and third elements, and then moves the end pointer back to the trim
                // point.
                _Trim_pos = (AdvisoryResponse*)((byte*)_First + _Newsize * 604u);
                AdvisoryResponse* _Last;
                _Last = _Trim_pos;
                if (_Last != _Orig_last) {
                    do {
                        dpy(_Last);
                        ++_Last;
                    } while (_Last != _Orig_last);
                }

                *(AdvisoryResponse**)((byte*)_Left + 4) = _Trim_pos;
                return;
            }

            if (_Oldsize < _Newsize) {
                // The limit is the third word's distance from begin divided by 604; a new size
                // above it goes to dmh, otherwise doq receives the old end, the number of missing
                // elements and the container, and its result becomes the new end.
                if (_Newsize > (uint)((*(byte**)((byte*)_Left + 8) - (byte*)_First) / 604)) {
                    dmh(_Left, _Newsize, _Val);
                } else {
                    *(AdvisoryResponse**)((byte*)_Left + 4) = doq(_Orig_last, _Newsize - _Oldsize, (std.wb*)_Left);
                }
            }

        }

        /// <summary>
        /// Same subtree teardown for std.wg nodes, released through dml; the offset-8 side recurses
        /// and the offset-0 side loops.
        /// </summary>
        internal static void _Tidy_blocks(std.wf* _Pnode, std.wh* _Al, std.wg* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.wg**)((byte*)_Rootnode + 8));
                    std.wg* _Next = *(std.wg**)_Rootnode;
                    dml(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }
        
        /// <summary>
        /// Same subtree teardown for std.wk nodes, released through dmo, stopping at any node whose
        /// byte 13 is nonzero.
        /// </summary>
        internal static void _Tidy_blocks(std.wj* _Pnode, std.wl* _Al, std.wk* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.wk**)((byte*)_Rootnode + 8));
                    std.wk* _Next = *(std.wk**)_Rootnode;
                    dmo(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Resizes a range of 8-byte elements; sizes are byte distances shifted right by 3, so 40
        /// bytes between begin and end mean 5 elements.
        /// </summary>
        internal static void _Resize(std.sk* _Left, uint _Newsize, std._Value_init_tag* _Val) {
            std.np* _Orig_last;
            std.np* _Trim_pos;
            std.np* _First;
            uint _Oldsize;
            _First = *(std.np**)_Left;
            _Orig_last = *(std.np**)((byte*)_Left + 4);
            _Oldsize = (uint)(((byte*)_Orig_last - (byte*)_First) >> 3);
            if (_Newsize < _Oldsize) {
                _Trim_pos = (std.np*)((byte*)_First + _Newsize * 8u);
                std.np* _Last;
                _Last = _Trim_pos;
                if (_Last != _Orig_last) {
                    do {
                        std.np* _Row = _Last;
                        _Last = _Last + 1;

                        // Trimming hands the second word of each removed element to dzu only when
                        // it is nonzero, so elements holding zero there are skipped.
                        uint _Data = *(uint*)((byte*)_Row + 4);
                        if (_Data != 0u) {
                            dzu(_Data);
                        }
                    } while (_Last != _Orig_last);
                }

                *(std.np**)((byte*)_Left + 4) = _Trim_pos;
                return;
            }

            if (_Oldsize < _Newsize) {
                // Growth beyond the limit from the third word goes to dmp; growth within it lets
                // dox add the missing elements at the old end and return the new end pointer.
                if (_Newsize > (uint)((*(byte**)((byte*)_Left + 8) - (byte*)_First) >> 3)) {
                    dmp(_Left, _Newsize, _Val);
                } else {
                    *(std.np**)((byte*)_Left + 4) = dox(_Orig_last, _Newsize - _Oldsize, (std.wn*)_Left);
                }
            }
        }

        /// <summary>
        /// Resizes a range of 88-byte Purpose elements; trimmed elements get the same ccg call that
        /// _Destroy_range uses, and growth goes to dmq past the limit or to doz within it.
        /// </summary>
        internal static void _Resize(std.sm* _Left, uint _Newsize, std._Value_init_tag* _Val) {
            Purpose* _Orig_last;
            Purpose* _Trim_pos;
            uint _Oldsize;
            Purpose* _First;
            _First = *(Purpose**)_Left;
            _Orig_last = *(Purpose**)((byte*)_Left + 4);
            // With end 264 bytes past begin the old size is 3; resizing to 5 takes the growth
            // branch and resizing to 2 calls ccg once on the last element.
            _Oldsize = (uint)(((byte*)_Orig_last - (byte*)_First) / 88);
            if (_Newsize < _Oldsize) {
                _Trim_pos = (Purpose*)((byte*)_First + _Newsize * 88u);
                Purpose* _Last;
                _Last = _Trim_pos;
                if (_Last != _Orig_last) {
                    do {
                        ccg(_Last);
                        ++_Last;
                    } while (_Last != _Orig_last);
                }

                *(Purpose**)((byte*)_Left + 4) = _Trim_pos;
                return;
            }

            if (_Oldsize < _Newsize) {
                if (_Newsize > (uint)((*(byte**)((byte*)_Left + 8) - (byte*)_First) / 88)) {
                    dmq(_Left, _Newsize, _Val);
                } else {
                    *(Purpose**)((byte*)_Left + 4) = doz(_Orig_last, _Newsize - _Oldsize, (std.wp*)_Left);
                }
            }

        }
        
        /// <summary>
        /// Same subtree teardown for std.wt nodes, released through dmv.
        /// </summary>
        internal static void _Tidy_blocks(std.ws* _Pnode, std.wu* _Al, std.wt* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.wt**)((byte*)_Rootnode + 8));
                    std.wt* _Next = *(std.wt**)_Rootnode;
                    dmv(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }
        
        /// <summary>
        /// Same subtree teardown for std.ww nodes, released through dmy.
        /// </summary>
        internal static void _Tidy_blocks(std.wv* _Pnode, std.wx* _Al, std.ww* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.ww**)((byte*)_Rootnode + 8));
                    std.ww* _Next = *(std.ww**)_Rootnode;
                    dmy(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Same subtree teardown for std.ui nodes, released through dnb.
        /// </summary>
        internal static void _Tidy_blocks(std.uj* _Pnode, std.wy* _Al, std.ui* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.ui**)((byte*)_Rootnode + 8));
                    std.ui* _Next = *(std.ui**)_Rootnode;
                    dnb(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Same subtree teardown for std.uk nodes, released through dne; the std.uk head made by
        /// _Buynode0(std.xa) has byte 13 set, so the walk never releases it.
        /// </summary>
        internal static void _Tidy_blocks(std.ul* _Pnode, std.xa* _Al, std.uk* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.uk**)((byte*)_Rootnode + 8));
                    std.uk* _Next = *(std.uk**)_Rootnode;
                    dne(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Same subtree teardown for std.xc nodes, released through dnh.
        /// </summary>
        internal static void _Tidy_blocks(std.xb* _Pnode, std.xd* _Al, std.xc* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.xc**)((byte*)_Rootnode + 8));
                    std.xc* _Next = *(std.xc**)_Rootnode;
                    dnh(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Resizes a range of 8-byte std.nt elements in the same way as the std.sk overload,
        /// trimming through dzu on nonzero second words and growing through dnj past the limit or
        /// dpf within it.
        /// </summary>
        internal static void _Resize(std.tf* _Left, uint _Newsize, std._Value_init_tag* _Val) {
            std.nt* _Orig_last;
            std.nt* _Trim_pos;
            std.nt* _First;
            uint _Oldsize;
            _First = *(std.nt**)_Left;
            _Orig_last = *(std.nt**)((byte*)_Left + 4);
            _Oldsize = (uint)(((byte*)_Orig_last - (byte*)_First) >> 3);
            if (_Newsize < _Oldsize) {
                _Trim_pos = (std.nt*)((byte*)_First + _Newsize * 8u);
                std.nt* _Last;
                _Last = _Trim_pos;
                if (_Last != _Orig_last) {
                    do {
                        std.nt* _Row = _Last;
                        _Last = _Last + 1;

                        uint _Data = *(uint*)((byte*)_Row + 4);
                        if (_Data != 0u) {
                            dzu(_Data);
                        }
                    } while (_Last != _Orig_last);
                }

                *(std.nt**)((byte*)_Left + 4) = _Trim_pos;
                return;
            }

            if (_Oldsize < _Newsize) {
                if (_Newsize > (uint)((*(byte**)((byte*)_Left + 8) - (byte*)_First) >> 3)) {
                    dnj(_Left, _Newsize, _Val);
                } else {
                    *(std.nt**)((byte*)_Left + 4) = dpf(_Orig_last, _Newsize - _Oldsize, (std.xk*)_Left);
                }
            }
        }

        /// <summary>
        /// Resizes a range of 300-byte TrRecipient elements; with end 900 bytes past begin the size
        /// is 3, trimming to 1 calls cct twice, and growth goes to dnm past the limit or dpl within
        /// it.
        /// </summary>
        internal static void _Resize(std.tl* _Left, uint _Newsize, std._Value_init_tag* _Val) {
            TrRecipient* _Orig_last;
            TrRecipient* _Trim_pos;
            uint _Oldsize;
            TrRecipient* _First;
            _First = *(TrRecipient**)_Left;
            _Orig_last = *(TrRecipient**)((byte*)_Left + 4);
            _Oldsize = (uint)(((byte*)_Orig_last - (byte*)_First) / 300);
            if (_Newsize < _Oldsize) {
                _Trim_pos = (TrRecipient*)((byte*)_First + _Newsize * 300u);
                TrRecipient* _Last;
                _Last = _Trim_pos;
                if (_Last != _Orig_last) {
                    do {
                        cct(_Last);
                        ++_Last;
                    } while (_Last != _Orig_last);
                }

                *(TrRecipient**)((byte*)_Left + 4) = _Trim_pos;
                return;
            }

            if (_Oldsize < _Newsize) {
                if (_Newsize > (uint)((*(byte**)((byte*)_Left + 8) - (byte*)_First) / 300)) {
                    dnm(_Left, _Newsize, _Val);
                } else {
                    *(TrRecipient**)((byte*)_Left + 4) = dpl(_Orig_last, _Newsize - _Oldsize, (std.xo*)_Left);
                }
            }

        }
        
        /// <summary>
        /// Resizes a range of 16-byte elements, sizes being byte distances shifted right by 4;
        /// shrinking only moves the end pointer back, with no per-element call.
        /// </summary>
        internal static void _Resize(std.mm* _Left, uint _Newsize, std._Value_init_tag* _Val) {
            uint _Oldsize;
            byte* _First;
            byte* _Last;
            _First = *(byte**)_Left;
            _Last = *(byte**)((byte*)_Left + 4);
            _Oldsize = (uint)((_Last - _First) >> 4);
            if (_Newsize < _Oldsize) {
                *(byte**)((byte*)_Left + 4) = _First + _Newsize * 16u;
            } else if (_Oldsize < _Newsize) {
                // For example, with 64 bytes from begin to the third word the limit is 4; growing
                // to 6 goes to dnr, growing to 3 lets dpp append at the old end and return the new
                // end.
                if (_Newsize > (uint)((*(byte**)((byte*)_Left + 8) - _First) >> 4)) {
                    dnr(_Left, _Newsize, _Val);
                } else {
                    *(_GUID**)((byte*)_Left + 4) = dpp((_GUID*)_Last, _Newsize - _Oldsize, (std.xs*)_Left);
                }
            }
        }

        /// <summary>
        /// Same subtree teardown for std.uo nodes, released through dnv.
        /// </summary>
        internal static void _Tidy_blocks(std.up* _Pnode, std.xx* _Al, std.uo* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.uo**)((byte*)_Rootnode + 8));
                    std.uo* _Next = *(std.uo**)_Rootnode;
                    dnv(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }
        
        /// <summary>
        /// Same subtree teardown for std.yb nodes, released through dny.
        /// </summary>
        internal static void _Tidy_blocks(std.ya* _Pnode, std.yc* _Al, std.yb* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.yb**)((byte*)_Rootnode + 8));
                    std.yb* _Next = *(std.yb**)_Rootnode;
                    dny(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Same subtree teardown for std.uq nodes, released through dob.
        /// </summary>
        internal static void _Tidy_blocks(std.ur* _Pnode, std.ye* _Al, std.uq* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.uq**)((byte*)_Rootnode + 8));
                    std.uq* _Next = *(std.uq**)_Rootnode;
                    dob(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Builds an empty tree's head: one node from dei, with the links at offsets 0, 4 and 8
        /// pointing to the node itself and bytes 12 and 13 set to 1; byte 13 is the stop mark the
        /// _Tidy loops test.
        /// </summary>
        internal static std.yj* _Buynode0(std.ve* _Al) {
            std.yj* _Pnode = dei(_Al, 1u);
            *(std.yj**)_Pnode = _Pnode;
            *(std.yj**)((byte*)_Pnode + 4) = _Pnode;
            *(std.yj**)((byte*)_Pnode + 8) = _Pnode;
            *((sbyte*)_Pnode + 12) = 1;
            *((sbyte*)_Pnode + 13) = 1;
            return _Pnode;
        }

        /// <summary>
        /// Same head layout for std.yk nodes from dej, matching the head that _Tidy(std.rs)
        /// restores.
        /// </summary>
        internal static std.yk* _Buynode0(std.vh* _Al) {
            std.yk* _Pnode = dej(_Al, 1u);
            *(std.yk**)_Pnode = _Pnode;
            *(std.yk**)((byte*)_Pnode + 4) = _Pnode;
            *(std.yk**)((byte*)_Pnode + 8) = _Pnode;
            *((sbyte*)_Pnode + 12) = 1;
            *((sbyte*)_Pnode + 13) = 1;
            return _Pnode;
        }

        /// <summary>
        /// Same head layout for std.uc nodes from dep.
        /// </summary>
        internal static std.uc* _Buynode0(std.vo* _Al) {
            std.uc* _Pnode = dep(_Al, 1u);
            *(std.uc**)_Pnode = _Pnode;
            *(std.uc**)((byte*)_Pnode + 4) = _Pnode;
            *(std.uc**)((byte*)_Pnode + 8) = _Pnode;
            *((sbyte*)_Pnode + 12) = 1;
            *((sbyte*)_Pnode + 13) = 1;
            return _Pnode;
        }

        /// <summary>
        /// Same head layout for std.yl nodes from deq, matching the head that _Tidy(std.ry)
        /// restores.
        /// </summary>
        internal static std.yl* _Buynode0(std.vr* _Al) {
            std.yl* _Pnode = deq(_Al, 1u);
            *(std.yl**)_Pnode = _Pnode;
            *(std.yl**)((byte*)_Pnode + 4) = _Pnode;
            *(std.yl**)((byte*)_Pnode + 8) = _Pnode;
            *((sbyte*)_Pnode + 12) = 1;
            *((sbyte*)_Pnode + 13) = 1;
            return _Pnode;
        }
        
        /// <summary>
        /// Same head layout for std.ue nodes from der.
        /// </summary>
        internal static std.ue* _Buynode0(std.vs* _Al) {
            std.ue* _Pnode = der(_Al, 1u);
            *(std.ue**)_Pnode = _Pnode;
            *(std.ue**)((byte*)_Pnode + 4) = _Pnode;
            *(std.ue**)((byte*)_Pnode + 8) = _Pnode;
            *((sbyte*)_Pnode + 12) = 1;
            *((sbyte*)_Pnode + 13) = 1;
            return _Pnode;
        }

        /// <summary>
        /// Same head layout for std.wk nodes from dft.
        /// </summary>
        internal static std.wk* _Buynode0(std.wl* _Al) {
            std.wk* _Pnode = dft(_Al, 1u);
            *(std.wk**)_Pnode = _Pnode;
            *(std.wk**)((byte*)_Pnode + 4) = _Pnode;
            *(std.wk**)((byte*)_Pnode + 8) = _Pnode;
            *((sbyte*)_Pnode + 12) = 1;
            *((sbyte*)_Pnode + 13) = 1;
            return _Pnode;
        }

        /// <summary>
        /// Same head layout for std.uk nodes from dgl; _Alloc_sentinel stores this head in a
        /// container.
        /// </summary>
        internal static std.uk* _Buynode0(std.xa* _Al) {
            std.uk* _Pnode = dgl(_Al, 1u);
            *(std.uk**)_Pnode = _Pnode;
            *(std.uk**)((byte*)_Pnode + 4) = _Pnode;
            *(std.uk**)((byte*)_Pnode + 8) = _Pnode;
            *((sbyte*)_Pnode + 12) = 1;
            *((sbyte*)_Pnode + 13) = 1;
            return _Pnode;
        }

        /// <summary>
        /// Same head layout for std.xc nodes from dgn.
        /// </summary>
        internal static std.xc* _Buynode0(std.xd* _Al) {
            std.xc* _Pnode = dgn(_Al, 1u);
            *(std.xc**)_Pnode = _Pnode;
            *(std.xc**)((byte*)_Pnode + 4) = _Pnode;
            *(std.xc**)((byte*)_Pnode + 8) = _Pnode;
            *((sbyte*)_Pnode + 12) = 1;
            *((sbyte*)_Pnode + 13) = 1;
            return _Pnode;
        }

        /// <summary>
        /// Same head layout for std.um nodes from did.
        /// </summary>
        internal static std.um* _Buynode0(std.xu* _Al) {
            std.um* _Pnode = did(_Al, 1u);
            *(std.um**)_Pnode = _Pnode;
            *(std.um**)((byte*)_Pnode + 4) = _Pnode;
            *(std.um**)((byte*)_Pnode + 8) = _Pnode;
            *((sbyte*)_Pnode + 12) = 1;
            *((sbyte*)_Pnode + 13) = 1;
            return _Pnode;
        }
        
        /// <summary>
        /// Subtree teardown used by _Tidy(std.rr) for std.yj nodes, releasing each through doe, the
        /// same call that _Tidy uses at the top level.
        /// </summary>
        internal static void _Tidy_blocks(std.vd* _Pnode, std.ve* _Al, std.yj* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.yj**)((byte*)_Rootnode + 8));
                    std.yj* _Next = *(std.yj**)_Rootnode;
                    doe(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Subtree teardown used by _Tidy(std.rs) for std.yk nodes, releasing each through dof.
        /// </summary>
        internal static void _Tidy_blocks(std.vg* _Pnode, std.vh* _Al, std.yk* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.yk**)((byte*)_Rootnode + 8));
                    std.yk* _Next = *(std.yk**)_Rootnode;
                    dof(_Al, _Rootnode);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }
        
        /// <summary>
        /// Subtree teardown used by _Tidy(std.ry): each std.yl node is freed directly with delete
        /// and a size of 48 bytes instead of through an allocator helper.
        /// </summary>
        internal static void _Tidy_blocks(std.vq* _Pnode, std.vr* _Al, std.yl* _Rootnode) {
            if (*((sbyte*)_Rootnode + 13) == 0) {
                do {
                    _Tidy_blocks(_Pnode, _Al, *(std.yl**)((byte*)_Rootnode + 8));
                    std.yl* _Next = *(std.yl**)_Rootnode;
                    delete((void*)_Rootnode, 48u);
                    _Rootnode = _Next;
                } while (*((sbyte*)_Rootnode + 13) == 0);
            }
        }

        /// <summary>
        /// Walks the 8-byte elements between the pointers at offsets 0 and 4 and passes each
        /// nonzero second word to dzu; the container's own pointers are not written here.
        /// </summary>
        internal static void _Tidy(std.zo* _Scary) {
            std.mz* _First;
            uint _Rmval;
            std.mz* _Last;
            _Last = *(std.mz**)((byte*)_Scary + 4);
            for (_First = *(std.mz**)_Scary; _First != _Last; ++_First) {
                if ((_Rmval = *(uint*)((byte*)_First + 4)) != 0u) {
                    dzu(_Rmval);
                }
            }
        }

        /// <summary>
        /// Same walk as the std.zo overload for std.ns elements; a container with equal begin and
        /// end makes no dzu call.
        /// </summary>
        internal static void _Tidy(std.zn* _Scary) {
            std.ns* _First;
            uint _Rmval;
            std.ns* _Last;
            _Last = *(std.ns**)((byte*)_Scary + 4);
            for (_First = *(std.ns**)_Scary; _First != _Last; ++_First) {
                if ((_Rmval = *(uint*)((byte*)_First + 4)) != 0u) {
                    dzu(_Rmval);
                }
            }
        }

        /// <summary>
        /// The stored value starts 12 bytes into the node and is handed to dqb as a
        /// TransmittalHead.
        /// </summary>
        internal static void _Destroy_value(std.aap* _Pnode) {
            dqb((TransmittalHead*)((byte*)_Pnode + 12));
        }
        
        internal static void _Destroy_value(std.aaq* _Pnode) {
            // Only the member 16 bytes into the stored ForwardedPackageChange is passed on, to
            // crl.
            ForwardedPackageChange* _Val = (ForwardedPackageChange*)((byte*)_Pnode + 12);
            crl((std.sd*)((byte*)_Val + 16));
        }
        
        /// <summary>
        /// The ResponseChange stored 12 bytes into the node is handed to doi.
        /// </summary>
        internal static void _Destroy_value(std.aar* _Pnode) {
            doi((ResponseChange*)((byte*)_Pnode + 12));
        }

        /// <summary>
        /// The DxMatrixRow stored 12 bytes into the node is handed to dqc.
        /// </summary>
        internal static void _Destroy_value(std.aat* _Pnode) {
            dqc((DxMatrixRow*)((byte*)_Pnode + 12));
        }
        
        internal static void _Destroy_value(std.aau* _Pnode) {
            // The same address is passed twice under two pointer types, as daa expects for this
            // ResponsesByUserUri value.
            ResponsesByUserUri* _Val = (ResponsesByUserUri*)((byte*)_Pnode + 12);
            daa((std.xb*)_Val, (std.xd*)_Val);
        }

        internal static void _Destroy_value(std.aav* _Pnode) {
            // As with ResponsesByUserUri, one address goes to czw under two pointer types.
            ResponsesByDocUri* _Val = (ResponsesByDocUri*)((byte*)_Pnode + 12);
            czw((std.ul*)_Val, (std.xa*)_Val);
        }

        /// <summary>
        /// The TransmittalResponse stored 12 bytes into the node is handed to dqd.
        /// </summary>
        internal static void _Destroy_value(std.aaw* _Pnode) {
            dqd((TransmittalResponse*)((byte*)_Pnode + 12));
        }

        /// <summary>
        /// Here the value starts 16 bytes into the node, not 12, and is handed to cbf as a
        /// TrDocument.
        /// </summary>
        internal static void _Destroy_value(std.aay* _Pnode) {
            cbf((TrDocument*)((byte*)_Pnode + 16));
        }

        /// <summary>
        /// The body is empty, so nothing in the node is touched.
        /// </summary>
        internal static void _Destroy_value(std.aaz* _Pnode) {
        }
    }
}
