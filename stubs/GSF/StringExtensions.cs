// Stand-in for GSF's string extensions: the one the engine calls.
namespace GSF
{
    public static class StringExtensions
    {
        /// <summary>
        /// True for "true" in any case and for a nonzero integer; false for anything else,
        /// null included.
        /// </summary>
        public static bool ParseBoolean(this string value)
        {
            value = value?.Trim();
            if (int.TryParse(value, out int number))
                return number != 0;
            return bool.TryParse(value, out bool result) && result;
        }
    }
}
