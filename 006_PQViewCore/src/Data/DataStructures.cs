/*
 * Defines electrical data codes: wiring connection types with display names, fault type codes, and
 * a flag set for harmonic sample parts.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace PQView.Core.Data
{
    /// <summary>
    /// Backed by short; Default is 0, so an unset value means Default rather than a wiring type.
    /// </summary>
    public enum ConnectionTypeID : short
    {
        [Display(Name = "Default")]
        Default = 0,
        [Display(Name = "Three Phase 4-Wire (Y)")]
        Trans3P4W = 1,
        [Display(Name = "Three Phase 3-Wire (Delta)")]
        Trans3P3W = 2,
        [Display(Name = "Single Phase 2-Wire")]
        Trans1P2W = 3,
        [Display(Name = "Single Phase 3-Wire")]
        Trans1P3W = 4,
        [Display(Name = "Two Phase 3-Wire")]
        Trans2P3W = 5

    };

    public enum FaultTypeID : long
    {
        NONE = 0,
        A_G = 1,
        B_G = 2,
        C_G = 3,
        AB = 4,
        BC = 5,
        CA = 6,
        ABC = 7,
        OVERCURRENT_I0 = 8,
        OVERCURRENT_I2 = 9,
        OVERCURRENT = 10,
        INRUSH_A = 11,
        INRUSH_B = 12,
        INRUSH_C = 13,
        INRUSH_AB = 14,
        INRUSH_BC = 15,
        INRUSH_CA = 16,
        INRUSH_ABC = 17,
        AB_MINOR = 18,
        BC_MINOR = 19,
        CA_MINOR = 20
    };

    /// <summary>
    /// Flags combine bitwise: Magnitude | Phase is 0x3, and None (0) means no part selected.
    /// </summary>
    [Flags]
    public enum HarmonicSampleType
    {
        None = 0x0,
        Magnitude = 0x1,
        Phase = 0x2,
        Real = 0x4,
        Imaginary = 0x8
    };
}
