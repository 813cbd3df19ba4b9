using System;
using System.Collections.Generic;
using System.IO;

namespace Quatezo.IO
{
    /// <summary>
    /// Path helpers shared by the file systems. Remote paths use '/' and also accept '\\' as a
    /// separator; local paths follow System.IO.
    /// </summary>
    public static class FileSystemPath
    {
        /// <summary>
        /// The characters that make a path a mask.
        /// </summary>
        public static readonly char[] Wildcards = { '*', '?' };

        /// <summary>
        /// Separators of a remote path; the first is the one written.
        /// </summary>
        public static readonly char[] WindowsDirectorySeparators = { '/', '\\' };

        /// <summary>
        /// Characters that no remote path may hold: a command line ends at them.
        /// </summary>
        public static readonly char[] InvalidRemotePathChars = { '\0', '\r', '\n' };

        public static void ValidateRemotePath(string path, string paramName)
        {
            ValidateRemotePathCanBeEmpty(path, paramName);
            if (path.Length == 0)
            {
                throw new ArgumentException(FileSystemMessages.ArgumentEmptyPath, paramName);
            }
        }

        public static void ValidateRemotePathCanBeEmpty(string path, string paramName)
        {
            Validate(path, paramName, InvalidRemotePathChars);
        }

        public static void ValidateLocalPath(string path, string paramName)
        {
            ValidateLocalPathCanBeEmpty(path, paramName);
            if (path.Trim().Length == 0)
            {
                throw new ArgumentException(FileSystemMessages.ArgumentEmptyPath, paramName);
            }
        }

        public static void ValidateLocalPathCanBeEmpty(string path, string paramName)
        {
            Validate(path, paramName, Path.GetInvalidPathChars());
        }

        private static void Validate(string path, string paramName, char[] invalidChars)
        {
            if (path == null)
            {
                throw new ArgumentNullException(paramName, FileSystemMessages.ArgumentNullPath);
            }
            if (path.IndexOfAny(invalidChars) != -1)
            {
                throw new ArgumentException(FileSystemMessages.ArgumentIllegalPath, paramName);
            }
        }

        /// <summary>
        /// Splits a path at its last separator: "/data/logs" gives "/data" and "logs", "/logs"
        /// gives "/" and "logs", "logs" gives "" and "logs". Trailing separators are ignored.
        /// </summary>
        public static void SplitPath(string path, out string directory, out string name)
        {
            string trimmed = path.TrimEnd(WindowsDirectorySeparators);
            if (trimmed.Length == 0)
            {
                trimmed = path;
            }
            int separator = trimmed.LastIndexOfAny(WindowsDirectorySeparators);
            directory = separator < 0 ? string.Empty : trimmed.Substring(0, separator == 0 ? 1 : separator);
            name = trimmed.Substring(separator + 1);
        }

        public static string GetRemoteDirectoryName(string path)
        {
            string directory;
            string name;
            SplitPath(path, out directory, out name);
            return directory;
        }

        public static string GetRemoteFileName(string path)
        {
            string directory;
            string name;
            SplitPath(path, out directory, out name);
            return name;
        }

        /// <summary>
        /// Joins two remote paths with '/'; a rooted second path is returned as it is.
        /// </summary>
        public static string Combine(string path1, string path2)
        {
            if (path1.Length == 0 || IsPathRooted(path2))
            {
                return path2;
            }
            if (path2.Length == 0 || path1.IndexOfAny(WindowsDirectorySeparators, path1.Length - 1) != -1)
            {
                return path1 + path2;
            }
            return path1 + WindowsDirectorySeparators[0] + path2;
        }

        /// <summary>
        /// True for "/x", "\\x" and "C:x" paths.
        /// </summary>
        public static bool IsPathRooted(string path)
        {
            return path.Length > 0 && (path.IndexOfAny(WindowsDirectorySeparators, 0, 1) == 0 || (path.Length > 1 && path[1] == ':'));
        }

        /// <summary>
        /// Normalizes a remote path with '/' as separator.
        /// </summary>
        public static string NormalizePath(string path)
        {
            return NormalizePath(path, WindowsDirectorySeparators[0]);
        }

        /// <summary>
        /// Writes every separator as <paramref name="separator"/> and resolves the "." and ".."
        /// steps: "a/./b/../c" gives "a" + separator + "c". A leading ".." of a relative path is
        /// kept.
        /// </summary>
        public static string NormalizePath(string path, char separator)
        {
            var parts = new List<string>();
            foreach (string part in path.Split(WindowsDirectorySeparators))
            {
                int last = parts.Count - 1;
                if (part == ".")
                {
                    continue;
                }
                if (part == ".." && last >= 0 && parts[last] != "..")
                {
                    // Above the root there is nothing to go back over: the step is dropped.
                    if (last > 0 || parts[0].Length > 0)
                    {
                        parts.RemoveAt(last);
                    }
                    continue;
                }
                parts.Add(part);
            }
            return string.Join(separator.ToString(), parts.ToArray());
        }
    }
}
