using System.Collections;
using System.Collections.Generic;

/// <summary>
/// Gives a non-generic enumerator as a typed one.
/// </summary>
internal static class EnumeratorAdapter
{
    public static IEnumerator<T> As<T>(IEnumerator enumerator)
    {
        while (enumerator.MoveNext())
            yield return (T)enumerator.Current;
    }
}
