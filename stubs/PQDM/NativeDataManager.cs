// Stand-in for the native x86 C++ data manager that the original mixed-mode PQDMLib assembly
// carried (002_PQView/src/Module1*.cs, out of the build). It is compiled into PQDMLib so that the
// managed classes build and run on a 64-bit runtime: memory comes from Marshal, the manager
// objects hold nothing, the error calls keep the last message, the connection handle slot is read
// back as the native code did, and every call into the engine itself (sites, saving events,
// recordset rows, sources) throws NotSupportedException.
using System;
using System.Runtime.InteropServices;
using PQView.PQDMLib;

internal partial class Module1
{
	[ThreadStatic]
	private static string s_sLastError;

	internal static NotSupportedException NotAvailable(string sCall)
	{
		return new NotSupportedException(sCall + ": the native data manager is not available.");
	}

	internal unsafe static void* @new(uint size)
	{
		IntPtr block = Marshal.AllocHGlobal((int)size);
		for (int i = 0; i < size; i++)
			Marshal.WriteByte(block, i, 0);
		return (void*)block;
	}

	internal unsafe static void delete(void* block, uint size)
	{
		Marshal.FreeHGlobal((IntPtr)block);
	}

	internal unsafe static CDataManager* CDataManager_ctor(CDataManager* self)
	{
		return self;
	}

	internal unsafe static void CDataManager_dtor(CDataManager* self)
	{
	}

	internal unsafe static CSite* CDataManager_GetSite(CDataManager* self, int idSite)
	{
		throw NotAvailable("CDataManager.GetSite");
	}

	internal unsafe static bool CDataManager_SaveEvent(CDataManager* self, Event @event, CSite* site)
	{
		throw NotAvailable("CDataManager.SaveEvent");
	}

	internal unsafe static string[] CPQDARecordset_GetFieldNames(CPQDARecordset* self)
	{
		throw NotAvailable("CPQDARecordset.GetFieldNames");
	}

	internal unsafe static object[] CPQDARecordset_GetFirstRow(CPQDARecordset* self)
	{
		throw NotAvailable("CPQDARecordset.GetFirstRow");
	}

	internal unsafe static object[] CPQDARecordset_GetNextRow(CPQDARecordset* self)
	{
		throw NotAvailable("CPQDARecordset.GetNextRow");
	}

	internal unsafe static void CSource_dtor(CSource* self)
	{
		throw NotAvailable("CSource.Release");
	}

	internal unsafe static ValueType CPQDDateTime_GetDateTime(CPQDDateTime* self)
	{
		return self->toDateTime();
	}

	internal static void ClearError_local()
	{
		s_sLastError = null;
	}

	internal static void SetError_local(Exception exception)
	{
		s_sLastError = exception.Message;
	}

	internal static string GetError_local()
	{
		return s_sLastError;
	}

	/// <summary>
	/// The Connection whose GCHandle is stored at self.
	/// </summary>
	internal unsafe static Connection ConnectionFromHandle(PQDMLib_cs.ConnectionHandle* self)
	{
		return (Connection)GCHandle.FromIntPtr(*(IntPtr*)self).Target;
	}
}

internal struct CDataManager { }
internal struct CSite { }
internal struct IPQDMSite { }
internal struct CSource { }
public struct CPQDARecordset { }

/// <summary>
/// A date as the native manager keeps it: whole days since 1900-01-01 and the seconds of that
/// day.
/// </summary>
internal struct CPQDDateTime
{
	internal int native_days;
	internal double native_dtSeconds;

	internal DateTime toDateTime()
	{
		return new DateTime(1900, 1, 1).AddDays(native_days).AddSeconds(native_dtSeconds);
	}
}

/// <summary>
/// A native variant holding one managed value through a GCHandle.
/// </summary>
internal struct CPQDVariant
{
	internal IntPtr handle;

	internal unsafe static void setValue(CPQDVariant* self, object value)
	{
		if (self->handle != IntPtr.Zero)
			GCHandle.FromIntPtr(self->handle).Free();
		self->handle = value == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(value));
	}
}

namespace PQDMLib_cs
{
	/// <summary>
	/// A slot of the native manager that holds a GCHandle.
	/// </summary>
	internal struct ConnectionHandle { }
}
