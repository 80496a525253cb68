/*
 * Declares an empty class named Math with no members or behavior.
 */
using System;


namespace PQView.DSP.PQView3
{
    class Math
    {
    }
}
