/*
 * Reads and writes the settings of a native recordset directly at fixed byte offsets, and forwards
 * field-name and row fetches to module-level functions. The constructor only stores the pointer,
 * and no accessor checks it for null, so an object made by the parameterless constructor needs
 * m_pRecordset assigned before any member is used. Each setter stores its value and then writes
 * zero to the byte at offset 272, the same byte for all four settings.
 */
using System;
using System.Runtime.InteropServices;

namespace PQView.PQDMLib
{
    public partial class SteadyStateQuery : IDisposable
    {
        protected unsafe CPQDARecordset* m_pRecordset;

        public unsafe SteadyStateQuery()
        {
            m_pRecordset = null;
        }

        public unsafe SteadyStateQuery(CPQDARecordset* m_pRecordset)
        {
            this.m_pRecordset = m_pRecordset;
        }

        public unsafe string SQL
        {
            get
            {
                // Offsets 16, 40 and 64 hold three strings 24 bytes apart with the same layout. If
                // the unsigned value 20 bytes into a string is below 8, the characters lie inline
                // at its start; otherwise its first field points to them.
                byte* ptr = (byte*)m_pRecordset + 16;
                char* string_value = (char*)ptr;
                sbyte check_rep;
                if (8u > *(uint*)(ptr + 20))
                {
                    check_rep = 0;
                }
                else
                {
                    check_rep = 1;
                }
                if (check_rep != 0)
                {
                    // A value of 8 or more means the stored pointer is followed instead of reading
                    // the characters inline.
                    string_value = *(char**)ptr;
                }
                return new string(string_value);
            }
        }

        public unsafe string Fields
        {
            get
            {
                byte* ptr = (byte*)m_pRecordset + 40;
                char* string_value = (char*)ptr;
                sbyte check_rep;
                if (8u > *(uint*)(ptr + 20))
                {
                    check_rep = 0;
                }
                else
                {
                    check_rep = 1;
                }
                if (check_rep != 0)
                {
                    string_value = *(char**)ptr;
                }
                return new string(string_value);
            }
        }

        public unsafe string GroupBy
        {
            get
            {
                byte* ptr = (byte*)m_pRecordset + 64;
                char* string_value = (char*)ptr;
                sbyte check_rep;
                if (8u > *(uint*)(ptr + 20))
                {
                    check_rep = 0;
                }
                else
                {
                    check_rep = 1;
                }
                if (check_rep != 0)
                {
                    string_value = *(char**)ptr;
                }
                return new string(string_value);
            }
        }

        public unsafe ValueType StartDate
        {
            get
            {
                // Dates are held as native date-time structures at offsets 88 and 104, converted
                // on each read and returned boxed as ValueType.
                return Module1.CPQDDateTime_GetDateTime((CPQDDateTime*)((byte*)m_pRecordset + 88));
            }
        }

        public unsafe ValueType EndDate
        {
            get
            {
                return Module1.CPQDDateTime_GetDateTime((CPQDDateTime*)((byte*)m_pRecordset + 104));
            }
        }

        public unsafe AggregationUnitsID AggregationUnits
        {
            get
            {
                // The raw int at offset 120 is cast to AggregationUnitsID without a range check,
                // so any stored value comes back as an enum value, named or not.
                return (AggregationUnitsID)(*(int*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 120))));
            }
            set
            {
                *(int*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 120))) = (int)value;
                *(sbyte*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 272))) = 0;
            }
        }

        public unsafe int AggregationInterval
        {
            get
            {
                return *(int*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 124)));
            }
            set
            {
                *(int*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 124))) = value;
                *(sbyte*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 272))) = 0;
            }
        }

        public unsafe bool Synchronous
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                // Booleans are single bytes at 128 and 129; any nonzero byte reads as true, and
                // the setters store exactly 1 or 0.
                return *((byte*)m_pRecordset + 128) != 0;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((byte*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 128)))) = (value ? ((byte)1) : ((byte)0));
                *(sbyte*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 272))) = 0;
            }
        }

        public unsafe bool IncludeInvalid
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return *((byte*)m_pRecordset + 129) != 0;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                *((byte*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 129)))) = (value ? ((byte)1) : ((byte)0));
                *(sbyte*)((IntPtr)((void*)((IntPtr)checked(m_pRecordset) + 272))) = 0;
            }
        }

        /// <summary>
        /// The class keeps no row position itself; GetFirstRow and GetNextRow pass the same
        /// recordset pointer, so any cursor state lives in the native object.
        /// </summary>
        public unsafe string[] GetFieldNames()
        {
            return Module1.CPQDARecordset_GetFieldNames(m_pRecordset);
        }

        public unsafe object[] GetFirstRow()
        {
            return Module1.CPQDARecordset_GetFirstRow(m_pRecordset);
        }

        public unsafe object[] GetNextRow()
        {
            return Module1.CPQDARecordset_GetNextRow(m_pRecordset);
        }

        /// <summary>
        /// Only a call with disposing true releases anything; false does nothing.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                Dispose_local();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
