/*
 * Reports which runtime is loaded by matching the full name of the assembly that defines int
 * against one fixed suffix per method.
 */
using System;
using System.Reflection;

namespace ZigBitConfigUtil
{
    public class DesignerUtil
    {
        public static bool IsDesignTime()
        {
            var ass = typeof(int).Assembly;
            // Upper-casing the name makes the match ignore case; the two suffixes differ, so at
            // most one method returns true, and both may return false.
            if (ass != null && ass.FullName.ToUpper().EndsWith("B77A5C561934E089"))
            {
                return true;
            }

            return false;
        }

        public static bool IsRunTime()
        {
            var ass = typeof(int).Assembly;
            if (ass != null && ass.FullName.ToUpper().EndsWith("969DB8053D3322AC"))
            {
                return true;
            }
            
            return false;
        }
    }
}
