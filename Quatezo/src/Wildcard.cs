using System;

namespace Quatezo
{
    /// <summary>
    /// Wildcard functions.
    /// </summary>
    internal static class Wildcard
    {
        /// <summary>
        /// Characters that switch Match from a plain comparison to pattern matching.
        /// </summary>
        private static readonly char[] Wildcards = { '*', '?' };

        /**
         * Tests whether or not a given path matchs a given pattern.
         *
         * @param pattern The pattern to match against. Must not be
         *                <code>null</code>.
         * @param s     The source to match against. Must not be
         *                <code>null</code>.
         *
         * @return <code>true</code> if the pattern matches against the string,
         *         or <code>false</code> otherwise.
         */
        public static bool Match(string pattern, string s)
        {
            // Case-sensitive by default.
            return Match(pattern, s, false);
        }

        /**
         * Tests whether or not a given path matchs a given pattern.
         *
         * @param pattern The pattern to match against. Must not be
         *                <code>null</code>.
         * @param s     The source to match against. Must not be
         *                <code>null</code>.
         * @param ignoreCase true to ignore wildcard pattern and wildcard source case.
         *
         * @return <code>true</code> if the pattern matches against the string,
         *         or <code>false</code> otherwise.
         */
        public static bool Match(string pattern, string s, bool ignoreCase)
        {
            //available wild pattern: *?
            if ((pattern == null) || (pattern == "*.*"))
            {
                // A null pattern, or exactly "*.*", matches any name, including names without a
                // dot.
                return true;
            }
            if (pattern.IndexOfAny(Wildcards) == -1)
            {
                // With no wildcard characters, this is a whole-string comparison that honours
                // ignoreCase.
                return string.Compare(s, pattern, ignoreCase) == 0;
            }
            if (ignoreCase)
            {
                // ToLower uses the current culture.
                pattern = pattern.ToLower();
                s = s.ToLower();
            }
            int sIndex = 0;
            int pIndex = 0;
            // The first pass matches the literal prefix up to the first '*', with '?' matching any
            // single character.
            while ((sIndex < s.Length) && (pIndex < pattern.Length) && (pattern[pIndex] != '*'))
            {
                if ((pattern[pIndex] != s[sIndex]) && (pattern[pIndex] != '?'))
                {
                    return false;
                }
                sIndex++;
                pIndex++;
            }
            if (pIndex == pattern.Length)
            {
                // With no '*' in the pattern, the match holds only if both strings ended together,
                // so "a?c" matches "abc" but not "abcd".
                return (s.Length == pattern.Length);
            }
            int backtrackS = 0;
            int backtrackP = 0;
            while (sIndex < s.Length)
            {
                if ((pIndex < pattern.Length) && (pattern[pIndex] == '*'))
                {
                    pIndex++;
                    if (pIndex >= pattern.Length)
                    {
                        // A trailing '*' matches the rest of the string.
                        return true;
                    }
                    // Remembers where to resume after the star and which source position to retry
                    // next, so a later mismatch lets the star absorb one more character.
                    backtrackP = pIndex;
                    backtrackS = sIndex + 1;
                }
                else if ((pIndex < pattern.Length) && ((pattern[pIndex] == s[sIndex]) || (pattern[pIndex] == '?')))
                {
                    pIndex++;
                    sIndex++;
                }
                else
                {
                    // Example: for "a*c" against "abc", the star first absorbs nothing and 'c'
                    // fails on 'b'; the retry from index 2 then matches 'c'.
                    pIndex = backtrackP;
                    sIndex = backtrackS++;
                }
            }
            // Trailing stars match an empty remainder, so "ab*" matches "ab".
            while ((pIndex < pattern.Length) && (pattern[pIndex] == '*'))
            {
                pIndex++;
            }
            return (pIndex >= pattern.Length);
        }
    }
}
