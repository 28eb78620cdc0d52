using System;

namespace InclinometerCalibDataUtil
{
    public class DesignerUtil
    {
        /// <summary>
        /// Check if the current environment is NI Graphic VI designtime
        /// </summary>
        /// <returns>true if it is NI Graphics VI designtime</returns>
        public static bool IsDesignTime()
        {
            System.Reflection.Assembly _assemblyInfo
               = typeof(int).Assembly; //just get some arbitrary object

            if (_assemblyInfo != null &&
                _assemblyInfo.FullName.ToUpper().EndsWith("B77A5C561934E089"))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Check if the current environment is NI Graphic VI RunTime
        /// </summary>
        /// <returns>true if it is NI Graphics VI Runtime</returns>
        public static bool IsRunTime()
        {
            System.Reflection.Assembly _assemblyInfo
               = typeof(int).Assembly; //just get some arbitrary object

            if (_assemblyInfo != null &&
                _assemblyInfo.FullName.ToUpper().EndsWith("969DB8053D3322AC"))
            {
                return true;
            }
            return false;
        }
    }
}
