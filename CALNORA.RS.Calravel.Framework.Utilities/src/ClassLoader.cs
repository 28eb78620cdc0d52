/*
 * Loads an assembly from a path and creates the first public class in it that is T or implements
 * interface T, returning null when none matches or anything throws.
 */
using System;
using System.Reflection;
using System.Linq;

namespace CALNORA.RS.Calravel.Framework.Utilities
{
    /// <summary>
    /// Class used to load class from a DLL and create an instance of them.
    /// </summary>
    public static class ClassLoader
    {
        public static T Create<T>(string strAssembly) where T : class
        {
            T tClass = default(T);
            try
            {
                Type tType = typeof(T);
                Assembly assm = Assembly.LoadFrom(strAssembly);
                foreach (Type tCurr in assm.GetTypes())
                {
                    if (tCurr.IsClass && tCurr.IsPublic)
                    {
                        // Classes merely deriving from a class T don't match.
                        if (tCurr.Equals(tType) || tCurr.GetInterfaces().Contains(tType))
                        {
                            // Requires a public parameterless constructor, else the catch runs.
                            tClass = (T)Activator.CreateInstance(tCurr);
                            Log.Instance().Info("Created instance of {0}", tCurr.Name);
                            break;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Load, scan and constructor failures all yield null.
                Log.Instance().Err(e);
                tClass = null;
            }
            return tClass;
        }
    }
}
