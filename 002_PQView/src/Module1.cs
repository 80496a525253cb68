/*
 * Declares the native entry points that the Module1 class calls directly, along with static fields
 * kept at fixed addresses. The entry points cover Windows pointer encoding, critical sections,
 * mutexes, semaphores, events and waits; time, tick and thread queries; string-resource loading; C
 * runtime string, number, memory and random helpers; and C++ exception and thread-safe static
 * initialization hooks. Every extern takes raw pointers, so callers must keep the memory behind
 * them alive and large enough for the call. The Windows objects have ordering rules: initialize a
 * critical section before entering it, pair each enter with a leave, and close each created or
 * opened handle once.
 */
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using a;
using CrtImplementationDetails;

internal partial class Module1
{
	/// <summary>
	/// Reverses EncodePointer. A pointer stored in encoded form must pass through here before it is
	/// called or dereferenced. The reliability contract allows calls from a constrained execution
	/// region without corrupting state.
	/// </summary>
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[DllImport("KERNEL32.dll")]
	[SuppressUnmanagedCodeSecurity]
	public unsafe static extern void* DecodePointer(void* _Ptr);

	/// <summary>
	/// Transforms a pointer with a per-process value, so a stored copy cannot be used until
	/// DecodePointer restores it. Encoding and then decoding returns the original pointer.
	/// </summary>
	[SecurityCritical]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	[DllImport("KERNEL32.dll")]
	[SuppressUnmanagedCodeSecurity]
	public unsafe static extern void* EncodePointer(void* _Ptr);

	/// <summary>
	/// Blocks until the calling thread owns the section. The owning thread may enter again, but it
	/// must then leave once for every entry.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void EnterCriticalSection(_RTL_CRITICAL_SECTION* p0);

	/// <summary>
	/// The C++ runtime helper behind dynamic_cast on native objects. It checks the cast against the
	/// object's runtime type information.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* __RTDynamicCast(void* p0, int p1, void* p2, void* p3, int p4);

	/// <summary>
	/// Sized delete: p0 must come from the new stub below, and p1 should equal the size that was
	/// requested for it.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void delete(void* p0, uint p1);

	/// <summary>
	/// The @ prefix lets C# use the keyword new as a name. It allocates p0 bytes, and standard
	/// operator new throws on failure instead of returning null.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* @new(uint p0);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void __CxxUnregisterExceptionObject(void* p0, int p1);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int __CxxQueryExceptionSize();

	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int __CxxDetectRethrow(void* p0);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int __CxxRegisterExceptionObject(void* p0, void* p1);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

	/// <summary>
	/// Copies p2 bytes from p1 to p0 and returns p0. Unlike memcpy, it gives the right result when
	/// the two regions overlap.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* memmove(void* p0, void* p1, uint p2);

	/// <summary>
	/// Native cdecl entry that takes a pointer to an 8-bit character buffer and returns nothing.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void dyt(sbyte* p0);

	/// <summary>
	/// Raises a native C++ exception: p0 is the thrown object and p1 describes its type. Control
	/// does not return to the caller.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

	/// <summary>
	/// Calls the C runtime invalid-parameter handler and does not return, so nothing placed after a
	/// call to it runs.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _invalid_parameter_noinfo_noreturn();

	/// <summary>
	/// Opens an existing named mutex and returns null if there is none. p0 is the access mask, p1
	/// the inherit flag and p2 the wide-character name.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* OpenMutexW(uint p0, int p1, char* p2);

	/// <summary>
	/// p1 is the initial count and p2 the maximum, and the initial count must lie between 0 and the
	/// maximum. For example, (0, 5) starts unsignaled and can reach 5 through ReleaseSemaphore.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* CreateSemaphoreW(_SECURITY_ATTRIBUTES* p0, int p1, int p2, char* p3);

	/// <summary>
	/// Implemented in native code: takes an unsigned value and returns a raw pointer.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* dyu(uint p0);

	/// <summary>
	/// Returns nonzero on success and zero on failure. Each handle from CreateMutexW,
	/// CreateSemaphoreW, CreateEventW or OpenMutexW is closed exactly once.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int CloseHandle(void* p0);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void __ExceptionPtrDestroy(void* p0);

	/// <summary>
	/// A nonzero p1 creates a manual-reset event that stays signaled until reset. A zero p1 creates
	/// an auto-reset event that resets after releasing one waiter. p2 sets the initial state.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* CreateEventW(_SECURITY_ATTRIBUTES* p0, int p1, int p2, char* p3);

