using System.Collections;
using System.Collections.Generic;

namespace Quatezo.IO
{
    internal static class EnumHelper
    {
        /// <summary>
        /// Walks a non-generic enumerator as a typed one; each item is cast to T.
        /// </summary>
        public static IEnumerator<T> ToEnumerator<T>(IEnumerator enumerator)
        {
            while (enumerator.MoveNext())
            {
                yield return (T)enumerator.Current;
            }
        }
    }
}
