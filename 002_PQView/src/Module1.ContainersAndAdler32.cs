/*
 * Helper routines that work directly on raw memory for a set of native-layout structures. They
 * compute an Adler-32 checksum, manage three-word buffer headers (begin, end, capacity), copy
 * bytes, and allocate storage with an over-aligned path for large requests. They also read strings
 * that keep short text inline and longer text behind a pointer, and bind managed objects through
 * GCHandles stored in native slots. Further helpers wrap Win32 synchronization calls, reset and
 * finish aggregate fields, and sort an array of doubles. Every layout is addressed by fixed byte
 * offsets with 4-byte pointers, so the offsets used here must match the structures' real layouts.
 */
using System;
using System.Diagnostics;
using System.Data.SqlClient;
using System.Runtime.InteropServices;
using PQView.PQDMLib;
using InfoNode;
using System.IO.Compression;

internal partial class Module1
{
    /// <summary>
    /// Standard Adler-32 update. It continues checksum `adler` over `len` bytes at `buf` and
    /// returns the new value, with the high 16 bits holding sum2 and the low 16 bits holding the
    /// byte sum, both mod 65521 (the largest prime below 65536). Example: adler = 1 and the single
    /// byte 97 gives adler 98 and sum2 98, so the result is 0x00620062.
    /// </summary>
    internal static unsafe uint @are
        (uint @adler, byte* @buf
    ,uint @len)
    {
        // sum2 is the running sum of the successive byte sums; it becomes the high half of the
        // result.
        uint @sum2;
        uint @blocks, @n, @rem;

        /* split Adler-32 into component sums */
        @sum2 = (@adler >> 16) & 0xffff;
        // From here on `adler` holds only the low-half byte sum.
        @adler &= 0xffff;

        /* in case user likes doing a byte at a time, keep it fast */
        if ( @len == 1 )
        {
            // Both inputs are already below 65521, so one conditional subtraction is enough to
            // reduce each sum.
            @adler += *@buf;
            if (@adler >= 65521) /*BASE*/
                @adler -= 65521; /*BASE*/
            @sum2 += @adler;
            if (@sum2 >= 65521) /*BASE*/
                @sum2 -= 65521; /*BASE*/
            return @sum2 << 16 | @adler;
        }

        /* initial Adler-32 value (deferred check for len == 1 speed) */
        if (@buf == null)
            return 1;

        /* short buffers are hashed with a straightforward obvious algorithm */
        if (@len < 16)
        {
            // At most 15 bytes of at most 255 each are added, so `adler` stays below 2*65521 and
            // one subtraction reduces it; sum2 can grow larger and needs a full modulo.
            for
                (; @len > 0; --@len)
            {
                @adler += *@buf++;
                @sum2 += @adler;
            }
            if (@adler >= 65521) /*BASE*/
                @adler -= 65521; /*BASE*/

            @sum2 %= 65521; /*BASE*/

            return @sum2 << 16 | @adler;
        }

        /* do length NMAX blocks -- requires just one modulo operation */
        if ( @len >= 5552 ) /*NMAX*/
        {
            // Example: len 12000 gives n = 2 full chunks and leaves len 896 for the tail.
            @n = @len / 5552; /*NMAX*/
            @len = @len % 5552; /*NMAX*/
            do
            {
                // 347 blocks of 16 bytes is exactly 5552 bytes.
                @blocks = 347;
                do {
                        {
                            @adler += *@buf;
                            @sum2 += @adler;
                            @adler += *(@buf + 1);
                            @sum2 += @adler;
                            @adler += *(@buf + 2);
                            @sum2 += @adler;
                            @adler += *(@buf + 3);
                            @sum2 += @adler;
                            @adler += *(@buf + 4);
                            @sum2 += @adler;
                            @adler += *(@buf + 5);
                            @sum2 += @adler;
                            @adler += *(@buf + 6);
                            @sum2 += @adler;
                            @adler += *(@buf + 7);
                            @sum2 += @adler;
                            @adler += *(@buf + 8);
                            @sum2 += @adler;
                            @adler += *(@buf + 9);
                            @sum2 += @adler;
                            @adler += *(@buf + 10);
                            @sum2 += @adler;
                            @adler += *(@buf + 11);
                            @sum2 += @adler;
                            @adler += *(@buf + 12);
                            @sum2 += @adler;
                            @adler += *(@buf + 13);
                            @sum2 += @adler;
                            @adler += *(@buf + 14);
                            @sum2 += @adler;
                            @adler += *(@buf + 15);
                            @sum2 += @adler;
                            @buf += 16;
                        }
                } while (--@blocks != 0);
                // Reduce once per chunk; the next chunk then starts from values below 65521, which
                // keeps the overflow bound valid.
                @adler %= 65521; /*BASE*/
                @sum2 %= 65521; /*BASE*/
            } while (--@n > 0);
        }
        /* do remaining bytes (less than NMAX, still just one modulo) */
        if ( @len !=  0 )
        {
            if (@len >= 16)
            {
                // Number of whole 16-byte blocks in the tail, e.g. 896 >> 4 = 56; the decrement
                // inside the loop leaves only the remainder under 16 in `len`.
                @rem = @len >> 4;
                do {
                        {
                            @len -= 16;
                            @adler += *@buf;
                            @sum2 += @adler;
                            @adler += *(@buf + 1);
                            @sum2 += @adler;
                            @adler += *(@buf + 2);
                            @sum2 += @adler;
                            @adler += *(@buf + 3);
                            @sum2 += @adler;
                            @adler += *(@buf + 4);
                            @sum2 += @adler;
                            @adler += *(@buf + 5);
                            @sum2 += @adler;
                            @adler += *(@buf + 6);
                            @sum2 += @adler;
                            @adler += *(@buf + 7);
                            @sum2 += @adler;
                            @adler += *(@buf + 8);
                            @sum2 += @adler;
                            @adler += *(@buf + 9);
                            @sum2 += @adler;
                            @adler += *(@buf + 10);
                            @sum2 += @adler;
                            @adler += *(@buf + 11);
                            @sum2 += @adler;
                            @adler += *(@buf + 12);
                            @sum2 += @adler;
                            @adler += *(@buf + 13);
                            @sum2 += @adler;
                            @adler += *(@buf + 14);
                            @sum2 += @adler;
                            @adler += *(@buf + 15);
                            @sum2 += @adler;
                            @buf += 16;
                        }
                } while (--@rem != 0);
            }

            if ( @len != 0 )
            {
                // The final 0 to 15 bytes are summed one at a time before the last reduction.
                for
                    (; @len > 0; --@len)
                {
                    @adler += *@buf++;
                    @sum2 += @adler;
                }
            }

            @adler %= 65521; /*BASE*/
            @sum2 %= 65521; /*BASE*/
        }
        return @sum2 << 16 | @adler;
    }
    /// <summary>
    /// Calls `byt` on the object, then frees its 328 bytes only when bit 0 of `A_0` is set. The
    /// pointer is returned either way; after a free it no longer refers to valid memory.
    /// </summary>
    internal static unsafe void* arf(CDataManager* self, uint A_0)
    {
        byt(self);
        if ((A_0 & 1) != 0)
            delete((void*)self, 328u);
        return (void*)self;
    }

