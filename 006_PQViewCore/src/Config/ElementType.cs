/*
 * Lists configuration element kinds numbered 0 to 14 without gaps; BOOL is 0, so an unset value
 * reads as BOOL.
 */
using Newtonsoft.Json.Linq;

namespace PQView.Core.Config
{
    public enum ElementType
    {
        BOOL = 0,
        INT = 1,
        DOUBLE = 2,
        TEXT_STR = 3,
        TEXT_EDIT_STR = 4,
        DATE_EDIT_STR = 5,
        TIME_EDIT_STR = 6,
        DATETIME_EDIT_STR = 7,
        SELECT_SGL = 8,
        SELECT_MULTI = 9,
        SELECT_TREE = 10,
        DATETIME_RANGE = 11,
        PASSWORD = 12,
        TEXT_MULTILINE = 13,
        COLOR = 14
    }
}
