/*
 * Marker attribute with no members; SqlBuilder leaves properties carrying it out of the SQL it
 * generates.
 */
using System;

namespace belnetor.Shared.Data
{
    public class SqlIgnorePropertyAttribute : Attribute
    {

    }
}
