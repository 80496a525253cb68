/*
 * Works directly on raw memory blocks by byte offset, standing in for container, string, iterator,
 * date and handle operations. Pointer-sized fields are read and written as 32-bit ints, so every
 * layout here assumes 4-byte pointers. Several block types are handled as three consecutive words
 * at offsets 0, 4 and 8: counts come from subtracting two words and shifting by the element size,
 * and zero-filling all three words gives an empty block. Strings keep their length at offset 16
 * and a value at offset 20 that decides whether characters sit inline at offset 0 or behind a
 * pointer stored there. GCHandle helpers pair an Alloc that stores a handle into a slot with a
 * Free that reads it back and zeroes the slot.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Security;
using PQView.PQDMLib;

internal partial class Module1
{
    /// <summary>
    /// Returns the address of the word at offset 8 of self, so the caller can read or overwrite
    /// that pointer in place; bla and blb do the same for offsets 4 and 0.
    /// </summary>
    internal static unsafe CPQDToken** bkz(std.kl* self)
    {
        CPQDToken** result = (CPQDToken**)((IntPtr)((void*)self) + 8);
        return result;
    }

    internal static unsafe CPQDToken** bla(std.kl* self)
    {
        CPQDToken** result = (CPQDToken**)((IntPtr)((void*)self) + 4);
        return result;
    }

    internal static unsafe CPQDToken** blb(std.kl* self)
    {
        return (CPQDToken**)((void*)self);
    }

    /// <summary>
    /// Reinterprets self as a std.km pointer at the same address; no bytes are moved.
    /// </summary>
    internal static unsafe std.km* blc(std.kl* self)
    {
        return (std.km*)((void*)self);
    }

    internal static unsafe void bld(std.kl* self)
    {
    }

    internal static unsafe void ble(std.kg* self, CPQDToken* _First, CPQDToken* _Last)
    {
    }

    /// <summary>
    /// Subtracts the word at offset 0 from the word at offset 8 and shifts right by 4, giving a
    /// count of 16-byte units, so a 64-byte gap yields 4. The subtraction is done as int before the
    /// cast, so the word at offset 8 must not lie below the one at offset 0.
    /// </summary>
    internal static unsafe uint blf(std.kg* self)
    {
        return (uint)(*(int*)((IntPtr)((void*)self) + 8) - *(int*)((void*)self) >> 4);
    }

    internal static unsafe std.ki* ebx(std.kk* self)
    {
        return (std.ki*)((void*)self);
    }

    internal static unsafe std.km* blh(std.kn* self)
    {
        return (std.km*)((void*)self);
    }

    /// <summary>
    /// Same offsets as bkz and blb: offset 8 here, offset 0 in ecc.
    /// </summary>
    internal static unsafe CPQDToken** eca(std.kl* self)
    {
        return (CPQDToken**)((IntPtr)((void*)self) + 8);
    }

    internal static unsafe CPQDToken** ecc(std.kl* self)
    {
        return (CPQDToken**)((void*)self);
    }

    internal static unsafe std.ko* bli(std.kl* self)
    {
        return (std.ko*)((void*)self);
    }

    internal static unsafe std.ko* blj(std.kn* self)
    {
        return (std.ko*)((void*)self);
    }

    internal static unsafe std.ko* ecf(std.kl* self)
    {
        return (std.ko*)((void*)self);
    }

    internal static unsafe std.ko* ecg(std.kn* self)
    {
        return (std.ko*)((void*)self);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool blk(std.ag* _Left, char* _Right)
    {
        // Delegates to bme, so the result is true only when the string at _Left has exactly the
        // length and characters of the zero-terminated text at _Right.
        return bme(_Left, _Right);
    }

    internal static unsafe std.ki* bll(std.ki* _Val)
    {
        return _Val;
    }

    /// <summary>
    /// Copies the bytes between _First and _Last to _Dest with memmove, which handles overlapping
    /// ranges, and returns the pointer just past the last copied element; a 3-element range of
    /// 4-byte pointers returns _Dest plus 12 bytes. bmi, bml, bmp and bmt repeat this body.
    /// </summary>
    internal static unsafe CPQDAInputRecord_SteadyStateSample** blm(CPQDAInputRecord_SteadyStateSample** _First, CPQDAInputRecord_SteadyStateSample** _Last, CPQDAInputRecord_SteadyStateSample** _Dest)
    {
        uint num = (uint)((byte*)_Last - (byte*)_First);
        memmove((void*)_Dest, (void*)_First, num);
        return (CPQDAInputRecord_SteadyStateSample**)((byte*)_Dest + num);
    }

    internal static unsafe CPQDAInputRecord_SteadyStateSample** bln(CPQDAInputRecord_SteadyStateSample** _Ptr)
    {
        return _Ptr;
    }

    internal static unsafe void blo(std.kj* allocator, CPQDAInputRecord_SteadyStateSample** _Ptr)
    {
    }

    internal static unsafe CPQDAInputRecord_SteadyStateSample** blp(CPQDAInputRecord_SteadyStateSample** _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Copies a single 32-bit value from source into _Ptr; the allocator argument is not read.
    /// </summary>
    internal static unsafe void blq(std.kj* allocator, CPQDAInputRecord_SteadyStateSample** _Ptr, CPQDAInputRecord_SteadyStateSample** source)
    {
        *(int*)((void*)_Ptr) = *(int*)((void*)source);
    }

    /// <summary>
    /// Zeroes the three words at offsets 0, 4 and 8, so every count computed from them is zero; the
    /// tag only selects this overload.
    /// </summary>
    internal static unsafe std.kk* bls(std.kk* self, std._Zero_then_variadic_args_t tag)
    {
        *(int*)((void*)self) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(int*)((IntPtr)((void*)self) + 8) = 0;
        return self;
    }

    internal static unsafe void blt(CPQDAInputRecord_SteadyStateSample** _First, CPQDAInputRecord_SteadyStateSample** _Last, std.kj* _Al)
    {
    }

    internal static unsafe void blu(CPQDToken* _First, CPQDToken* _Last, std.km* _Al)
    {
    }

    internal static unsafe std.ki* blv(std.ki* self)
    {
        *(int*)((void*)self) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(int*)((IntPtr)((void*)self) + 8) = 0;
        return self;
    }

    /// <summary>
    /// Chooses a new capacity for growth: the current capacity in 4-byte elements is the gap
    /// between offsets 8 and 0 shifted by 2, and the candidate is that capacity plus half of it.
    /// </summary>
    internal static unsafe uint bly(std.kf* self, uint _Newsize)
    {
        uint num = (uint)(*(int*)((IntPtr)((void*)self) + 8) - *(int*)((void*)self) >> 2);
        // num2 is the largest capacity whose half can still be added without passing 1073741823,
        // which is uint.MaxValue divided by 4, the element limit that bmb and bmf also return.
        uint num2 = 1073741823U - (num >> 1);
        bool flag = num <= num2;
        uint result;
        if (flag)
        {
            uint num3 = num >> 1;
            // Example: a capacity of 10 gives 10 + 5 = 15; a requested size of 12 then returns 15,
            // while a request of 20 returns 20.
            uint num4 = (uint)((int)num + (int)num3);
            bool flag2 = num4 >= _Newsize;
            if (flag2)
            {
                result = num4;
            }
            else
            {
                result = _Newsize;
            }
        }
        else
        {
            // When adding half the capacity would pass the element limit, the requested size is
            // returned unchanged.
            result = _Newsize;
        }

        return result;
    }

    internal static unsafe void blz(std.kf* self, CPQDAInputRecord_SteadyStateSample** _First, CPQDAInputRecord_SteadyStateSample** _Last, CPQDAInputRecord_SteadyStateSample** _Dest)
    {
        // Forwards to bml, passing self reinterpreted as the allocator argument, which bml does
        // not read.
        bml(_First, _Last, _Dest, (std.kj*)((void*)self));
    }

    internal static unsafe CPQDAInputRecord_SteadyStateSample** bma(std.kf* self, CPQDAInputRecord_SteadyStateSample** _First, CPQDAInputRecord_SteadyStateSample** _Last, CPQDAInputRecord_SteadyStateSample** _Dest)
    {
        return bml(_First, _Last, _Dest, (std.kj*)((void*)self));
    }

    internal static unsafe uint bmb(std.kf* self)
    {
        return 1073741823U;
    }

    /// <summary>
    /// Converts an element count to bytes at 4 bytes each and picks an allocation path from the
    /// byte total.
    /// </summary>
    internal static unsafe CPQDAInputRecord_SteadyStateSample** bmc(std.kj* self, uint _Count)
    {
        uint num = _Count << 2;
        // Counts above 1073741823 would overflow the shift, so the byte request becomes
        // uint.MaxValue and goes to atk instead of a wrapped small number.
        bool flag = 1073741823U < _Count;
        if (flag)
        {
            num = uint.MaxValue;
        }
        else
        {
            // Requests below 4096 bytes go to @new, and a count of zero skips allocation and
            // returns null. Larger requests, such as 2000 elements giving 8000 bytes, go to atk.
            bool flag2 = num < 4096U;
            if (flag2)
            {
                void* result;
                if (num != 0U)
                {
                    result = @new(num);
                }
                else
                {
                    result = null;
                }

                return (CPQDAInputRecord_SteadyStateSample**)result;
            }
        }

        return (CPQDAInputRecord_SteadyStateSample**)atk(num);
    }

    internal static unsafe std.kj* bmd(std.kj* self)
    {
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool bme(std.ag* self, char* _Ptr)
    {
        char* ptr = _Ptr;
        // Scans 16-bit units until a zero unit to find the length of _Ptr; the terminator is not
        // counted, so "ab" gives 2 and an empty string gives 0.
        if (*(short*)((void*)_Ptr) != 0)
        {
            do
            {
                ptr++;
            }
            while (*(short*)((void*)ptr) != 0);
        }

        int length = (int)(ptr - _Ptr);
        char* data = (char*)((void*)self);
        // When the value at offset 20 is 8 or more, the characters live behind the pointer stored
        // at offset 0; below 8 they are stored inline starting at offset 0.
        bool flag = 8U <= *(uint*)((IntPtr)((void*)self) + 20);
        if (flag)
        {
            data = *(char**)((void*)self);
        }

        uint size = *(uint*)((IntPtr)((void*)self) + 16);
        // Lengths are compared first, so bmo never reads past the shorter text; the size at offset
        // 16 excludes any terminator.
        return (int)size == length && bmo(data, _Ptr, size) == 0;
    }

    internal static unsafe uint bmf(std.kj* allocator)
    {
        return 1073741823U;
    }

    internal static unsafe std.kj* ebw(std.kh* self)
    {
        return (std.kj*)((void*)self);
    }

    internal static unsafe void bmg(std.kf* self, CPQDAInputRecord_SteadyStateSample** _First, CPQDAInputRecord_SteadyStateSample** _Last, CPQDAInputRecord_SteadyStateSample** _Dest, std.al tag)
    {
        bml(_First, _Last, _Dest, (std.kj*)((void*)self));
    }

    internal static unsafe std.kj* eby(std.kk* self)
    {
        return (std.kj*)((void*)self);
    }

    /// <summary>
    /// Returns result untouched; the range arguments are not read, so only the overload chosen by
    /// the argument types matters to callers.
    /// </summary>
    internal static unsafe std._Really_trivial_ptr_iterator_tag* bmh(std._Really_trivial_ptr_iterator_tag* result, CPQDAInputRecord_SteadyStateSample*** first, CPQDAInputRecord_SteadyStateSample*** last)
    {
        return result;
    }

    internal static unsafe CPQDAInputRecord_SteadyStateSample** bmi(CPQDAInputRecord_SteadyStateSample** _First, CPQDAInputRecord_SteadyStateSample** _Last, CPQDAInputRecord_SteadyStateSample** _Dest, std._Trivially_copyable_ptr_iterator_tag tag)
    {
        uint num = (uint)((byte*)_Last - (byte*)_First);
        memmove((void*)_Dest, (void*)_First, num);
        return (CPQDAInputRecord_SteadyStateSample**)((byte*)_Dest + num);
    }

    internal static unsafe void bmj(CPQDAInputRecord_SteadyStateSample** first, CPQDAInputRecord_SteadyStateSample** last, std.kj* allocator, std.al tag)
    {
    }

    internal static unsafe void bmk(CPQDToken* first, CPQDToken* last, std.km* allocator, std.al tag)
    {
    }

    /// <summary>
    /// Relocation helper used by blz, bma and bmg: a raw byte copy through memmove, so it only
    /// suits element types that can be moved bitwise, such as the pointers here.
    /// </summary>
    internal static unsafe CPQDAInputRecord_SteadyStateSample** bml(CPQDAInputRecord_SteadyStateSample** _First, CPQDAInputRecord_SteadyStateSample** _Last, CPQDAInputRecord_SteadyStateSample** _Dest, std.kj* _Al)
    {
        uint num = (uint)((byte*)_Last - (byte*)_First);
        memmove((void*)_Dest, (void*)_First, num);
        return (CPQDAInputRecord_SteadyStateSample**)((byte*)_Dest + num);
    }

    /// <summary>
    /// Distance in elements between two iterators that each hold a 32-bit pointer: the byte
    /// difference is shifted by 2 for 4-byte elements, so 12 bytes apart gives 3. The result is
    /// negative when _Last precedes _First.
    /// </summary>
    internal static unsafe int bmm(CPQDAInputRecord_SteadyStateSample*** _First, CPQDAInputRecord_SteadyStateSample*** _Last)
    {
        return *(int*)((void*)_Last) - *(int*)((void*)_First) >> 2;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool bmn(char* _Left, uint _Left_size, char* _Right, uint _Right_size)
    {
        // Equal only when both sizes match and all _Left_size units compare equal; two zero-size
        // ranges are equal without either pointer being read.
        return _Left_size == _Right_size && bmo(_Left, _Right, _Left_size) == 0;
    }

    /// <summary>
    /// Compares 16-bit units as unsigned values and stops at the first difference, returning -1 or
    /// 1; a zero count returns 0. For "abc" against "abd" the third unit decides and the result is
    /// -1. wmemcmp has the same body.
    /// </summary>
    internal static unsafe int bmo(char* _First1, char* _First2, uint _Count)
    {
        for (; _Count > 0U; _Count -= 1U)
        {
            ushort left = *(ushort*)((void*)_First1);
            ushort right = *(ushort*)((void*)_First2);
            if (left != right)
            {
                return left < right ? -1 : 1;
            }

            _First1++;
            _First2++;
        }

        return 0;
    }

    internal static unsafe CPQDAInputRecord_SteadyStateSample** bmp(CPQDAInputRecord_SteadyStateSample** _First, CPQDAInputRecord_SteadyStateSample** _Last, CPQDAInputRecord_SteadyStateSample** _Dest)
    {
        uint num = (uint)((byte*)_Last - (byte*)_First);
        memmove((void*)_Dest, (void*)_First, num);
        return (CPQDAInputRecord_SteadyStateSample**)((byte*)_Dest + num);
    }

    internal static unsafe CPQDAInputRecord_SteadyStateSample** bmq(CPQDAInputRecord_SteadyStateSample** _Ptr)
    {
        return _Ptr;
    }

    internal static unsafe int bmr(CPQDAInputRecord_SteadyStateSample*** _First, CPQDAInputRecord_SteadyStateSample*** _Last, std.random_access_iterator_tag tag)
    {
        return *(int*)((void*)_Last) - *(int*)((void*)_First) >> 2;
    }

    internal static unsafe CPQDAInputRecord_SteadyStateSample** bms(CPQDAInputRecord_SteadyStateSample** _Src, int tag)
    {
        return _Src;
    }

    internal static unsafe CPQDAInputRecord_SteadyStateSample** bmt(CPQDAInputRecord_SteadyStateSample** _First, CPQDAInputRecord_SteadyStateSample** _Last, CPQDAInputRecord_SteadyStateSample** _Dest, std.kj* allocator, std._Really_trivial_ptr_iterator_tag ptrTag, std.al allocatorTag)
    {
        uint num = (uint)((byte*)_Last - (byte*)_First);
        memmove((void*)_Dest, (void*)_First, num);
        return (CPQDAInputRecord_SteadyStateSample**)((byte*)_Dest + num);
    }

    /// <summary>
    /// Stores the low 32 bits of the pointer _UIt into the iterator slot at _It.
    /// </summary>
    internal static unsafe void bmu(CPQDAInputRecord_SteadyStateSample*** _It, CPQDAInputRecord_SteadyStateSample** _UIt)
    {
        *(int*)((void*)_It) = (int)((long)((ulong)((uint)_UIt)));
    }

    internal static unsafe int wmemcmp(char* _S1, char* _S2, uint _N)
    {
        for (; _N > 0U; _N -= 1U)
        {
            ushort left = *(ushort*)((void*)_S1);
            ushort right = *(ushort*)((void*)_S2);
            if (left != right)
            {
                return left < right ? -1 : 1;
            }

            _S1++;
            _S2++;
        }

        return 0;
    }

    /// <summary>
    /// Each trigonometry wrapper widens to double, calls Math, and narrows the result back to
    /// float.
    /// </summary>
    internal static float sinf(float _X)
    {
        return (float)Math.Sin((double)_X);
    }

    internal static float sin(float _Xx)
    {
        return (float)Math.Sin((double)_Xx);
    }

    internal static float cosf(float _X)
    {
        return (float)Math.Cos((double)_X);
    }

    internal static float cos(float _Xx)
    {
        return (float)Math.Cos((double)_Xx);
    }

    /// <summary>
    /// Returns 1 when the int at offset 4 and the double at offset 8 both match; the two 16-bit
    /// fields at offsets 0 and 2 take no part in this test or in the ordering helpers below.
    /// </summary>
    internal static unsafe int bmx(CPQDDateTime* self, CPQDDateTime* dt)
    {
        return (*(int*)((IntPtr)((void*)self) + 4)) == (*(int*)((IntPtr)((void*)dt) + 4)) && (*(double*)((IntPtr)((void*)self) + 8)) == (*(double*)((IntPtr)((void*)dt) + 8)) ? 1 : 0;
    }

    /// <summary>
    /// Greater-than ordering: the int at offset 4 decides first and the double at offset 8 breaks
    /// ties. For ints 5 and 5 with doubles 0.75 and 0.5 the result is 1; for ints 4 and 5 it is 0
    /// whatever the doubles hold.
    /// </summary>
    internal static unsafe int bmy(CPQDDateTime* self, CPQDDateTime* dt)
    {
        int timestamp = (*(int*)((IntPtr)((void*)self) + 4));
        int timestamp1 = (*(int*)((IntPtr)((void*)dt) + 4));
        return (timestamp > timestamp1) || (timestamp == timestamp1) && ((*(double*)((IntPtr)((void*)self) + 8)) > (*(double*)((IntPtr)((void*)dt) + 8))) ? 1 : 0;
    }

    /// <summary>
    /// Less-or-equal with the same two-level order as bmy, so two equal blocks give 1.
    /// </summary>
    internal static unsafe int bmz(CPQDDateTime* self, CPQDDateTime* dt)
    {
        int timestamp = (*(int*)((IntPtr)((void*)self) + 4));
        int timestamp1 = (*(int*)((IntPtr)((void*)dt) + 4));
        return (timestamp < timestamp1) || (timestamp == timestamp1) && ((*(double*)((IntPtr)((void*)self) + 8)) <= (*(double*)((IntPtr)((void*)dt) + 8))) ? 1 : 0;
    }

    /// <summary>
    /// Strict less-than with the same order; two equal blocks give 0.
    /// </summary>
    internal static unsafe int bna(CPQDDateTime* self, CPQDDateTime* dt)
    {
        int timestamp = (*(int*)((IntPtr)((void*)self) + 4));
        int timestamp1 = (*(int*)((IntPtr)((void*)dt) + 4));
        return (timestamp < timestamp1) || (timestamp == timestamp1) && ((*(double*)((IntPtr)((void*)self) + 8)) < (*(double*)((IntPtr)((void*)dt) + 8))) ? 1 : 0;
    }

    /// <summary>
    /// Zeroes all four fields; arm does the same and also returns self, so it can be used where a
    /// constructed pointer is expected.
    /// </summary>
    internal static unsafe void bnb(CPQDDateTime* self)
    {
        *(short*)((void*)self) = 0;
        *(short*)((IntPtr)((void*)self) + 2) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(double*)((IntPtr)((void*)self) + 8) = 0.0;
    }

    internal static unsafe CPQDDateTime* arm(CPQDDateTime* self)
    {
        *(short*)((void*)self) = 0;
        *(short*)((IntPtr)((void*)self) + 2) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(double*)((IntPtr)((void*)self) + 8) = 0.0;
        return self;
    }

    internal static unsafe void bnc(std.ae* first, std.ae* last, std.bb tag)
    {
    }

    internal static unsafe void bnd(std.ae* _First, std.ae* _Last)
    {
    }

    /// <summary>
    /// Returns the character pointer held in the first word of the iterator.
    /// </summary>
    internal static unsafe char* bne(std.ae* _It)
    {
        return *(char**)((void*)_It);
    }

    internal static unsafe void bnf(std.ks* self, int _Off)
    {
    }

    internal static unsafe char* bng(char* _Ptr)
    {
        return _Ptr;
    }

    internal static unsafe char* bnh(std.ae* self)
    {
        return *(char**)((void*)self);
    }

    internal static unsafe char* bni(std.ae* _It, int _Off)
    {
        return *(char**)((void*)_It);
    }

    /// <summary>
    /// Distance in characters: the byte difference between the two stored pointers is halved
    /// because each character is 2 bytes, so 10 bytes apart gives 5.
    /// </summary>
    internal static unsafe int bnj(char** _First, char** _Last, std.random_access_iterator_tag tag)
    {
        return *(int*)((void*)_Last) - *(int*)((void*)_First) >> 1;
    }

    internal static unsafe int bnk(char** _First, char** _Last)
    {
        return *(int*)((void*)_Last) - *(int*)((void*)_First) >> 1;
    }

    [return: MarshalAs(UnmanagedType.U2)]
    internal static unsafe char bnl(e.__l2.ad* facet, [MarshalAs(UnmanagedType.U2)] char ch)
    {
        // Upper-cases one character by passing its code to toupper and narrowing the result back
        // to 16 bits; the facet argument is not read.
        return (char)toupper((int)ch);
    }

    internal static unsafe void bnm(std.ks* self, char* _It)
    {
        *(char**)((void*)self) = _It;
    }

    internal static unsafe void bnn(std.ae* _It, char** _UIt)
    {
        *(int*)((void*)_It) = *(int*)((void*)_UIt);
    }

    /// <summary>
    /// Builds an end iterator: picks the inline or external buffer by the same offset-20 rule as
    /// bme, then adds the size at offset 16 in characters. For an inline string of size 3 the
    /// result points 6 bytes past self.
    /// </summary>
    internal static unsafe std.ae* bnp(std.ag* self, std.ae* result)
    {
        char* ptr = (char*)((void*)self);
        bool flag = 8U <= *(uint*)((IntPtr)((void*)self) + 20);
        if (flag)
        {
            ptr = *(char**)((void*)self);
        }

        *(char**)((void*)result) = ptr + *(int*)((IntPtr)((void*)self) + 16);
        return result;
    }

    internal static unsafe std.ks* bnq(std.ks* self, char* _Parg, std._Container_base0* _Pstring)
    {
        *(char**)((void*)self) = _Parg;
        return self;
    }

    internal static unsafe std.ae* bnr(std.ae* self, char* _Parg, std._Container_base0* _Pstring)
    {
        *(char**)((void*)self) = _Parg;
        return self;
    }

    internal static unsafe char* bns(char* _Ptr)
    {
        return _Ptr;
    }

    /// <summary>
    /// Builds a begin iterator from the same inline-or-external choice, without adding the size.
    /// </summary>
    internal static unsafe std.ae* bnt(std.ag* self, std.ae* result)
    {
        char* ptr = (char*)((void*)self);
        bool flag = 8U <= *(uint*)((IntPtr)((void*)self) + 20);
        if (flag)
        {
            ptr = *(char**)((void*)self);
        }

        *(char**)((void*)result) = ptr;
        return result;
    }

    /// <summary>
    /// Calls bea on the object first, then releases its memory through delete only when bit 0 of
    /// _Flags is set; with bit 0 clear, the storage stays with the caller. The same pointer is
    /// returned in both cases.
    /// </summary>
    internal static unsafe void* bod(CPQDAGroup* self, uint _Flags)
    {
        bea(self);
        bool flag = (_Flags & 1U) != 0U;
        if (flag)
        {
            delete((void*)self, 60U);
        }

        return (void*)self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool bog(CPQDARecordset* self)
    {
        // Returns whether the byte at offset 275 of the recordset is nonzero.
        return *(byte*)((IntPtr)((void*)self) + 275) != 0;
    }

    internal static unsafe CPQDAGroup** bor(std.lb* self, uint _Pos)
    {
        // Returns the address of element _Pos counted from the pointer at offset 0; _Pos must be
        // below the count from bos.
        return (*(CPQDAGroup***)((void*)self)) + _Pos;
    }

    internal static unsafe uint bos(std.lb* self)
    {
        // Element count: the end word at offset 4 minus the begin word at offset 0, shifted by 2
        // for 4-byte entries, so 16 bytes apart gives 4.
        return (uint)(*(int*)((IntPtr)((void*)self) + 4) - *(int*)((void*)self) >> 2);
    }

    /// <summary>
    /// Empties the range by moving the end word back to the begin word; the storage is kept, so the
    /// capacity from bru does not change.
    /// </summary>
    internal static unsafe void bot(std.lb* self)
    {
        *(int*)((IntPtr)((void*)self) + 4) = *(int*)((void*)self);
    }

    internal static unsafe void bou(std.lb* self, CPQDAGroup** _Val)
    {
        bov(self, _Val);
    }

    internal static unsafe void box(std.lb* self)
    {
        bqj(self);
    }

    /// <summary>
    /// Zeroes the begin, end and storage words, so bos and bru both return 0 and bql returns false.
    /// </summary>
    internal static unsafe std.lb* boy(std.lb* self)
    {
        *(int*)((void*)self) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(int*)((IntPtr)((void*)self) + 8) = 0;
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool boz(std.ky* self, std.ky* _Right)
    {
        // Iterator inequality, comparing the 32-bit pointers held in the first word; bqm is the
        // matching equality test.
        return (bool)(((*(int*)((void*)self) == *(int*)((void*)_Right)) ? 1 : 0) == 0);
    }

    internal static unsafe CPQDAInputBuffer** bpb(std.lc* self)
    {
        return *(CPQDAInputBuffer***)((void*)self);
    }

    internal static unsafe std.lc* bpc(std.lc* self)
    {
        *(int*)((void*)self) = 0;
        return self;
    }

    internal static unsafe CPQDAInputBuffer** bpd(std.ld* self, uint _Pos)
    {
        return (*(CPQDAInputBuffer***)((void*)self)) + _Pos;
    }

    internal static unsafe uint bpe(std.ld* self)
    {
        return (uint)(*(int*)((IntPtr)((void*)self) + 4) - *(int*)((void*)self) >> 2);
    }

    /// <summary>
    /// Writes the end word at offset 4 into result, giving an end iterator; bpg writes the begin
    /// word at offset 0 instead.
    /// </summary>
    internal static unsafe std.lc* bpf(std.ld* self, std.lc* result)
    {
        *(int*)((void*)result) = *(int*)((IntPtr)((void*)self) + 4);
        return result;
    }

    internal static unsafe std.lc* bpg(std.ld* self, std.lc* result)
    {
        *(int*)((void*)result) = *(int*)((void*)self);
        return result;
    }

    internal static unsafe void bph(std.ld* self)
    {
        *(int*)((IntPtr)((void*)self) + 4) = *(int*)((void*)self);
    }

    internal static unsafe std.lc* bpi(std.ld* self, std.lc* result, std.ky _Where, CPQDAInputBuffer** _Val)
    {
        // Hands the insertion to bsw, which receives result to fill, and returns that same result.
        bsw(self, result, _Where, _Val);
        return result;
    }

    internal static unsafe void bpj(std.ld* self)
    {
        bqu(self);
    }

    internal static unsafe std.ld* bpk(std.ld* self)
    {
        *(int*)((void*)self) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(int*)((IntPtr)((void*)self) + 8) = 0;
        return self;
    }

    internal static unsafe CPQDAField** bpl(std.le* self, uint _Pos)
    {
        return (*(CPQDAField***)((void*)self)) + _Pos;
    }

    internal static unsafe uint bpm(std.le* self)
    {
        return (uint)(*(int*)((IntPtr)((void*)self) + 4) - *(int*)((void*)self) >> 2);
    }

    internal static unsafe void bpn(std.le* self)
    {
        *(int*)((IntPtr)((void*)self) + 4) = *(int*)((void*)self);
    }

    internal static unsafe void bpo(std.le* self, CPQDAField** _Val)
    {
        bpp(self, _Val);
    }

    internal static unsafe void bpr(std.le* self)
    {
        brc(self);
    }

    internal static unsafe std.le* bps(std.le* self)
    {
        *(int*)((void*)self) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(int*)((IntPtr)((void*)self) + 8) = 0;
        return self;
    }

    internal static unsafe void bpt(std.jl* self)
    {
        *(int*)((IntPtr)((void*)self) + 4) = *(int*)((void*)self);
    }

    internal static unsafe msclr.cf* bpv(msclr.cf* self, Connection _right)
    {
        // Delegates to bsi and returns self so calls can be chained.
        bsi(self, _right);
        return self;
    }

    /// <summary>
    /// Allocates a normal GCHandle for _ptr and stores it at offset 0; the handle keeps the object
    /// reachable until it is freed, so each such call needs exactly one matching free.
    /// </summary>
    internal static unsafe msclr.cf* bpw(msclr.cf* self, Connection _ptr)
    {
        IntPtr v = (IntPtr)GCHandle.Alloc(_ptr);
        *(void**)((void*)self) = v.ToPointer();
        return self;
    }

    internal static unsafe msclr.jh* bpy(msclr.jh* self, Query _right)
    {
        bsj(self, _right);
        return self;
    }

    internal static unsafe msclr.jh* bpz(msclr.jh* self, Query _ptr)
    {
        IntPtr v = (IntPtr)GCHandle.Alloc(_ptr);
        *(void**)((void*)self) = v.ToPointer();
        return self;
    }

    /// <summary>
    /// Measures the zero-terminated text at _Ptr as bme does, picks the inline or external buffer,
    /// and passes the buffer, the size at offset 16, _Off, the text and its length to btc, whose
    /// result is returned.
    /// </summary>
    internal static unsafe uint bqb(std.ag* self, char* _Ptr, uint _Off)
    {
        char* ptr = _Ptr;
        bool flag = *(short*)((void*)_Ptr) != 0;
        if (flag)
        {
            do
            {
                ptr++;
            }
            while (*(short*)((void*)ptr) != 0);
        }

        uint num = (uint)(ptr - _Ptr);
        char* ptr2 = (char*)((void*)self);
        bool flag2 = 8U <= *(uint*)((IntPtr)((void*)self) + 20);
        if (flag2)
        {
            ptr2 = *(char**)((void*)self);
        }

        return btc(ptr2, *(uint*)((IntPtr)((void*)self) + 16), _Off, _Ptr, num);
    }

    /// <summary>
    /// Resizes to _Newsize: a size not above the current one at offset 16 goes to bwu, and a larger
    /// one goes to bic with the shortfall and the fill character. Example: size 5 and _Newsize 8
    /// call bic with 3.
    /// </summary>
    internal static unsafe void bqc(std.ag* self, uint _Newsize, [MarshalAs(UnmanagedType.U2)] char _Ch)
    {
        uint num = *(uint*)((IntPtr)((void*)self) + 16);
        bool flag = _Newsize <= num;
        if (flag)
        {
            bwu(self, _Newsize);
        }
        else
        {
            bic(self, _Newsize - num, _Ch);
        }
    }

    /// <summary>
    /// Returns the address of the word at offset 4; ech is identical, while bqe and eci return
    /// offset 0.
    /// </summary>
    internal static unsafe CPQDAGroup*** bqd(std.lf* self)
    {
        return (CPQDAGroup***)((IntPtr)((void*)self) + 4);
    }

    internal static unsafe CPQDAGroup*** ech(std.lf* self)
    {
        return (CPQDAGroup***)((IntPtr)((void*)self) + 4);
    }

    internal static unsafe CPQDAGroup*** bqe(std.lf* self)
    {
        return (CPQDAGroup***)((void*)self);
    }

    internal static unsafe CPQDAGroup*** eci(std.lf* self)
    {
        return (CPQDAGroup***)((void*)self);
    }

    internal static unsafe std.lg* bqf(std.lf* self)
    {
        return (std.lg*)((void*)self);
    }

    internal static unsafe void bqg(std.lf* self)
    {
    }

    internal static unsafe std.lf* bqh(std.lf* self)
    {
        *(int*)((void*)self) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(int*)((IntPtr)((void*)self) + 8) = 0;
        return self;
    }

    internal static unsafe void bqi(std.lb* self, CPQDAGroup** first, CPQDAGroup** last)
    {
    }

    internal static unsafe void bqk(std.lb* self, CPQDAGroup** _First, CPQDAGroup** _Last)
    {
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool bql(std.lb* self)
    {
        // True when the word at offset 8 differs from the word at offset 4, that is, when storage
        // remains beyond the current end.
        return *(int*)((IntPtr)((void*)self) + 8) != *(int*)((IntPtr)((void*)self) + 4);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool bqm(std.ky* self, std.ky* _Right)
    {
        return (bool)(*(int*)((void*)self) == *(int*)((void*)_Right));
    }

    internal static unsafe CPQDAInputBuffer** bqn(std.ky* self)
    {
        return *(CPQDAInputBuffer***)((void*)self);
    }

    internal static unsafe std.ky* bqo(std.ky* self)
    {
        *(int*)((void*)self) = 0;
        return self;
    }

    /// <summary>
    /// Advances the iterator by 4 bytes, one pointer-sized element.
    /// </summary>
    internal static unsafe std.lc* bpa(std.lc* self)
    {
        *(int*)((void*)self) = *(int*)((void*)self) + 4;
        return self;
    }

    internal static unsafe std.lc* bpc(std.lc* self, CPQDAInputBuffer** _Parg, std._Container_base0* _Pvector)
    {
        *(CPQDAInputBuffer***)((void*)self) = _Parg;
        return self;
    }

    internal static unsafe CPQDAInputBuffer*** bqp(std.lh* self)
    {
        return (CPQDAInputBuffer***)((IntPtr)((void*)self) + 4);
    }

    internal static unsafe CPQDAInputBuffer*** eck(std.lh* self)
    {
        return (CPQDAInputBuffer***)((IntPtr)((void*)self) + 4);
    }

    internal static unsafe CPQDAInputBuffer*** bqq(std.lh* self)
    {
        return (CPQDAInputBuffer***)((void*)self);
    }

    internal static unsafe CPQDAInputBuffer*** ecl(std.lh* self)
    {
        return (CPQDAInputBuffer***)((void*)self);
    }

    internal static unsafe std.li* bqr(std.lh* self)
    {
        return (std.li*)((void*)self);
    }

    internal static unsafe void bqs(std.lh* self)
    {
    }

    internal static unsafe std.lh* bqt(std.lh* self)
    {
        *(int*)((void*)self) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(int*)((IntPtr)((void*)self) + 8) = 0;
        return self;
    }

    internal static unsafe void bqv(std.ld* self, CPQDAInputBuffer** _First, CPQDAInputBuffer** _Last)
    {
    }

    internal static unsafe CPQDAField*** bqw(std.lj* self)
    {
        return (CPQDAField***)((IntPtr)((void*)self) + 4);
    }

    internal static unsafe CPQDAField*** ecn(std.lj* self)
    {
        return (CPQDAField***)((IntPtr)((void*)self) + 4);
    }

    internal static unsafe CPQDAField*** bqx(std.lj* self)
    {
        return (CPQDAField***)((void*)self);
    }

    internal static unsafe CPQDAField*** eco(std.lj* self)
    {
        return (CPQDAField***)((void*)self);
    }

    internal static unsafe std.lk* bqy(std.lj* self)
    {
        return (std.lk*)((void*)self);
    }

    internal static unsafe void bqz(std.lj* self)
    {
    }

    internal static unsafe std.lj* bra(std.lj* self)
    {
        *(int*)((void*)self) = 0;
        *(int*)((IntPtr)((void*)self) + 4) = 0;
        *(int*)((IntPtr)((void*)self) + 8) = 0;
        return self;
    }

    internal static unsafe void brb(std.le* self, CPQDAField** first, CPQDAField** last)
    {
    }

    internal static unsafe void brd(std.le* self, CPQDAField** _First, CPQDAField** _Last)
    {
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool bre(std.le* self)
    {
        return *(int*)((IntPtr)((void*)self) + 8) != *(int*)((IntPtr)((void*)self) + 4);
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void brf(ConnectionHandle* self)
    {
        IntPtr intPtr = (IntPtr)(*(int*)((void*)self));
        GCHandle gchandle = GCHandle.FromIntPtr(intPtr);
        gchandle.Free();
        *(int*)((void*)self) = 0;
    }

    /// <summary>
    /// Counterpart of brf: allocates a normal GCHandle for target and stores it at offset 0 of the
    /// slot.
    /// </summary>
    internal static unsafe ConnectionHandle* brg(ConnectionHandle* self, Connection target)
    {
        IntPtr v = (IntPtr)GCHandle.Alloc(target);
        *(void**)((void*)self) = v.ToPointer();
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool brh(msclr.cf* self)
    {
        // True when ConnectionFromHandle finds an object through the handle stored at self.
        return ConnectionFromHandle((ConnectionHandle*)((void*)self)) != null;
    }

    internal static unsafe msclr.cf* bri(msclr.cf* self, Connection _right)
    {
        bsi(self, _right);
        return self;
    }

    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe void brj(ji* self)
    {
        IntPtr intPtr = (IntPtr)(*(int*)((void*)self));
        GCHandle gchandle = GCHandle.FromIntPtr(intPtr);
        gchandle.Free();
        *(int*)((void*)self) = 0;
    }

    internal static unsafe ji* brk(ji* self, Query target)
    {
        IntPtr v = (IntPtr)GCHandle.Alloc(target);
        *(void**)((void*)self) = v.ToPointer();
        return self;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool brl(msclr.jh* self)
    {
        // True when beg returns a non-null object for the handle stored at self.
        return beg((ji*)((void*)self)) != null;
    }

    internal static unsafe msclr.jh* brm(msclr.jh* self, Query _right)
    {
        bsj(self, _right);
        return self;
    }

    internal static unsafe std.fv* brn(std.fv* self, std.fv* _Al)
    {
        return self;
    }

    /// <summary>
    /// Returns result untouched; self is not read.
    /// </summary>
    internal static unsafe std.fv* bro(std.ag* self, std.fv* result)
    {
        return result;
    }

    internal static unsafe std.lg* brr(std.ll* self)
    {
        return (std.lg*)((void*)self);
    }

    /// <summary>
    /// Address of the word at offset 8, the end of storage in the three-word layout; ecr is
    /// identical.
    /// </summary>
    internal static unsafe CPQDAGroup*** brs(std.lf* self)
    {
        return (CPQDAGroup***)((IntPtr)((void*)self) + 8);
    }

    internal static unsafe CPQDAGroup*** ecr(std.lf* self)
    {
        return (CPQDAGroup***)((IntPtr)((void*)self) + 8);
    }

    internal static unsafe std.lm* brt(std.lf* self)
    {
        return (std.lm*)((void*)self);
    }

    internal static unsafe std.lm* ecs(std.lf* self)
    {
        return (std.lm*)((void*)self);
    }

    internal static unsafe uint bru(std.lb* self)
    {
        // Capacity in 4-byte elements: the gap between offsets 8 and 0 shifted by 2, whereas bos
        // measures to offset 4.
        return (uint)(*(int*)((IntPtr)((void*)self) + 8) - *(int*)((void*)self) >> 2);
    }

    internal static unsafe std.li* brw(std.ln* self)
    {
        return (std.li*)((void*)self);
    }

    internal static unsafe void brx(std.ky* self, std.ky* _Right)
    {
    }

    /// <summary>
    /// Advances the iterator by one 4-byte element, like bpa.
    /// </summary>
    internal static unsafe std.ky* bry(std.ky* self)
    {
        *(int*)((void*)self) = *(int*)((void*)self) + 4;
        return self;
    }

    /// <summary>
    /// Points the iterator at _Parg; the container argument is not read.
    /// </summary>
    internal static unsafe std.ky* bqo(std.ky* self, CPQDAInputBuffer** _Parg, std._Container_base0* _Pvector)
    {
        *(CPQDAInputBuffer***)((void*)self) = _Parg;
        return self;
    }
}
