using System;

namespace Pmg.Service.Framework
{
    public static class ServiceHelper
    {
        /// <summary>
        /// The first attribute of type T on the type, or null when it carries none.
        /// </summary>
        public static T GetAttribute<T>(Type type) where T : Attribute
        {
            object[] attributes = type.GetCustomAttributes(typeof(T), true);
            return attributes.Length > 0 ? (T)attributes[0] : null;
        }
    }
}
