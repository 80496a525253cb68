/*
 * Reads and writes fields of native structures at fixed byte offsets, with each stored pointer
 * handled as a 4-byte int. Many of the helpers work on three-word buffers (words at offsets 0, 4
 * and 8), either of doubles (8-byte elements) or of pointers to CPQDAInput or
 * CPQDAInputRecord_SteadyStateSample (4-byte elements). They zero these buffers, count and index
 * them, step iterators, size their growth, allocate storage and copy with memmove. Other helpers
 * reset and finalise a standard-deviation accumulator, or read the current column value from a
 * Query's data reader and cache the column ordinal on first use. The rest build and release a
 * 56-byte steady-state sample record and map a format code to a byte width.
 */
using System;
using System.Data;
using System.Runtime.InteropServices;
using System.Security;
using msclr;
using PQView.PQDMLib;
using std;

internal partial class Module1
{
	/// <summary>
	/// Zeroes the three 4-byte words at offsets 0, 4 and 8 and returns the same pointer so the call
	/// can be chained. bcj, bcl, bfg, bfo, bgk, bgn, bkb and bkm repeat this pattern for their own
	/// types.
	/// </summary>
	internal unsafe static jc* bbu([In] jc* c)
	{
		*(int*)c = 0;
		ref int reference = ref *(int*)((nint)c + 4);
		reference = 0;
		reference = ref *(int*)((nint)c + 8);
		reference = 0;
		return c;
	}

	internal unsafe static void bbv([In] jb* c, [In] double* A_0, [In] double* A_1)
	{
	}