	/// <summary>
	/// Copies the exception data in p0 into p1, duplicating any message it owns. The copy must
	/// later be released with __std_exception_destroy.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void __std_exception_copy(__std_exception_data* p0, __std_exception_data* p1);

	/// <summary>
	/// Only the thread that owns the mutex can release it. Each successful wait on the mutex needs
	/// one matching release.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int ReleaseMutex(void* p0);

	/// <summary>
	/// p1 is the timeout in milliseconds: 0xFFFFFFFF waits forever and 0 only polls. The call
	/// returns 0 when the object is signaled, 0x102 on timeout and 0x80 for an abandoned mutex.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern uint WaitForSingleObject(void* p0, uint p1);

	/// <summary>
	/// A nonzero p1 makes the calling thread the initial owner. If a mutex with the name in p2
	/// already exists, a handle to that mutex is returned.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* CreateMutexW(_SECURITY_ATTRIBUTES* p0, int p1, char* p2);

	/// <summary>
	/// Makes p0 share the exception held by p1. Every copy needs its own __ExceptionPtrDestroy.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void __ExceptionPtrCopy(void* p0, void* p1);

	/// <summary>
	/// p0 handles are read from p1, up to 64. When p2 is zero, the return value is the index of the
	/// signaled handle; for example, 2 means the third handle.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern uint WaitForMultipleObjects(uint p0, void** p1, int p2, uint p3);

	/// <summary>
	/// Adds p1 to the count, and fails if that would exceed the maximum. p2 receives the previous
	/// count and may be null.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int ReleaseSemaphore(void* p0, int p1, int* p2);

	/// <summary>
	/// Two overloads of dyv take a raw pointer, one with an extra unsigned value; C# chooses
	/// between them by argument count.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void dyv(void* p0, uint p1);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void dyv(void* p0);

	/// <summary>
	/// Frees what __std_exception_copy allocated in the given structure.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void __std_exception_destroy(__std_exception_data* p0);

	/// <summary>
	/// Writes p0 as wide text in radix p2 (2 to 36) into p1 without a length limit. In radix 2 that
	/// can be 33 characters including the terminator. _ltow_s below takes the buffer size.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* _ltow(int p0, char* p1, int p2);

	/// <summary>
	/// Returns the uppercase form of p0 under the current C locale and leaves non-letters
	/// unchanged; 97 ('a') becomes 65 ('A').
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int toupper(int p0);

	/// <summary>
	/// Same shape as dyt: a cdecl entry taking an 8-bit character buffer.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void dyw(sbyte* p0);

	/// <summary>
	/// UTC equals local time plus the Bias in minutes, so Bias -60 turns local 10:00 into 09:00
	/// UTC. The call returns 0, 1 or 2 for unknown, standard or daylight time, and 0xFFFFFFFF on
	/// failure.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern uint GetTimeZoneInformation(_TIME_ZONE_INFORMATION* p0);

	/// <summary>
	/// Fills p0 with the current time in UTC, not local time.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void GetSystemTime(_SYSTEMTIME* p0);

	/// <summary>
	/// A FILETIME counts 100-nanosecond units, so one minute is 600,000,000 units. Converting a
	/// time to that form, adding, and converting back gives date arithmetic.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int FileTimeToSystemTime(_FILETIME* p0, _SYSTEMTIME* p1);

	/// <summary>
	/// Returns zero when a field is out of range, such as month 13.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int SystemTimeToFileTime(_SYSTEMTIME* p0, _FILETIME* p1);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void __std_terminate();

	/// <summary>
	/// p1 is the destination size in characters including the terminator, so copying "abc" needs at
	/// least 4. The call returns zero on success.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int wcscpy_s(char* p0, uint p1, char* p2);

	/// <summary>
	/// Compares without regard to case and returns a negative, zero or positive value; "Abc" and
	/// "aBC" compare equal.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int _wcsicmp(char* p0, char* p1);

	/// <summary>
	/// p2 is the buffer size in characters and p3 the radix. For example, 255 in radix 16 gives
	/// "ff" and needs p2 of at least 3.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int _itow_s(int p0, char* p1, uint p2, int p3);

	/// <summary>
	/// p1 is the resource id and p3 the buffer length in characters. The call returns the number of
	/// characters copied, not counting the terminator, and 0 if the string is not found. A longer
	/// string is truncated.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int LoadStringW(HINSTANCE__* p0, uint p1, char* p2, int p3);