    /// <summary>
    /// Recovers the managed Connection from the GCHandle value stored in the first word of `self`.
    /// </summary>
    internal static unsafe Connection @arg(msclr.cf* self)
    {
        return ConnectionFromHandle((ConnectionHandle*)self);
    }

    /// <summary>
    /// Records the section pointer in the first word of `self`, then enters the Win32 critical
    /// section held 8 bytes into `section`. This blocks until the current thread owns it.
    /// </summary>
    internal static unsafe InfoNode.cg* @ari(InfoNode.cg* self, InfoNode.CCriticalSection* section)
    {
        *(int*)self = (int)section;
        EnterCriticalSection((_RTL_CRITICAL_SECTION*)((byte*)section + 8));
        return self;
    }
    /// <summary>
    /// The first 32-bit word is turned back into a GCHandle and its target is cast. A target of
    /// another type throws InvalidCastException, and a null target yields null.
    /// </summary>
    [System.Security.SecuritySafeCritical]
    internal static unsafe Connection ConnectionFromHandle(ConnectionHandle* self)
    {
        IntPtr handlePointer = new IntPtr(*(int*)self);
        GCHandle handle = (GCHandle)handlePointer;
        return (Connection)handle.Target;
    }
    /// <summary>Provides Thread Ownership</summary>
    internal static unsafe int @ark(InfoNode.CCriticalSection* self)
    {
        // Blocks until the calling thread owns the critical section at offset 8, then returns 1.
        EnterCriticalSection((_RTL_CRITICAL_SECTION*)((byte*)self + 8));
        return 1;
    }

    /// <summary>
    /// True only when the int at byte 108 is strictly positive; zero or negative gives false.
    /// </summary>
    internal static unsafe bool @arl(CDataManager* self)
    {
        return *(int*)((byte*)self + 108) > 0 ? true : false;
    }

    internal static unsafe Connection @arn(msclr.cf* self)
    {
        return ConnectionFromHandle((ConnectionHandle*)self);
    }

    /// <summary>
    /// Stores the `_This` pointer in the first word of `self` and returns `self`.
    /// </summary>
    internal static unsafe std.ab.__l2.co* @arq(std.ab.__l2.co* self, std.cq* _This)
    {
        *(int*)self = (int)_This;
        return self;
    }

    internal static unsafe void @arr(std.cq* self)
    {
        aru(self);
    }

