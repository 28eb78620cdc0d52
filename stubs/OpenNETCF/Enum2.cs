// Stand-in for OpenNETCF.Enum2 (the Compact Framework has no Enum.GetValues): only the members this project calls.
using System;

namespace OpenNETCF
{
    public static class Enum2
    {
        public static Enum[] GetValues(Type enumType)
        {
            Array values = Enum.GetValues(enumType);
            Enum[] result = new Enum[values.Length];
            values.CopyTo(result, 0);
            return result;
        }
    }
}