	/// <summary>
	/// Like _itow_s; a long is 32 bits on Windows, so the value is passed as int.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int _ltow_s(int p0, char* p1, uint p2, int p3);

	/// <summary>
	/// p0 is in milliseconds; 0 gives up the rest of the thread's time slice.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void Sleep(uint p0);

	/// <summary>
	/// Returns a value from 0 to RAND_MAX (32767 in the Microsoft C runtime). The sequence is the
	/// same for the same seed.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int rand();

	/// <summary>
	/// Must run before any Enter or Leave on the structure, and only once until
	/// DeleteCriticalSection.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void InitializeCriticalSection(_RTL_CRITICAL_SECTION* p0);

	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void LeaveCriticalSection(_RTL_CRITICAL_SECTION* p0);

	/// <summary>
	/// Call only when no thread owns or is waiting on the section; afterwards it must be
	/// initialized again before reuse.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void DeleteCriticalSection(_RTL_CRITICAL_SECTION* p0);

	/// <summary>
	/// Counts milliseconds since the system started and wraps after 2^32 ms. Unsigned subtraction
	/// still gives the elapsed time across a wrap: 0x100 - 0xFFFFFF00 = 0x200, which is 512 ms.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern uint GetTickCount();

	[DllImport("", CallingConvention = CallingConvention.StdCall, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern uint GetCurrentThreadId();

	/// <summary>
	/// Copies at most p2 characters. If the source has p2 or more characters, no terminator is
	/// written, so "hello" with p2 = 3 leaves "hel" unterminated. Shorter sources are padded with
	/// zeros up to p2.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern char* wcsncpy(char* p0, char* p1, uint p2);

	/// <summary>
	/// Runs when a pure virtual function is called; by default it ends the process.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern int _purecall();

	/// <summary>
	/// Parses the leading number and stops at the first invalid character: "3.5kg" gives 3.5. Both
	/// "abc" and "0" give 0.0, so a zero result does not show that parsing failed.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern double _wtof(char* p0);

	/// <summary>
	/// Integer version of _wtof: "42x" gives 42, and text with no digits gives 0.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int _wtol(char* p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void* _getFiberPtrId();

	/// <summary>
	/// Runs the C runtime exit and cleanup work without ending the process.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _cexit();

	/// <summary>
	/// Ends the process abnormally without running atexit handlers.
	/// </summary>
	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void abort();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern void __security_init_cookie();

	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal unsafe static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

	[DllImport("", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
	[MethodImpl(MethodImplOptions.Unmanaged)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void terminate();

	/// <summary>
	/// _Init_thread_lock and _Init_thread_unlock bracket the checks for thread-safe static
	/// initialization. _Init_thread_wait blocks for up to p0 milliseconds while another thread
	/// initializes, and _Init_thread_notify wakes the threads waiting.
	/// </summary>
	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _Init_thread_wait(uint p0);

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _Init_thread_notify();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _Init_thread_unlock();

	[MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
	[SuppressUnmanagedCodeSecurity]
	internal static extern void _Init_thread_lock();

	/// <summary>
	/// FixedAddressValueType keeps each of these static value types at one address for the life of
	/// the application domain, so a native pointer to it stays valid. abp, acm and adx share type
	/// gw, and each is followed by a field of type hg.
	/// </summary>
	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static gw abp;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static hg abs;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static gw acm;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static hg acp;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static gw adx;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static hg aea;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static lu afu;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static qg aic;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static rr akn;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static hg amd;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static hg amg;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static hg amj;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static gl anc;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static hg aoj;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static hg aom;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static hg aop;

	/// <summary>
	/// The four Progress fields aqb, aqe, aqk and aqn alternate with plain int and bool fields.
	/// </summary>
	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static Progress aqb;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static int aqd;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static Progress aqe;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static int aqj;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static Progress aqk;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static bool aqm;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static Progress aqn;

	/// <summary>
	/// An untyped native pointer: any use must cast it to the type it really holds.
	/// </summary>
	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static unsafe void* ara;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static int arb;

	/// <summary>
	/// Points to parameterless function pointers; together with the size below and the end pointer,
	/// it can describe a list of such callbacks.
	/// </summary>
	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitbegin_app_domain;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static uint __exit_list_size_app_domain;

	[System.Runtime.CompilerServices.FixedAddressValueType]
	internal static unsafe delegate*<void>* __onexitend_app_domain;
}