    /// <summary>
    /// Zeroes all three words (first, last, end-of-storage) so the header describes an empty range
    /// with no storage.
    /// </summary>
    internal static unsafe std.cq* @ars(std.cq* self)
    {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)((byte*)self + 8) = 0;
        return self;
    }

    internal static unsafe std.cr* @art(std.cr* self)
    {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)((byte*)self + 8) = 0;
        return self;
    }

    /// <summary>
    /// Address of the third word, the end-of-storage pointer.
    /// </summary>
    internal static unsafe byte** @arw(std.cr* self)
    {
        return (byte**)((byte*)self + 8);
    }

    /// <summary>
    /// Address of the second word, the end-of-data pointer.
    /// </summary>
    internal static unsafe byte** @arx(std.cr* self)
    {
        return (byte**)((byte*)self + 4);
    }

    internal static unsafe std.cs* @ary(std.cr* self)
    {
        return (std.cs*)self;
    }

    internal static unsafe void @arz(std.cr* self)
    {
    }

    internal static unsafe void @asa(std.cq* self, byte* @_First, byte* @_Last)
    {
    }

    /// <summary>
    /// Capacity in bytes, taken as end-of-storage (offset 8) minus first (offset 0).
    /// </summary>
    internal static unsafe uint @asb(std.cq* self)
    {
        return (uint)(*(int*)((byte*)self + 8) - *(int*)self);
    }

    internal static unsafe std.cs* @asd(std.ct* self)
    {
        return (std.cs*)self;
    }

    internal static unsafe byte** @eal(std.cr* self)
    {
        return (byte**)((byte*)self + 8);
    }

    internal static unsafe byte** @ase(std.cr* self)
    {
        return (byte**)self;
    }

    internal static unsafe std.cu* @asf(std.cr* self)
    {
        return (std.cu*)self;
    }

    internal static unsafe std.cu* @asg(std.ct* self)
    {
        return (std.cu*)self;
    }

    /// <summary>
    /// Same three-word zeroing as the other initializers; the tag argument is ignored.
    /// </summary>
    internal static unsafe std.ct* @asi(std.ct* self, std._Zero_then_variadic_args_t A_0)
    {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)((byte*)self + 8) = 0;
        return self;
    }

    internal static unsafe void @ask(byte* @_First, byte* @_Last, std.cs* @_Al)
    {
    }

    internal static unsafe std.cu* @asl(std.cu* self)
    {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)((byte*)self + 8) = 0;
        return self;
    }

    internal static unsafe void @asm(std.cq* self, byte* A_0, byte* A_1)
    {
    }

    /// <summary>
    /// Chooses a new capacity by growing the current one by half, but never below `_Newsize`.
    /// Example: old 10, half 5, candidate 15; a request for 20 returns 20 and a request for 12
    /// returns 15. When adding the half would pass 0x7fffffff, it returns the requested size
    /// unchanged.
    /// </summary>
    internal static unsafe uint @asp(std.cq* self, uint @_Newsize)
    {
        uint @_Oldcapacity, @_Half, @_Newcapacity;

        @_Oldcapacity = (uint)(*(int*)((byte*)self + 8) - *(int*)self);
        @_Half = @_Oldcapacity >> 1;
        if (@_Oldcapacity > 0x7fffffff - @_Half)
        {
            return @_Newsize;
        }
        @_Newcapacity = @_Half + @_Oldcapacity;
        if (@_Newcapacity < @_Newsize)
            @_Newcapacity = @_Newsize;
        return @_Newcapacity;
    }

    internal static unsafe void @asq(std.cq* self, byte* @_First, byte* @_Last, byte* @_Dest)
    {
        // Delegates to `asz`, which moves `[_First, _Last)` to `_Dest`.
        asz(@_First, @_Last, @_Dest, (std.cs*)self);
    }

    internal static unsafe uint @asr(std.cq* self)
    {
        return 2147483647; /*_max_str_len*/
    }

    /// <summary>
    /// Size in bytes, taken as end-of-data (offset 4) minus first (offset 0); for byte elements
    /// this equals the element count.
    /// </summary>
    internal static unsafe uint @ass(std.cq* self)
    {
        return (uint)(*(int*)((byte*)self + 4) - *(int*)self);
    }

    /// <summary>
    /// Allocation rule shared with `atm`: 4096 bytes or more go through the aligned path `atk`,
    /// other non-zero sizes through `new`, and zero returns null without allocating.
    /// </summary>
    internal static unsafe byte* @ast(std.cs* self, uint @_Count)
    {
        void* @block = @_Count >= 4096 ? atk(@_Count) : @_Count != 0 ? @new(@_Count) : null;
        return (byte*)@block;
    }

    internal static unsafe std.cs* @asu(std.cs* self)
    {
        return self;
    }

    internal static unsafe uint @asv(std.cs* A_0)
    {
        return uint.MaxValue /*max_size*/;
    }

    internal static unsafe byte** @eam(std.cr* self)
    {
        return (byte**)((byte*)self + 4);
    }

    internal static unsafe std.cs* @ean(std.cr* self)
    {
        return (std.cs*)self;
    }

    internal static unsafe void @asw(std.cq* self, byte* @_First, byte* @_Last, byte* @_Dest
    ,std.al __unnamed003)
    {
        asz(@_First, @_Last, @_Dest, (std.cs*)self);
    }

    internal static unsafe std.cs* @eao(std.ct* self)
    {
        return (std.cs*)self;
    }

    internal static unsafe void @asy(byte* A_0, byte* A_1, std.cs* A_2, std.al A_3)
    {
    }

    /// <summary>
    /// Uses memmove, so source and destination may overlap. Returns one past the last byte written,
    /// e.g. 10 bytes copied to `d` returns `d + 10`.
    /// </summary>
    internal static unsafe byte* @asz(byte* @_First, byte* @_Last, byte* @_Dest, std.cs* @_Al)
    {
        uint @_Count;
        @_Count = (uint)(@_Last - @_First);
        memmove(@_Dest, @_First, @_Count);
        return @_Dest + @_Count;
    }

    /// <summary>
    /// Reads the pointers stored at the two addresses as 32-bit ints and returns their byte
    /// difference.
    /// </summary>
    internal static unsafe int @ata(byte** @_First, byte** @_Last)
    {
        return *(int*)@_Last - *(int*)@_First;
    }

    internal static unsafe byte* @atc(byte* @_Ptr)
    {
        return @_Ptr;
    }

    internal static unsafe int @atd(byte** @_First, byte** @_Last
    ,std.random_access_iterator_tag __unnamed002)
    {
        return *(int*)@_Last - *(int*)@_First;
    }

    internal static unsafe byte* @ate(byte* @_Src, int __unnamed001)
    {
        return @_Src;
    }

    internal static unsafe std._Really_trivial_ptr_iterator_tag* @atf(std._Really_trivial_ptr_iterator_tag* self, byte** A_0, byte** A_1)
    {
        return self;
    }

    internal static unsafe byte* @atg(byte* @_First, byte* @_Last, byte* @_Dest
    ,std.cs* __unnamed003, std._Really_trivial_ptr_iterator_tag __unnamed004
    ,std.al __unnamed005)
    {
        uint @_Count;
        @_Count = (uint)(@_Last - @_First);
        memmove(@_Dest, @_First, @_Count);
        return @_Dest + @_Count;
    }

    /// <summary>
    /// Writes `_UIt` into the pointer slot `_It`.
    /// </summary>
    internal static unsafe void @ath(byte** @_It, byte* @_UIt)
    {
        *@_It = @_UIt;
    }

    internal static unsafe byte* @ati(byte* @_First, byte* @_Last, byte* @_Dest)
    {
        uint @_Count;
        @_Count = (uint)(@_Last - @_First);
        memmove(@_Dest, @_First, @_Count);
        return @_Dest + @_Count;
    }

    internal static uint @atj(uint @_Count)
    {
        return @_Count;
    }

    /// <summary>
    /// Over-allocates 0x23 extra bytes and returns an address rounded down to a multiple of 32.
    /// That address is always at least 4 bytes past the raw block start, and the raw pointer is
    /// saved just before it so the block can be located again. Example: raw 0x1000 plus 0x23 is
    /// 0x1023, masked to 0x1020, and the raw pointer is stored at 0x101C.
    /// </summary>
    internal static unsafe void* @atk(uint @_Bytes)
    {
        uint @_Block_size;
        @_Block_size = @_Bytes + 0x23u /*_Non_user_size*/;
        // If adding the overhead wraps around 32 bits, the size becomes uint.MaxValue so the
        // request asks for the maximum rather than a tiny block.
        if (@_Block_size <= @_Bytes)
            @_Block_size = uint.MaxValue;
        void* @_Block = @new(@_Block_size);
        if (@_Block != null)
        {
            void* @_Res;
            @_Res = (void*)(((uint)@_Block + 0x23u) & 0xffffffe0u); /*_Non_user_size*/
            ((int*)@_Res)[-1] = (int)@_Block;
            return @_Res;
        }
        // A failed allocation goes to `_invalid_parameter_noinfo_noreturn`; the null return after
        // it is reached only if that call returns.
        _invalid_parameter_noinfo_noreturn();
        return null;
    }

    internal static unsafe void* @atl(uint @_Bytes)
    {
        return @new(@_Bytes);
    }

    /// <summary>
    /// Example: 5000 bytes use `atk`, 100 bytes use `new`, and 0 bytes return null.
    /// </summary>
    internal static unsafe void* @atm(uint @_Bytes)
    {
        if (@_Bytes >= 0x1000u /*_Big_allocation_threshold*/)
        {
            return atk(@_Bytes);
        }
        if (@_Bytes != 0)
            return @new(@_Bytes);
        return null;
    }

    internal static int @atn()
    {
        return 0x7fffffff;
    }

    /// <summary>
    /// Returns the pointer to the smaller value; on a tie it returns `_Left`.
    /// </summary>
    internal static unsafe uint* @ato(uint* @_Left, uint* @_Right)
    {
        uint* @result;
        if (*@_Right >= *@_Left)
        {
            @result = @_Left;
        }
        else
        {
            @result = @_Right;
        }
        return @result;
    }

    internal static unsafe void @atr(std._Container_base0* self)
    {
    }

    internal static unsafe std.cu* @ear(std.ct* self)
    {
        return (std.cu*)self;
    }

    internal static unsafe std.cu* @eaq(std.cr* self)
    {
        return (std.cu*)self;
    }

    internal static unsafe byte** @eap(std.cr* self)
    {
        return (byte**)self;
    }

    /// <summary>
    /// Address of element `_Pos` from the first pointer; no bounds check is made.
    /// </summary>
    internal static unsafe byte* @ats(std.cq* self, uint @_Pos)
    {
        return *(byte**)self + @_Pos;
    }

    internal static unsafe PQDDateTime* @att(CPQDDateTime* self)
    {
        return (PQDDateTime*)self;
    }

    /// <summary>
    /// True when the capacity word at offset 20 is 8 or more, meaning the characters are on the
    /// heap rather than inline.
    /// </summary>
    internal static unsafe bool @atu(std.ci* self)
    {
        return *(uint*)((byte*)self + 20) >= 8; /*_Get_res*/
    }

    internal static unsafe char* @atv(char* @_Ptr)
    {
        return @_Ptr;
    }

    /// <summary>
    /// Returns the character data. When the capacity at offset 20 is below 8, the 2-byte characters
    /// sit inline at offset 0; otherwise offset 0 holds a pointer to them.
    /// </summary>
    internal static unsafe char* @atw(std.ci* self)
    {
        char* @result = (char*)self;
        if (*(uint*)((byte*)self + 20) >= 8)  /*_Get_res*/
        {
            @result = *(char**)self;
        }
        return @result;
    }

    internal static unsafe std.ci* @atx(std.cj* self)
    {
        return (std.ci*)self;
    }

    internal static unsafe std.ci* @aty(std.ck* self)
    {
        return (std.ci*)self;
    }

    /// <summary>
    /// Same inline-or-heap rule as `atw`, with a capacity threshold of 8 wide characters.
    /// </summary>
    internal static unsafe char* @atz(std.ag* self)
    {
        char* @result = (char*)self;
        if (*(uint*)((byte*)self + 20) >= 8)  /*_Get_res*/
        {
            @result = *(char**)self;
        }
        return @result;
    }

    /// <summary>
    /// Runs `CSource_dtor`, then frees the 40-byte object only when bit 0 of `A_0` is set.
    /// </summary>
    internal static unsafe void* @aua(CSource* self, uint A_0)
    {
        CSource_dtor(self);
        if ((A_0 & 1) != 0)
            delete((void*)self, 40u);
        return (void*)self;
    }

    /// <summary>
    /// Placement form of `new`: allocates nothing and returns `_Where` as given.
    /// </summary>
    internal static unsafe void* @new(uint _Size, void* _Where)
    {
        return _Where;
    }

    internal static unsafe void @auf(std.exception_ptr* self)
    {
        __ExceptionPtrDestroy((void*)self);
    }

    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe std.exception_ptr* @aug(std.exception_ptr* self, std.exception_ptr* @_Rhs)
    {
        __ExceptionPtrCopy((void*)self, (void*)@_Rhs);
        return self;
    }

    internal static unsafe void @aui(sbyte* @_Left, sbyte* @_Right)
    {
        *@_Left = *@_Right;
    }

    /// <summary>
    /// Zeroes the first word of `self` regardless of the source `A_0`.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    internal static unsafe std._Container_base12* @auj(std._Container_base12* self, std._Container_base12* A_0)
    {
        *(int*)self = 0;
        return self;
    }

    /// <summary>
    /// Copies the parent's first word into the iterator; with a null parent the iterator is left
    /// untouched.
    /// </summary>
    internal static unsafe void @aum(std._Iterator_base12* self, std._Container_base12* @_Parent)
    {
        if (@_Parent != null)
        {
            *(int*)self = *(int*)@_Parent;
        }
    }

    internal static unsafe int @avc(InfoNode.CSyncObject* self, int A_0, int* A_1)
    {
        return 1 /*true*/;
    }

    /// <summary>
    /// Waits on the handle at offset 4. Only WAIT_OBJECT_0 (0) counts as success; a timeout, an
    /// abandoned wait or a failure all return 0.
    /// </summary>
    internal static unsafe int @avh(InfoNode.CSyncObject* self, uint @dwTimeout)
    {
        return WaitForSingleObject(*(void**)((byte*)self + 4), @dwTimeout) == 0 ?  /*WAIT_OBJECT_0*/
            /*true*/ 1 : /*false*/ 0;
    }

    /// <summary>
    /// Releases `lCount` on the semaphore handle at offset 4; the previous count goes to
    /// `lprevCount`, and the Win32 result is passed back.
    /// </summary>
    internal static unsafe int @avd(InfoNode.CSemaphore* self, int @lCount, int* @lprevCount)
    {
        return ReleaseSemaphore(*(void**)((byte*)self + 4), @lCount, @lprevCount);
    }

    internal static unsafe int @avo(InfoNode.CMutex* self)
    {
        return ReleaseMutex(*(void**)((byte*)self + 4));
    }

    internal static unsafe int @avs(InfoNode.CEvent* self)
    {
        return 1 /*true*/;
    }

    /// <summary>
    /// Lays out the lock as: the object pointer at 0, a copy of the object's handle word at 4, and
    /// a locked flag at 8 starting false. The flag is cleared before the optional `avu` call.
    /// </summary>
    internal static unsafe InfoNode.CSingleLock* @avt(InfoNode.CSingleLock* self, InfoNode.CSyncObject* @pObject
    ,int @bInitialLock)
    {
        *(InfoNode.CSyncObject**)self = @pObject;
        *(int*)((byte*)self + 4) = *(int*)((byte*)@pObject + 4); /*m_hObject*/
        *(int*)((byte*)self + 8) = 0 /*FALSE*/;
        if (@bInitialLock != 0)
        {
            // uint.MaxValue is the Win32 INFINITE timeout value.
            Module1.@avu(self, uint.MaxValue); /*Lock*/
        }
        return self;
    }

    /// <summary>
    /// Calls `avz` first, then `dyv` on the pointers at offsets 72 and 68, in that order.
    /// </summary>
    internal static unsafe void @avx(InfoNode.CMultiLock* self)
    {
        Module1.@avz(self); /*Unlock*/
        dyv(*(void**)((byte*)self + 72));
        dyv(*(void**)((byte*)self + 68));
    }

    internal static unsafe void @awc(std.fg* self)
    {
    }

    internal static unsafe void @awd(std.fj* self)
    {
    }

    internal static unsafe void @awe(std.fm* self)
    {
    }

    internal static unsafe void @awf(std.fm._Bxty* self)
    {
    }

    /// <summary>
    /// Byte-string version of the inline test: the capacity at offset 20 must reach 16 before the
    /// data lives on the heap.
    /// </summary>
    internal static unsafe bool @awg(std.fm* self)
    {
        return *(uint*)((byte*)self + 20) >= 16; /*_Get_res*/
    }

    /// <summary>
    /// Returns the inline buffer at offset 0 while the capacity is below 16; otherwise returns the
    /// heap pointer stored there.
    /// </summary>
    internal static unsafe sbyte* @awh(std.fm* self)
    {
        sbyte* @result = (sbyte*)self;
        if (*(uint*)((byte*)self + 20) >= 16)  /*_Get_res*/
        {
            @result = *(sbyte**)self;
        }
        return @result;
    }

    internal static unsafe std.fp* @awi(std.fp* self, std.fp* @_Al)
    {
        return self;
    }

    internal static unsafe std.fm* @awj(std.fg* self)
    {
        return (std.fm*)self;
    }

    internal static unsafe std.fm* @eav(std.fg* self)
    {
        return (std.fm*)self;
    }

    internal static unsafe std.fp* @awk(std.fg* self)
    {
        return (std.fp*)self;
    }

    internal static unsafe std.fp* @eaw(std.fg* self)
    {
        return (std.fp*)self;
    }

    internal static unsafe void @awl(std.fg* self)
    {
    }

    internal static unsafe uint @awn(std.dz* self)
    {
        return 2147483647; /*_Get_data._max_str_len*/
    }

    /// <summary>
    /// Returns the pointer to the larger value; on a tie it returns `_Left`.
    /// </summary>
    internal static unsafe uint* @awo(uint* @_Left, uint* @_Right)
    {
        uint* @result;
        if (*@_Left >= *@_Right)
        {
            @result = @_Left;
        }
        else
        {
            @result = @_Right;
        }
        return @result;
    }

    /// <summary>
    /// Same size thresholds as `ast`, with the count taken as bytes.
    /// </summary>
    internal static unsafe sbyte* @awq(std.fp* self, uint @_Count)
    {
        void* @block = @_Count >= 4096 ? atk(@_Count) : @_Count != 0 ? @new(@_Count) : null;
        return (sbyte*)@block;
    }

    internal static unsafe std.fm* @aws(std.fj* self)
    {
        return (std.fm*)self;
    }

    internal static unsafe std.fm* @eax(std.fj* self)
    {
        return (std.fm*)self;
    }

    internal static unsafe std.fp* @awt(std.fj* self)
    {
        return (std.fp*)self;
    }

    internal static unsafe std.fp* @eay(std.fj* self)
    {
        return (std.fp*)self;
    }

    internal static unsafe uint @awu(std.fp* A_0)
    {
        return uint.MaxValue /*max_size*/;
    }

    internal static unsafe sbyte* @awv(sbyte* @_Ptr)
    {
        return @_Ptr;
    }

    internal static unsafe sbyte** @awx(sbyte** @_Val)
    {
        return @_Val;
    }

    internal static unsafe void @awy(std.fp* __unnamed000, sbyte** @_Ptr)
    {
    }

    /// <summary>
    /// Copies the pointer value held at `_Val` into `_Ptr`.
    /// </summary>
    internal static unsafe void @awz(std.fp* __unnamed000, sbyte** @_Ptr, sbyte** @_Val)
    {
        *@_Ptr = *@_Val;
    }

    internal static unsafe std.fm._Bxty* @axc(std.fm._Bxty* self)
    {
        return self;
    }

    internal static unsafe std.fp* @axd(std.fp* @_Arg)
    {
        return @_Arg;
    }

    internal static unsafe sbyte** @axf(sbyte** @_Arg)
    {
        return @_Arg;
    }

    /// <summary>
    /// Clears the value at offset 32 through `axw`, which disposes the previous target if it is
    /// IDisposable.
    /// </summary>
    internal static unsafe void @axk(CPQDAField* self)
    {
        Module1.@axw((msclr.af*)((byte*)self + 32), null); /*m_avg*/
    }

    internal static unsafe void @axm(CPQDAField* self)
    {
    }

    internal static unsafe msclr.af* @axr(msclr.af* self, object @_right)
    {
        Module1.@axw(self, @_right);
        return self;
    }

    /// <summary>
    /// Allocates a new GCHandle to `_ptr` and stores the handle in the first word. Each call
    /// allocates another handle, which stays alive until it is freed through `axt`.
    /// </summary>
    internal static unsafe msclr.af* @axs(msclr.af* self, object @_ptr)
    {
        IntPtr @handle = (IntPtr)GCHandle.Alloc(@_ptr);
        *(void**)self = @handle.ToPointer();
        return self;
    }
    [System.Diagnostics.DebuggerStepThrough]
    [System.Security.SecurityCritical]
    internal static unsafe void @axt(iy* self)
    {
        // Frees the handle and zeroes the slot so the freed handle value is not read again.
        var target = (GCHandle)(new IntPtr(*(int*)self));
        target.Free();
        *(int*)self = 0;
    }

    internal static unsafe iy* @axu(iy* self, object @t)
    {
        IntPtr @handle = (IntPtr)GCHandle.Alloc(@t);
        *(void**)self = @handle.ToPointer();
        return self;
    }

    internal static unsafe msclr.af* @axv(msclr.af* self, object @_right)
    {
        Module1.@axw(self, @_right);
        return self;
    }

    /// <summary>
    /// Replaces the object referenced by the GCHandle in `self`. The comparison uses object
    /// references, so a newly boxed double never matches the current target and always causes a
    /// replacement. The old target is disposed before the handle is pointed at the new object, so
    /// it must not be in use elsewhere.
    /// </summary>
    internal static unsafe void @axw(msclr.af* self, object @_new_ptr)
    {
        if (Module1.@ayr((iy*)self) != @_new_ptr)
        {
            if (Module1.@ayr((iy*)self) != null)
            {
                System.IDisposable @disposable = Module1.@ayr((iy*)self) as System.IDisposable;
                if (@disposable != null)
                {
                    @disposable.Dispose();
                }
            }

            Module1.@axx((iy*)self, @_new_ptr);
        }
    }
    [System.Diagnostics.DebuggerStepThrough]
    [System.Security.SecurityCritical]
    internal static unsafe iy* @axx(iy* self, object @t)
    {
        // Retargets the existing handle in place; the slot must already hold an allocated handle.
        var target = (GCHandle)(new IntPtr(*(int*)self));
        target.Target = @t;
        return self;
    }

    internal static unsafe char* @eas(std.ci* self)
    {
        char* @result = (char*)self;
        if (*(uint*)((byte*)self + 20) >= 8)  /*_Get_res*/
        {
            @result = *(char**)self;
        }
        return @result;
    }

    internal static unsafe char* wmemmove(char* @_S1, char* @_S2, uint @_N)
    {
        // `_N` counts 2-byte characters, so it is doubled to a byte count for memmove.
        return (char*)memmove((void*)@_S1, (void*)@_S2, @_N << 1);
    }

    internal static unsafe char* @axy(char* @_First1, char* @_First2, uint @_Count)
    {
        return (char*)memmove((void*)@_First1, (void*)@_First2, @_Count << 1);
    }

    internal static unsafe uint @aya(std.fv* A_0)
    {
        return 2147483647; /*_Get_data._max_str_len*/
    }

    internal static unsafe std.fv* @ayb(std.cj* self)
    {
        return (std.fv*)self;
    }

    internal static unsafe std.fv* @ayc(std.ck* self)
    {
        return (std.fv*)self;
    }

    internal static unsafe uint @ayd(std.ag* self)
    {
        return 2147483646;
    }

    /// <summary>
    /// Converts a wide-character count to bytes, saturating at 0xffffffff when doubling would
    /// overflow. Example: 0x80000000 characters would shift to 0, so 0xffffffff is returned
    /// instead.
    /// </summary>
    internal static uint @ayf(uint @_Count)
    {
        uint @_Num_bytes;
        @_Num_bytes = @_Count << 1;
        if (@_Count > 2147483647)
        {
            @_Num_bytes = 0xffffffff;
        }
        return @_Num_bytes;
    }

    /// <summary>
    /// Computes the saturated byte size the same way as `ayf`, then allocates with the shared rule:
    /// 4096 bytes or more through `atk`, other non-zero sizes through `new`, and zero as null.
    /// </summary>
    internal static unsafe char* @ayg(std.fv* self, uint @_Count)
    {
        uint @_Num_bytes;
        @_Num_bytes = @_Count << 1;
        if (@_Count > 2147483647)
        {
            @_Num_bytes = 0xffffffff;
        }
        void* @block;
        if (@_Num_bytes >= 4096)
        {
            @block = Module1.@atk(@_Num_bytes);
        }
        else if (@_Num_bytes != 0)
        {
            @block = @new(@_Num_bytes);
        }
        else
        {
            @block = null;
        }
        return (char*)@block;
    }

    internal static unsafe char** @ayj(char** @_Arg)
    {
        return @_Arg;
    }

    internal static unsafe void @ayk(std.fv* __unnamed000, char** @_Ptr, char** @_Val)
    {
        *@_Ptr = *@_Val;
    }

    internal static uint @ayn(uint @_Len)
    {
        return @_Len;
    }

    /// <summary>
    /// Counts the wide characters before the terminating 0. Example: "ab" followed by 0 gives 2; an
    /// empty string gives 0.
    /// </summary>
    internal static unsafe uint @ayo(char* @_First)
    {
        char* @_Next;
        @_Next = @_First;
        if (*@_Next != 0)
        {
            do {
                @_Next++;
            } while (*@_Next != 0);
        }
        return (uint)(@_Next - @_First);
    }

    /// <summary>
    /// Reads the target of the GCHandle stored in the first word.
    /// </summary>
    [System.Security.SecuritySafeCritical]
    internal static unsafe Object @ayr(iy* self)
    {
        return ((GCHandle)(new IntPtr(*(int*)self))).Target;
    }

    internal static unsafe bool @ays(msclr.af* self)
    {
        return Module1.@ayr((iy*)self) != null;
    }

    /// <summary>
    /// Returns one of two fixed marker strings depending on whether the handle currently has a
    /// non-null target.
    /// </summary>
    internal static unsafe string @ayt(msclr.af* self)
    {
        string @result;
        if (Module1.@ayr((iy*)self) != null)
        {
            @result = msclr._detail_class._safe_true;
        }
        else
        {
            @result = msclr._detail_class._safe_false;
        }
        return @result;
    }

    internal static unsafe void @ayu(std.ck* self)
    {
    }

    internal static unsafe std.fv* @eaz(std.cj* self)
    {
        return (std.fv*)self;
    }

    internal static unsafe std.fv* @eba(std.ck* self)
    {
        return (std.fv*)self;
    }

    internal static unsafe void @ayv(std.fv* __unnamed000, char** @_Ptr)
    {
    }

    internal static unsafe char** @ayw(char** @_Val)
    {
        return @_Val;
    }

    internal static unsafe std.fv* @aza(std.fv* self)
    {
        return self;
    }

    internal static unsafe std.ci._Bxty* @azb(std.ci._Bxty* self)
    {
        return self;
    }

    internal static unsafe void @azf(std.ci._Bxty* self)
    {
    }

    internal static unsafe void @azg(std.ci* self)
    {
    }

    internal static unsafe void @azh(std.cj* self)
    {
    }

    internal static unsafe void @azi(std.ck* self)
    {
    }

    internal static unsafe std.ci* @eat(std.cj* self)
    {
        return (std.ci*)self;
    }

    internal static unsafe std.ci* @eau(std.ck* self)
    {
        return (std.ci*)self;
    }

    internal static unsafe void @azj(char* @_Left, char* @_Right)
    {
        *@_Left = *@_Right;
    }

    /// <summary>
    /// Sets the inline empty state: length 0 at offset 16, capacity 7 at offset 20, and a
    /// terminating 0 in the first inline character.
    /// </summary>
    internal static unsafe void @azk(std.ag* self)
    {
        *(int*)((byte*)self + 16) = 0;
        *(int*)((byte*)self + 20) = 7;
        *(char*)self = (char)0;
    }

    /// <summary>
    /// Resets the average: the result at 32 is cleared, and both the running total at 48 and the
    /// count at 40 are set to 0.
    /// </summary>
    internal static unsafe void @azq(CPQDAField_Avg* self)
    {
        Module1.@axw((msclr.af*)((byte*)self + 32), null); /*m_avg*/
        *(double*)((byte*)self + 48) = 0.0;
        *(double*)((byte*)self + 40) = 0.0;
    }

    /// <summary>
    /// Stores total divided by count only when the count is positive. Example: 30 over 4 gives 7.5;
    /// with a count of 0 the result keeps whatever was set last.
    /// </summary>
    internal static unsafe void @azs(CPQDAField_Avg* self)
    {
        double @count = *(double*)((byte*)self + 40);
        if (@count > 0.0)
        {
            Module1.@axw((msclr.af*)((byte*)self + 32), *(double*)((byte*)self + 48) / @count);
        }
    }

    /// <summary>
    /// Gets a token through `duu` and `dul`, then returns its text with the same inline-or-heap
    /// rule used for wide strings.
    /// </summary>
    internal static unsafe char* @azt(CPQDTokenList* self)
    {
        std.ag* @token = dul(duu(self, false));
        char* @result = (char*)@token;
        if (*(uint*)((byte*)@token + 20) >= 8)  /*_Get_res*/
        {
            @result = *(char**)@token;
        }
        return @result;
    }

    internal static unsafe CPQDToken.Type @azu(CPQDToken* self)
    {
        return (CPQDToken.Type)(*(int*)((byte*)self + 4)) /*type*/;
    }

    /// <summary>
    /// Reads the type field at offset 4 of the token returned by `duu`.
    /// </summary>
    internal static unsafe CPQDToken.Type @azv(CPQDTokenList* self)
    {
        return (CPQDToken.Type)(*(int*)((byte*)duu(self, false) + 4));
    }

    /// <summary>
    /// Starts the counted result at 0.0 rather than null, so an empty input still yields a number.
    /// </summary>
    internal static unsafe void @baa(CPQDAField_Count* self)
    {
        Module1.@axw((msclr.af*)((byte*)self + 32), (double)0.0); /*m_avg*/
    }

    /// <summary>
    /// Resets the difference state: the result is nulled, the byte at 40 is cleared, the double at
    /// 56 is zeroed, and the int counter at 64 is zeroed.
    /// </summary>
    internal static unsafe void @bal(CPQDAField_Difference* self)
    {
        Module1.@axw((msclr.af*)((byte*)self + 32), null); /*m_avg*/
        *(sbyte*)((byte*)self + 40) = 0;
        *(double*)((byte*)self + 56) = 0.0;
        *(int*)((byte*)self + 64) = 0;
    }

    /// <summary>
    /// Publishes the double at 56 only after the counter at 64 has become positive; otherwise the
    /// result stays null.
    /// </summary>
    internal static unsafe void @ban(CPQDAField_Difference* self)
    {
        if (*(int*)((byte*)self + 64) > 0)
        {
            Module1.@axw((msclr.af*)((byte*)self + 32), *(double*)((byte*)self + 56)); /*m_avg*/
        }
    }

    internal static unsafe void @bas(CPQDAField_Max* self)
    {
        Module1.@axw((msclr.af*)((byte*)self + 32), null); /*m_avg*/
    }

    internal static unsafe void @bay(CPQDAField_Min* self)
    {
        Module1.@axw((msclr.af*)((byte*)self + 32), null); /*m_avg*/
    }

    /// <summary>
    /// After nulling the result, copies the int at offset 48 into offset 52.
    /// </summary>
    internal static unsafe void @bbe(CPQDAField_Percentile* self)
    {
        Module1.@axw((msclr.af*)((byte*)self + 32), /*m_avg*/
            null);

        *(int*)((byte*)self + 52) = *(int*)((byte*)self + 48);
    }

    /// <summary>
    /// Shell sort of `n` doubles into ascending order, in place. The gap starts at n/2 and halves
    /// until it reaches 1. Example: n = 5 runs gaps 2 and 1. For n below 2 nothing happens.
    /// </summary>
    internal static unsafe void @bbh(double* @v, int @n)
    {
        int @added;
        if ((@added = @n / 2) > 0)
        {
            do {
                int @j;
                if (@added < @n)
                {
                    // higher part of the list
                    int @left;
                    double *@right;
                    @left = 0;
                    double *@_p0 = @v + @added;
                    int @remaining = @n - @added;
                    // Each element from position `added` onward is carried backward in steps of
                    // `added` while the earlier element is larger. The last pass, with gap 1, is a
                    // plain insertion sort.
                    do {
                        @j = @left;
                        if (@left >= 0)
                        {
                            @right = @_p0;
                            do {
                                double @lower = @v[@j];
                                double @upper = *@right;
                                // The loop stops as soon as the pair is in order. NaN comparisons
                                // are false, so NaN values never trigger a swap.
                                if (!(@lower > @upper))
                                {
                                    break;
                                }
                                @v[@j] = @upper;
                                *@right = @lower;
                                @j -= @added;
                                @right -= @added;
                            } while (@j >= 0);
                        }
                        @left++;
                        @_p0++;
                    } while (--@remaining != 0);
                    // end of one round
                }
                @added = @added / 2;
            } while (@added > 0);
        }
    }

    /// <summary>
    /// Address of element `_Pos` in the double buffer; no bounds check is made.
    /// </summary>
    internal static unsafe double* @bbi(std.jb* self, uint @_Pos)
    {
        return *(double**)self + @_Pos;
    }

    /// <summary>
    /// Number of doubles, taken as end minus begin in bytes shifted right by 3. Example: 24 bytes
    /// gives 3.
    /// </summary>
    internal static unsafe uint @bbj(std.jb* self)
    {
        return (uint)((*(int*)((byte*)self + 4) - *(int*)self) >> 3) /*/ sizeof(double)*/;
    }

    /// <summary>
    /// Empties the buffer by moving the end pointer back to the start; the allocated storage is
    /// kept.
    /// </summary>
    internal static unsafe void @bbk(std.jb* self)
    {
        *(int*)((byte*)self + 4) = *(int*)self;
    }

    internal static unsafe void @bbl(std.jb* self, double* @_Val)
    {
        Module1.@bbm(self, @_Val);
    }

    internal static unsafe void @bbo(std.jb* self)
    {
        Module1.@bbw(self);
    }

    /// <summary>
    /// Zeroes begin, end and capacity, giving an empty buffer that owns no storage.
    /// </summary>
    internal static unsafe std.jb* @bbp(std.jb* self)
    {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)((byte*)self + 8) = 0;
        return self;
    }

    internal static unsafe double** @bbq(std.jc* self)
    {
        // Address of the second word, the end pointer.
        return (double**)((byte*)self + 4);
    }

    internal static unsafe double** @ebb(std.jc* self)
    {
        return (double**)((byte*)self + 4);
    }

    /// <summary>
    /// Address of the first word, the begin pointer.
    /// </summary>
    internal static unsafe double** @bbr(std.jc* self)
    {
        return (double**)self;
    }

    internal static unsafe double** @ebc(std.jc* self)
    {
        return (double**)self;
    }

    internal static unsafe std.jd* @bbs(std.jc* self)
    {
        return (std.jd*)self;
    }

    internal static unsafe void @bbt(std.jc* self)
    {
    }
}