	internal unsafe static void bbx([In] jb* c, [In] double* _First, [In] double* _Last)
	{
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool bby([In] jb* c)
	{
		// Compares the word at offset 8 with the word at offset 4 and returns true when they
		// differ. bfr and bkq make the same test.
		return (*(int*)((nint)c + 8) != *(int*)((nint)c + 4)) ? true : false;
	}

	internal unsafe static jd* bbz([In] je* c)
	{
		return (jd*)c;
	}

	internal unsafe static double** bca([In] jc* c)
	{
		return (double**)((nint)c + 8);
	}

	internal unsafe static double** ebf([In] jc* c)
	{
		return (double**)((nint)c + 8);
	}

	internal unsafe static jf* bcb([In] jc* c)
	{
		return (jf*)c;
	}

	internal unsafe static jf* ebg([In] jc* c)
	{
		return (jf*)c;
	}

	internal unsafe static uint bcc([In] jb* c)
	{
		// Takes the distance from the word at offset 0 to the word at offset 8 and divides it by 8
		// to count doubles. For example, addresses 0x1000 and 0x1040 are 64 bytes apart, which
		// gives 8.
		return (uint)(*(int*)((nint)c + 8) - *(int*)c >> 3);
	}

	internal unsafe static jf* bce([In] je* c)
	{
		return (jf*)c;
	}

	internal unsafe static jf* ebh([In] je* c)
	{
		return (jf*)c;
	}

	internal unsafe static double* bcf([In] double* _Arg)
	{
		return _Arg;
	}

	internal unsafe static double* bcg([In] double* _Ptr)
	{
		return _Ptr;
	}

	internal unsafe static void bch([In] jd* __unnamed000, [In] double* _Ptr, [In] double* c)
	{
		*_Ptr = *c;
	}

	internal unsafe static je* bcj([In] je* c, [In] _Zero_then_variadic_args_t A_0)
	{
		*(int*)c = 0;
		ref int reference = ref *(int*)((nint)c + 4);
		reference = 0;
		reference = ref *(int*)((nint)c + 8);
		reference = 0;
		return c;
	}

	internal unsafe static void bck([In] double* _First, [In] double* _Last, [In] jd* _Al)
	{
	}

	internal unsafe static jf* bcl([In] jf* c)
	{
		*(int*)c = 0;
		ref int reference = ref *(int*)((nint)c + 4);
		reference = 0;
		reference = ref *(int*)((nint)c + 8);
		reference = 0;
		return c;
	}

	/// <summary>
	/// Picks a new element count for an 8-byte-element buffer. The current count (offset 8 minus
	/// offset 0, divided by 8) grows by half, and the result is never smaller than _Newsize. With a
	/// current count of 10 and _Newsize 11, the result is 10 + 5 = 15. With a current count of 0
	/// and _Newsize 1, it is 1.
	/// </summary>
	internal unsafe static uint bco([In] jb* c, [In] uint _Newsize)
	{
		uint num = (uint)(*(int*)((nint)c + 8) - *(int*)c >> 3);
		uint result;
		// 536870911 is the largest element count that bcr and bcu report. If adding half again
		// would pass that limit, _Newsize is returned unchanged so the sum cannot exceed it or
		// wrap.
		if (num > 536870911 - (num >> 1))
		{
			result = _Newsize;
		}
		else
		{
			uint num2 = (uint)(*(int*)((nint)c + 8) - *(int*)c >> 3);
			uint num3 = (num2 >> 1) + num2;
			result = ((num3 < _Newsize) ? _Newsize : num3);
		}
		return result;
	}

	internal unsafe static void bcp([In] jb* c, [In] double* _First, [In] double* _Last, [In] double* _Dest)
	{
		bcx(_First, _Last, _Dest, (jd*)c);
	}

	internal unsafe static double* bcq([In] jb* c, [In] double* _First, [In] double* _Last, [In] double* _Dest)
	{
		return bcx(_First, _Last, _Dest, (jd*)c);
	}

	internal unsafe static uint bcr([In] jb* c)
	{
		return 536870911u;
	}

	internal unsafe static double* bcs([In] jd* c, [In] uint _Count)
	{
		uint size = _Count << 3;
		// Counts above 536870911 are clamped to uint.MaxValue bytes because the shift would
		// otherwise wrap. For example, 536870912 << 3 is 2^32, which wraps to 0 and would look
		// like an empty request.
		if (536870911 < _Count)
		{
			size = uint.MaxValue;
		}
		void* result;
		if (size >= 4096)
		{
			result = atk(size);
		}
		else if (size != 0)
		{
			result = @new(size);
		}
		else
		{
			result = null;
		}
		return (double*)result;
	}

	internal unsafe static jd* bct([In] jd* c)
	{
		return c;
	}

	internal unsafe static uint bcu([In] jd* A_0)
	{
		return 536870911u;
	}

	internal unsafe static jd* ebd([In] jc* c)
	{
		return (jd*)c;
	}

	internal unsafe static void bcv([In] jb* c, [In] double* _First, [In] double* _Last, [In] double* _Dest, [In] al __unnamed003)
	{
		bcx(_First, _Last, _Dest, (jd*)c);
	}

	internal unsafe static jd* ebe([In] je* c)
	{
		return (jd*)c;
	}

	internal unsafe static void bcw([In] double* A_0, [In] double* A_1, [In] jd* A_2, [In] al A_3)
	{
	}

	/// <summary>
	/// Copies the byte range from _First up to _Last into _Dest and returns the address just past
	/// the last byte written. memmove is used so overlapping ranges are handled. bcp, bcq and bcv
	/// forward here, and bde and bdg do the same work without the allocator argument.
	/// </summary>
	internal unsafe static double* bcx([In] double* _First, [In] double* _Last, [In] double* _Dest, [In] jd* _Al)
	{
		uint num = (uint)((int)_Last - (int)_First);
		memmove(_Dest, _First, num);
		return (double*)((int)num + (nint)_Dest);
	}

	/// <summary>
	/// Reads the two pointers stored at _First and _Last and returns their distance in doubles. For
	/// example, stored addresses 0x2000 and 0x2018 are 24 bytes apart, which gives 3. bdb is
	/// identical.
	/// </summary>
	internal unsafe static int bcy([In] double** _First, [In] double** _Last)
	{
		return *(int*)_Last - *(int*)_First >> 3;
	}

	/// <summary>
	/// Converts an element count to a byte count, using uint.MaxValue for counts above 536870911 so
	/// the multiply by 8 cannot wrap. A count of 4 gives 32.
	/// </summary>
	internal static uint bcz([In] uint _Count)
	{
		uint num = _Count << 3;
		uint result = ((536870911 >= _Count) ? num : uint.MaxValue);
		num = result;
		return num;
	}

	internal unsafe static double* bda([In] double* _Ptr)
	{
		return _Ptr;
	}

	internal unsafe static int bdb([In] double** _First, [In] double** _Last, [In] random_access_iterator_tag __unnamed002)
	{
		return *(int*)_Last - *(int*)_First >> 3;
	}

	internal unsafe static double* bdc([In] double* _Src, [In] int __unnamed001)
	{
		return _Src;
	}

	internal unsafe static _Really_trivial_ptr_iterator_tag* bdd([In] _Really_trivial_ptr_iterator_tag* c, [In] double** A_0, [In] double** A_1)
	{
		return c;
	}

	internal unsafe static double* bde([In] double* _First, [In] double* _Last, [In] double* _Dest, [In] jd* __unnamed003, [In] _Really_trivial_ptr_iterator_tag __unnamed004, [In] al __unnamed005)
	{
		uint num = (uint)((int)_Last - (int)_First);
		memmove(_Dest, _First, num);
		return (double*)((int)num + (nint)_Dest);
	}

	/// <summary>
	/// Overwrites the 4-byte word at _It with the address in _UIt, which repositions the iterator
	/// held there. bhj does the same for pointer elements.
	/// </summary>
	internal unsafe static void bdf([In] double** _It, [In] double* _UIt)
	{
		*(int*)_It = (int)_UIt;
	}

	internal unsafe static double* bdg([In] double* _First, [In] double* _Last, [In] double* _Dest)
	{
		uint num = (uint)((int)_Last - (int)_First);
		memmove(_Dest, _First, num);
		return (double*)((int)num + (nint)_Dest);
	}

	/// <summary>
	/// Resets the accumulator before a new run. The slot at offset 32 gets null through axw, and
	/// the three doubles at offsets 40, 48 and 56 that bdn reads are set to 0.
	/// </summary>
	internal unsafe static void bdl([In] CPQDAField_StdDev* c)
	{
		msclr.af* destination = (msclr.af*)((nint)c + 32);
		axw(destination, null);
		*(double*)((nint)c + 40) = 0.0;
		*(double*)((nint)c + 48) = 0.0;
		*(double*)((nint)c + 56) = 0.0;
	}

	/// <summary>
	/// Computes sqrt((q*n - s*s) / ((n - 1)*n)) from n at offset 40, s at offset 48 and q at offset
	/// 56. If these hold the count, the sum and the sum of squares, this is the sample standard
	/// deviation. The result is passed to axw with the slot at offset 32.
	/// </summary>
	internal unsafe static void bdn([In] CPQDAField_StdDev* c)
	{
		double num = *(double*)((nint)c + 40);
		// Requiring n > 1 keeps the divisor (n - 1)*n from being zero. When n is 1 or less, the
		// slot at offset 32 keeps whatever it held before, such as the null that bdl stores.
		if (num > 1.0)
		{
			double num2 = *(double*)((nint)c + 48);
			double num3 = *(double*)((nint)c + 56);
			// Worked example for the values 1, 2 and 3: n = 3, s = 6 and q = 14. The variance is
			// (14*3 - 36) / (2*3) = 6/6 = 1, so the value passed on is 1.
			axw((msclr.af*)((nint)c + 32), Math.Sqrt((num3 * num - num2 * num2) / ((num - 1.0) * num)));
		}
	}

	internal unsafe static void bds([In] CPQDAField_Sum* c)
	{
		axw((msclr.af*)((nint)c + 32), null);
	}

	internal unsafe static void bdy([In] CPQDAField_Time* c)
	{
		axw((msclr.af*)((nint)c + 32), bxv(*(int*)((nint)c + 4) + 196));
	}

	/// <summary>
	/// Reads the current column value for this group. It looks up the reader through the object
	/// whose address is stored at offset 0, and stores the value via axw at offset 56.
	/// </summary>
	internal unsafe static void bec([In] CPQDAGroup* c)
	{
		// A negative int at offset 52 means the ordinal is not yet known. bon resolves it once
		// from the owner pointer and the two ag values at offsets 4 and 28, and later calls reuse
		// the cached ordinal.
		if (*(int*)((nint)c + 52) < 0)
		{
			*(int*)((nint)c + 52) = bon(*(int*)c, (ag*)((nint)c + 4), (ag*)((nint)c + 28));
		}
		// The GCHandle for the Query sits 132 bytes into the owner object. The Query's m_pReader
		// is indexed as an IDataRecord by the cached ordinal.
		object value = ((IDataRecord)beg((ji*)(*(int*)c + 132)).m_pReader)[*(int*)((nint)c + 52)];
		axw((msclr.af*)((nint)c + 56), value);
	}

	/// <summary>
	/// Returns true when the value held at offset 56 (read through ayr) is not Equals to the
	/// reader's current value at the ordinal in offset 52. This method does not resolve the ordinal
	/// itself, so bec must have run first to fill offset 52.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool bed([In] CPQDAGroup* c)
	{
		Query query = beg((ji*)(*(int*)c + 132));
		Query query2 = query;
		return !ayr((iy*)((nint)c + 56)).Equals(((IDataRecord)query2.m_pReader)[*(int*)((nint)c + 52)]);
	}

	internal unsafe static Query bee([In] jh* c)
	{
		return beg((ji*)c);
	}

	internal unsafe static object bef([In] msclr.af* c)
	{
		return ayr((iy*)c);
	}

	/// <summary>
	/// Rebuilds a GCHandle from the 4-byte value at c and casts its Target to Query. That value
	/// must come from a handle that is still allocated. bee calls this with its own pointer.
	/// </summary>
	[SecuritySafeCritical]
	internal unsafe static Query beg([In] ji* c)
	{
		IntPtr value = new IntPtr(*(int*)c);
		GCHandle gCHandle = (GCHandle)value;
		return (Query)gCHandle.Target;
	}

	internal unsafe static object bek([In] CPQDAInput* c)
	{
		return new object();
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool beq([In] CPQDAInputBuffer* c, [In] CPQDDateTime* dt)
	{
		return true;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool ber([In] CPQDAInputBuffer* c, [In] CPQDDateTime* dt, [In] [MarshalAs(UnmanagedType.U1)] bool bNext)
	{
		return false;
	}

	internal unsafe static object bes([In] CPQDAInputBuffer* c, [In] CPQDAInput* input)
	{
		return new object();
	}

	internal unsafe static void bet([In] CPQDAInputBuffer* c)
	{
	}

	internal unsafe static void beu([In] CPQDAInputBuffer* c)
	{
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool bev([In] jj* c, [In] jj* _Right)
	{
		return (*(int*)c != *(int*)_Right) ? true : false;
	}

	internal unsafe static CPQDAInput** bex([In] jk* c)
	{
		return (CPQDAInput**)*(int*)c;
	}

	internal unsafe static jk* bey([In] jk* c)
	{
		*(int*)c = 0;
		return c;
	}

	internal unsafe static jk* bez([In] jl* c, [In] jk* d)
	{
		*(int*)d = *(int*)((nint)c + 4);
		return d;
	}

	internal unsafe static jk* bfa([In] jl* c, [In] jk* d)
	{
		*(int*)d = *(int*)c;
		return d;
	}

	internal unsafe static void bfc([In] jl* c, [In] CPQDAInput** _Val)
	{
		bfd(c, _Val);
	}

	internal unsafe static void bff([In] jl* c)
	{
		bfq(c);
	}

	internal unsafe static jl* bfg([In] jl* c)
	{
		*(int*)c = 0;
		ref int reference = ref *(int*)((nint)c + 4);
		reference = 0;
		reference = ref *(int*)((nint)c + 8);
		reference = 0;
		return c;
	}

	/// <summary>
	/// Assigns the text of _Right to c through aym, and skips the copy when both point to the same
	/// object. The length is read from offset 16 of _Right.
	/// </summary>
	internal unsafe static ag* ayp([In] ag* c, [In] ag* _Right)
	{
		if (c != (ag*)_Right)
		{
			char* ptr = (char*)_Right;
			// When the word at offset 20 is 8 or more, the characters are at the address stored at
			// offset 0. Otherwise they start inline at offset 0. With 12 at offset 20, for
			// example, the stored address is followed.
			if (8u <= (uint)(*(int*)((nint)_Right + 20)))
			{
				ptr = (char*)*(int*)_Right;
			}
			aym(c, ptr, (uint)(*(int*)((nint)_Right + 16)));
		}
		return c;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool bfh([In] jj* c, [In] jj* _Right)
	{
		return *(int*)c == *(int*)_Right;
	}

	internal unsafe static CPQDAInput** bfi([In] jj* c)
	{
		return (CPQDAInput**)*(int*)c;
	}

	internal unsafe static jj* bfj([In] jj* c)
	{
		*(int*)c = 0;
		return c;
	}

	internal unsafe static jk* bew([In] jk* c)
	{
		*(int*)c = *(int*)c + 4;
		return c;
	}

	internal unsafe static jk* bey([In] jk* c, [In] CPQDAInput** _Parg, [In] _Container_base0* _Pvector)
	{
		*(int*)c = (int)_Parg;
		return c;
	}

	internal unsafe static CPQDAInput*** bfk([In] jm* c)
	{
		return (CPQDAInput***)((nint)c + 4);
	}

	internal unsafe static CPQDAInput*** bfl([In] jm* c)
	{
		return (CPQDAInput***)c;
	}

	internal unsafe static jn* bfm([In] jm* c)
	{
		return (jn*)c;
	}

	internal unsafe static jo* bfn([In] jm* c)
	{
		return (jo*)c;
	}

	internal unsafe static jm* bfo([In] jm* c)
	{
		*(int*)c = 0;
		ref int reference = ref *(int*)((nint)c + 4);
		reference = 0;
		reference = ref *(int*)((nint)c + 8);
		reference = 0;
		return c;
	}

	internal unsafe static void bfp([In] jl* c, [In] CPQDAInput** A_0, [In] CPQDAInput** A_1)
	{
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool bfr([In] jl* c)
	{
		return (*(int*)((nint)c + 8) != *(int*)((nint)c + 4)) ? true : false;
	}

	internal unsafe static void bfs([In] ck* c, [In] fv* _Al)
	{
	}

	internal unsafe static jn* bft([In] jp* c)
	{
		return (jn*)c;
	}

	internal unsafe static jo* bfu([In] jp* c)
	{
		return (jo*)c;
	}

	internal unsafe static void bfv([In] jj* c, [In] jj* _Right)
	{
	}

	internal unsafe static jj* bfw([In] jj* c)
	{
		*(int*)c = *(int*)c + 4;
		return c;
	}

	internal unsafe static jj* bfj([In] jj* c, [In] CPQDAInput** _Parg, [In] _Container_base0* _Pvector)
	{
		*(int*)c = (int)_Parg;
		return c;
	}

	internal unsafe static CPQDAInput*** bfx([In] jm* c)
	{
		return (CPQDAInput***)((nint)c + 8);
	}

	internal unsafe static CPQDAInput*** ebp([In] jm* c)
	{
		return (CPQDAInput***)((nint)c + 8);
	}

	internal unsafe static CPQDAInput*** ebj([In] jm* c)
	{
		return (CPQDAInput***)((nint)c + 4);
	}

	internal unsafe static void bfy([In] jm* c)
	{
	}

	internal unsafe static void bfz([In] jl* c, [In] CPQDAInput** _First, [In] CPQDAInput** _Last)
	{
	}

	internal unsafe static uint bga([In] jl* c)
	{
		// Returns the element count of a pointer buffer, from offset 0 to offset 8 divided by 4.
		// bgu uses offset 4 instead.
		return (uint)(*(int*)((nint)c + 8) - *(int*)c >> 2);
	}

	internal unsafe static CPQDAInput*** ebk([In] jm* c)
	{
		return (CPQDAInput***)c;
	}

	internal unsafe static jn* ebl([In] jm* c)
	{
		return (jn*)c;
	}

	internal unsafe static jn* ebn([In] jp* c)
	{
		return (jn*)c;
	}

	internal unsafe static jn* bgc([In] jn* _Val)
	{
		return _Val;
	}

	internal unsafe static CPQDAInput** bgd([In] CPQDAInput** _First, [In] CPQDAInput** _Last, [In] CPQDAInput** _Dest)
	{
		uint num = (uint)((int)_Last - (int)_First);
		memmove(_Dest, _First, num);
		return (CPQDAInput**)((int)num + (nint)_Dest);
	}

	internal unsafe static CPQDAInput** bge([In] CPQDAInput** _Ptr)
	{
		return _Ptr;
	}

	internal unsafe static void bgf([In] jo* __unnamed000, [In] CPQDAInput** _Ptr)
	{
	}

	internal unsafe static CPQDAInput** bgg([In] CPQDAInput** _Arg)
	{
		return _Arg;
	}

	internal unsafe static void bgh([In] jo* __unnamed000, [In] CPQDAInput** _Ptr, [In] CPQDAInput** c)
	{
		*(int*)_Ptr = *(int*)c;
	}

	internal unsafe static ag* bgj([In] ag* _Val)
	{
		return _Val;
	}

	internal unsafe static jp* bgk([In] jp* c, [In] _Zero_then_variadic_args_t A_0)
	{
		*(int*)c = 0;
		ref int reference = ref *(int*)((nint)c + 4);
		reference = 0;
		reference = ref *(int*)((nint)c + 8);
		reference = 0;
		return c;
	}

	internal unsafe static void bgl([In] fv* _Left, [In] fv* _Right)
	{
	}

	internal unsafe static void bgm([In] CPQDAInput** _First, [In] CPQDAInput** _Last, [In] jo* _Al)
	{
	}

	internal unsafe static jn* bgn([In] jn* c)
	{
		*(int*)c = 0;
		ref int reference = ref *(int*)((nint)c + 4);
		reference = 0;
		reference = ref *(int*)((nint)c + 8);
		reference = 0;
		return c;
	}

	/// <summary>
	/// Growth rule for 4-byte-element buffers, the same as bco, with 1073741823 as the element
	/// limit. With a current count of 6 and _Newsize 7, the result is 6 + 3 = 9.
	/// </summary>
	internal unsafe static uint bgq([In] jl* c, [In] uint _Newsize)
	{
		uint num = (uint)(*(int*)((nint)c + 8) - *(int*)c >> 2);
		uint result;
		if (num > 1073741823 - (num >> 1))
		{
			result = _Newsize;
		}
		else
		{
			uint num2 = (uint)(*(int*)((nint)c + 8) - *(int*)c >> 2);
			uint num3 = (num2 >> 1) + num2;
			result = ((num3 < _Newsize) ? _Newsize : num3);
		}
		return result;
	}

	internal unsafe static void bgr([In] jl* c, [In] CPQDAInput** _First, [In] CPQDAInput** _Last, [In] CPQDAInput** _Dest)
	{
		bhc(_First, _Last, _Dest, (jo*)c);
	}

	internal unsafe static CPQDAInput** bgs([In] jl* c, [In] CPQDAInput** _First, [In] CPQDAInput** _Last, [In] CPQDAInput** _Dest)
	{
		return bhc(_First, _Last, _Dest, (jo*)c);
	}

	internal unsafe static uint bgt([In] jl* c)
	{
		return 1073741823u;
	}

	internal unsafe static uint bgu([In] jl* c)
	{
		// Returns the distance in pointers from offset 0 to offset 4. For example, 0x3000 and
		// 0x3010 give 4.
		return (uint)(*(int*)((nint)c + 4) - *(int*)c >> 2);
	}

	internal unsafe static CPQDAInput** bgv([In] jo* c, [In] uint _Count)
	{
		uint size = _Count << 2;
		// Counts above 1073741823 are clamped to uint.MaxValue bytes because the shift by 2 would
		// wrap. For example, 2^30 << 2 becomes 0.
		if (1073741823 < _Count)
		{
			size = uint.MaxValue;
		}
		void* result;
		if (size >= 4096)
		{
			result = atk(size);
		}
		else if (size != 0)
		{
			result = @new(size);
		}
		else
		{
			result = null;
		}
		return (CPQDAInput**)result;
	}

	internal unsafe static jo* bgw([In] jo* c)
	{
		return c;
	}

	internal unsafe static uint bgx([In] jo* A_0)
	{
		return 1073741823u;
	}

	internal unsafe static jo* ebm([In] jm* c)
	{
		return (jo*)c;
	}

	internal unsafe static void bgy([In] jl* c, [In] CPQDAInput** _First, [In] CPQDAInput** _Last, [In] CPQDAInput** _Dest, [In] al __unnamed003)
	{
		bhc(_First, _Last, _Dest, (jo*)c);
	}

	internal unsafe static jo* ebo([In] jp* c)
	{
		return (jo*)c;
	}

	internal unsafe static _Really_trivial_ptr_iterator_tag* bgz([In] _Really_trivial_ptr_iterator_tag* c, [In] CPQDAInput*** A_0, [In] CPQDAInput*** A_1)
	{
		return c;
	}

	internal unsafe static CPQDAInput** bha([In] CPQDAInput** _First, [In] CPQDAInput** _Last, [In] CPQDAInput** _Dest, [In] _Trivially_copyable_ptr_iterator_tag __unnamed003)
	{
		uint num = (uint)((int)_Last - (int)_First);
		memmove(_Dest, _First, num);
		return (CPQDAInput**)((int)num + (nint)_Dest);
	}

	internal unsafe static void bgl([In] fv* A_0, [In] fv* A_1, [In] bb A_2)
	{
	}

	internal unsafe static void bhb([In] CPQDAInput** A_0, [In] CPQDAInput** A_1, [In] jo* A_2, [In] al A_3)
	{
	}

	/// <summary>
	/// memmove copy for CPQDAInput pointer ranges, returning _Dest advanced by the number of bytes
	/// copied. bgr, bgs and bgy forward here, and bgd, bha, bhe and bhi do the same work.
	/// </summary>
	internal unsafe static CPQDAInput** bhc([In] CPQDAInput** _First, [In] CPQDAInput** _Last, [In] CPQDAInput** _Dest, [In] jo* _Al)
	{
		uint num = (uint)((int)_Last - (int)_First);
		memmove(_Dest, _First, num);
		return (CPQDAInput**)((int)num + (nint)_Dest);
	}

	/// <summary>
	/// Returns the number of pointers between the addresses stored at _First and _Last. A 12-byte
	/// gap gives 3. bhg is identical.
	/// </summary>
	internal unsafe static int bhd([In] CPQDAInput*** _First, [In] CPQDAInput*** _Last)
	{
		return *(int*)_Last - *(int*)_First >> 2;
	}

	internal unsafe static CPQDAInput** bhe([In] CPQDAInput** _First, [In] CPQDAInput** _Last, [In] CPQDAInput** _Dest)
	{
		uint num = (uint)((int)_Last - (int)_First);
		memmove(_Dest, _First, num);
		return (CPQDAInput**)((int)num + (nint)_Dest);
	}

	internal unsafe static CPQDAInput** bhf([In] CPQDAInput** _Ptr)
	{
		return _Ptr;
	}

	internal unsafe static int bhg([In] CPQDAInput*** _First, [In] CPQDAInput*** _Last, [In] random_access_iterator_tag __unnamed002)
	{
		return *(int*)_Last - *(int*)_First >> 2;
	}

	internal unsafe static CPQDAInput** bhh([In] CPQDAInput** _Src, [In] int __unnamed001)
	{
		return _Src;
	}

	internal unsafe static CPQDAInput** bhi([In] CPQDAInput** _First, [In] CPQDAInput** _Last, [In] CPQDAInput** _Dest, [In] jo* __unnamed003, [In] _Really_trivial_ptr_iterator_tag __unnamed004, [In] al __unnamed005)
	{
		uint num = (uint)((int)_Last - (int)_First);
		memmove(_Dest, _First, num);
		return (CPQDAInput**)((int)num + (nint)_Dest);
	}

	internal unsafe static void bhj([In] CPQDAInput*** _It, [In] CPQDAInput** _UIt)
	{
		*(int*)_It = (int)_UIt;
	}

	/// <summary>
	/// Converts a pointer count to bytes, using uint.MaxValue for counts above 1073741823. A count
	/// of 5 gives 20.
	/// </summary>
	internal static uint bhm([In] uint _Count)
	{
		uint num = _Count << 2;
		uint result = ((1073741823 >= _Count) ? num : uint.MaxValue);
		num = result;
		return num;
	}

	internal unsafe static void bhn([In] _Iterator_base0* c, [In] void* A_0)
	{
	}

	internal unsafe static object bhw([In] CPQDAInputBuffer_Field* c, [In] CPQDAInput* input)
	{
		return ayt((msclr.af*)((nint)c + 100));
	}

	internal unsafe static void bhx([In] CPQDAInputBuffer_Field* c)
	{
		axw((msclr.af*)((nint)c + 100), null);
	}

	/// <summary>
	/// Follows the same lazy-ordinal pattern as bec, with different offsets. The owner address is
	/// at offset 28, the ag values are at offsets 48 and 72, the cached ordinal is at offset 96
	/// (negative until resolved), and the value goes via axw to offset 100. bhw reads that slot
	/// back through ayt, and bhx passes null to axw for it.
	/// </summary>
	internal unsafe static void bhy([In] CPQDAInputBuffer_Field* c)
	{
		if (*(int*)((nint)c + 96) < 0)
		{
			*(int*)((nint)c + 96) = bon(*(int*)((nint)c + 28), (ag*)((nint)c + 48), (ag*)((nint)c + 72));
		}
		object value = ((IDataRecord)beg((ji*)(*(int*)((nint)c + 28) + 132)).m_pReader)[*(int*)((nint)c + 96)];
		axw((msclr.af*)((nint)c + 100), value);
	}

	internal unsafe static fv* bij([In] fv* _Arg)
	{
		return _Arg;
	}

	internal unsafe static fv* bil([In] fv* _Arg)
	{
		return _Arg;
	}

	internal unsafe static ci* bim([In] ci* _Val)
	{
		return _Val;
	}

	internal unsafe static ag* bio([In] ag* _Arg)
	{
		return _Arg;
	}

	/// <summary>
	/// Finds the characters of _Right the same way as ayp, then hands them and the length from
	/// offset 16 to the three-argument bic overload. It has no self-check, unlike ayp. bid forwards
	/// here.
	/// </summary>
	internal unsafe static ag* bic([In] ag* c, [In] ag* _Right)
	{
		char* ptr = (char*)_Right;
		if (8u <= (uint)(*(int*)((nint)_Right + 20)))
		{
			ptr = (char*)*(int*)_Right;
		}
		return bic(c, ptr, (uint)(*(int*)((nint)_Right + 16)));
	}

	internal unsafe static ag* bid([In] ag* c, [In] ag* _Right)
	{
		return bic(c, _Right);
	}

	internal unsafe static uint bir([In] ag* c)
	{
		return (uint)(*(int*)((nint)c + 16));
	}

	internal unsafe static object bix([In] CPQDAInput_SteadyStateSample* c)
	{
		return ayt((msclr.af*)((nint)c + 40));
	}

	/// <summary>
	/// Calls bji to release the block at offset 40. Only when bit 1 of A_0 is set does it also free
	/// the record itself as 56 bytes, so callers can release the contents without freeing the
	/// record.
	/// </summary>
	internal unsafe static void* bje([In] CPQDAInputRecord_SteadyStateSample* c, [In] uint A_0)
	{
		bji(c);
		if ((A_0 & 1) != 0)
		{
			delete(c, 56u);
		}
		return c;
	}

	/// <summary>
	/// Each block at offsets 8 and 24 is 16 bytes: two shorts, an int and a double, all set to
	/// zero. The input buffer pointer goes to offset 0, and the word at offset 28 of that buffer is
	/// copied to offset 4. The four words from offset 40 to 52 start at zero, so bji sees no block
	/// to free.
	/// </summary>
	internal unsafe static CPQDAInputRecord_SteadyStateSample* bjh([In] CPQDAInputRecord_SteadyStateSample* c, [In] CPQDAInputBuffer_SteadyStateSample* pInputBuffer)
	{
		*(short*)((nint)c + 8) = 0;
		*(short*)((nint)c + 8 + 2) = 0;
		*(int*)((nint)c + 8 + 4) = 0;
		*(double*)((nint)c + 8 + 8) = 0.0;
		*(short*)((nint)c + 24) = 0;
		*(short*)((nint)c + 24 + 2) = 0;
		*(int*)((nint)c + 24 + 4) = 0;
		*(double*)((nint)c + 24 + 8) = 0.0;
		*(int*)c = (int)pInputBuffer;
		*(int*)((nint)c + 4) = *(int*)((nint)pInputBuffer + 28);
		*(int*)((nint)c + 40) = 0;
		*(int*)((nint)c + 44) = 0;
		*(int*)((nint)c + 48) = 0;
		*(int*)((nint)c + 52) = 0;
		return c;
	}

	/// <summary>
	/// Only a non-zero word at offset 40 is passed to dyv. The word is then zeroed, so a second
	/// call does nothing.
	/// </summary>
	internal unsafe static void bji([In] CPQDAInputRecord_SteadyStateSample* c)
	{
		uint num = (uint)(*(int*)((nint)c + 40));
		if (num != 0)
		{
			dyv((void*)num);
			*(int*)((nint)c + 40) = 0;
		}
	}

	/// <summary>
	/// Maps the low byte of format to a width. Codes 1, 2, 5 and 10 give 1; codes 3, 6 and 11 give
	/// 2; codes 4, 7 and 8 give 4; codes 9 and 13 give 8; codes 12 and 14 give 16; code 15 gives
	/// 12; code 16 gives 24; and code 17 gives 32. Any other code, including 0, gives 0.
	/// </summary>
	internal static int bjm([In] short format)
	{
		int result = 0;
		// The high byte is masked off before subtracting 1. For example, 0x0109 becomes 9, which
		// falls in case 8 and returns 8.
		switch ((format & 0xFF) - 1)
		{
		case 0:
		case 1:
		case 4:
		case 9:
			result = 1;
			break;
		case 2:
		case 5:
		case 10:
			result = 2;
			break;
		case 3:
		case 6:
		case 7:
			result = 4;
			break;
		case 8:
			result = 8;
			break;
		case 11:
			result = 16;
			break;
		case 12:
			result = 8;
			break;
		case 13:
			result = 16;
			break;
		case 14:
			result = 12;
			break;
		case 15:
			result = 24;
			break;
		case 16:
			result = 32;
			break;
		}
		return result;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool bjn([In] kb* c, [In] kb* _Right)
	{
		return *(int*)c != *(int*)_Right;
	}

	internal unsafe static CPQDAInputRecord_SteadyStateSample** bjp([In] ke* c)
	{
		return (CPQDAInputRecord_SteadyStateSample**)*(int*)c;
	}

	internal unsafe static ke* bjq([In] ke* c)
	{
		*(int*)c = 0;
		return c;
	}

	internal unsafe static CPQDAInputRecord_SteadyStateSample** bjr([In] kf* c, [In] uint _Pos)
	{
		// Returns the address of element _Pos, which is the stored base plus _Pos*4, without
		// checking _Pos against the count. For example, position 3 is base + 12. bkc does the same
		// for CPQDAInput pointers.
		return (CPQDAInputRecord_SteadyStateSample**)((int)(_Pos * 4) + *(int*)c);
	}

	internal unsafe static uint bjs([In] kf* c)
	{
		// Returns the number of record pointers from offset 0 to offset 4.
		return (uint)(*(int*)((nint)c + 4) - *(int*)c >> 2);
	}

	internal unsafe static ke* bjt([In] kf* c, [In] ke* d)
	{
		*(int*)d = *(int*)((nint)c + 4);
		return d;
	}

	internal unsafe static ke* bju([In] kf* c, [In] ke* d)
	{
		*(int*)d = *(int*)c;
		return d;
	}

	internal unsafe static void bjv([In] kf* c)
	{
		*(int*)((nint)c + 4) = *(int*)c;
	}

	internal unsafe static void bjx([In] kf* c, [In] CPQDAInputRecord_SteadyStateSample** _Val)
	{
		bjy(c, _Val);
	}

	internal unsafe static void bka([In] kf* c)
	{
		bko(c);
	}

	internal unsafe static kf* bkb([In] kf* c)
	{
		*(int*)c = 0;
		ref int reference = ref *(int*)((nint)c + 4);
		reference = 0;
		reference = ref *(int*)((nint)c + 8);
		reference = 0;
		return c;
	}

	internal unsafe static CPQDAInput** bkc([In] jl* c, [In] uint _Pos)
	{
		return (CPQDAInput**)((int)(_Pos * 4) + *(int*)c);
	}

	internal unsafe static void bkd([In] kg* c)
	{
		bkr(c);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool bke([In] kb* c, [In] kb* _Right)
	{
		return *(int*)c == *(int*)_Right;
	}

	internal unsafe static CPQDAInputRecord_SteadyStateSample** bkf([In] kb* c)
	{
		return (CPQDAInputRecord_SteadyStateSample**)*(int*)c;
	}

	internal unsafe static kb* bkg([In] kb* c)
	{
		*(int*)c = 0;
		return c;
	}

	internal unsafe static ke* bjo([In] ke* c)
	{
		*(int*)c = *(int*)c + 4;
		return c;
	}

	internal unsafe static ke* bjq([In] ke* c, [In] CPQDAInputRecord_SteadyStateSample** _Parg, [In] _Container_base0* _Pvector)
	{
		*(int*)c = (int)_Parg;
		return c;
	}

	internal unsafe static CPQDAInputRecord_SteadyStateSample*** bkh([In] kh* c)
	{
		return (CPQDAInputRecord_SteadyStateSample***)((nint)c + 4);
	}

	internal unsafe static CPQDAInputRecord_SteadyStateSample*** ebt([In] kh* c)
	{
		return (CPQDAInputRecord_SteadyStateSample***)((nint)c + 4);
	}

	internal unsafe static CPQDAInputRecord_SteadyStateSample*** bki([In] kh* c)
	{
		return (CPQDAInputRecord_SteadyStateSample***)c;
	}

	internal unsafe static CPQDAInputRecord_SteadyStateSample*** ebu([In] kh* c)
	{
		return (CPQDAInputRecord_SteadyStateSample***)c;
	}

	internal unsafe static ki* bkj([In] kh* c)
	{
		return (ki*)c;
	}

	internal unsafe static kj* bkk([In] kh* c)
	{
		return (kj*)c;
	}

	internal unsafe static void bkl([In] kh* c)
	{
	}

	internal unsafe static kh* bkm([In] kh* c)
	{
		*(int*)c = 0;
		ref int reference = ref *(int*)((nint)c + 4);
		reference = 0;
		reference = ref *(int*)((nint)c + 8);
		reference = 0;
		return c;
	}

	internal unsafe static void bkn([In] kf* c, [In] CPQDAInputRecord_SteadyStateSample** A_0, [In] CPQDAInputRecord_SteadyStateSample** A_1)
	{
	}

	internal unsafe static void bkp([In] kf* c, [In] CPQDAInputRecord_SteadyStateSample** _First, [In] CPQDAInputRecord_SteadyStateSample** _Last)
	{
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal unsafe static bool bkq([In] kf* c)
	{
		return (*(int*)((nint)c + 8) != *(int*)((nint)c + 4)) ? true : false;
	}

	internal unsafe static ki* bks([In] kk* c)
	{
		return (ki*)c;
	}

	internal unsafe static kj* bkt([In] kk* c)
	{
		return (kj*)c;
	}

	internal unsafe static void bku([In] kb* c, [In] kb* _Right)
	{
	}

	internal unsafe static kb* bkv([In] kb* c)
	{
		*(int*)c = *(int*)c + 4;
		return c;
	}

	internal unsafe static kb* bkg([In] kb* c, [In] CPQDAInputRecord_SteadyStateSample** _Parg, [In] _Container_base0* _Pvector)
	{
		*(int*)c = (int)_Parg;
		return c;
	}

	internal unsafe static CPQDAInputRecord_SteadyStateSample*** bkw([In] kh* c)
	{
		return (CPQDAInputRecord_SteadyStateSample***)((nint)c + 8);
	}

	internal unsafe static CPQDAInputRecord_SteadyStateSample*** ebz([In] kh* c)
	{
		return (CPQDAInputRecord_SteadyStateSample***)((nint)c + 8);
	}

	internal unsafe static ki* ebv([In] kh* c)
	{
		return (ki*)c;
	}

	internal unsafe static uint bkx([In] kf* c)
	{
		// Returns the number of record pointers from offset 0 to offset 8. This differs from bjs,
		// which stops at offset 4.
		return (uint)(*(int*)((nint)c + 8) - *(int*)c >> 2);
	}
}
