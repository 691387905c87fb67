/*
 * Reflection reads a public Instance property from a Java object; yields null when it's absent or
 * not a T.
 */
using System;
using System.Reflection;
using Java.Lang;

namespace RALNELOR.Mobile.TC2000.Droid.Utils
{
    public static class ObjectTypeHelper
    {
        public static T Cast<T>(this Java.Lang.Object obj) where T : class
        {
            var propInfo = obj.GetType().GetProperty("Instance");
            return propInfo == null ? null : propInfo.GetValue(obj, null) as T;
        }
    }
}
