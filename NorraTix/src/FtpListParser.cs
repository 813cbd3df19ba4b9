using System;
using System.Globalization;
using NorraTix.Net;

internal sealed class FtpListParser {

    // Months according to RFC, followed by alternative names for many of the months in many different languages
    private static readonly string[] ms_months = new string[] {
        "jan", "feb", "mar", "apr", "may", "jun", "jul", "aug", "sep", "oct", "nov", "dec",
        // A few simple, extra month names
        "gen", "fév", "mär", "avr", "mai", "jui", "jui", "aou", "set", "okt", null, "déc",
        "jän", "fev", "maa", "abr", "maj", "giu", "lug", "ago", null, "out", null, "dez",
        "ene", null, null, null, "mag", null, null, "ago", null, "ott", null, "dic",
        null, null, null, null, "mei", null, null, "ag", null, null, null, "des"};
    
    /// <summary>
    /// Builds up an FtpFileInfo object from the passed values, correcting a negative size,
    /// and returns null if no name is given.
    /// </summary>
    private static FtpFileInfo CreateFileInfo(Ftp ftp, string source, FtpFileOs os, string name, long size, FtpFileType type, DateTime lastModified, string link, string permissions, string group, string owner) {
        // A negative size is what the parsers get back from ParseLong when a field is not a
        // number; it is stored as 0.
        if ((size < 0)) {
            size = 0;
        }

        if ((string.IsNullOrEmpty(name) == true)) {
            return null;
        }

        // Every entry built here gets the same fixed "!" argument.
        return (new FtpFileInfo(ftp, source, os, "!", name, size, type, lastModified, link, group, owner, permissions));
    }
    
    /// <summary>
    ///      Parses a string of digits as an integer.
    ///      </summary>
    ///      <returns>The value, or -1 if the string is null or not a plain number.</returns>
    private static int ParseInt(string input) {
        if ((input == null)) {
            return -1;
        }
        
        // The digit check rejects signs, spaces and group separators that int.Parse would accept.
        // Values that still do not fit in an int end in the catch and return -1.
        for (int i = 0; (i < input.Length); i++) {
            if ((char.IsDigit(input[i]) == false)) {
                return -1;
            }
        }
        
        try {
            return int.Parse(input);
        }
        catch {
            return -1;
        }
    }
    
    /// <summary>
    /// Works like ParseInt but for 64-bit values; it returns -1 for null, non-digits or overflow.
    /// </summary>
    private static long ParseLong(string input) {
        if ((input == null)) {
            return -1;
        }
        
        for (int i = 0; (i < input.Length); i++) {
            if ((char.IsDigit(input[i]) == false)) {
                return -1;
            }
        }
        
        try {
            return long.Parse(input);
        }
        catch {
            return -1;
        }
    }
    
    /// <summary>
    ///      Called by the parsing code once a month has been read in to find the month
    ///      among the month names in the constant array.
    ///      </summary>
    ///      <param name="monthName">The name of the month as read in from the server response</param>
    ///      <returns>The month number from 1 to 12, or 0 if the name is not known.</returns>
    private static int ConvertMonthName(string monthName) {
        // Only three-letter names can match, so names such as "ag" in the table are never found.
        // The comparison ignores case.
        if ((monthName.Length == 3)) {
            monthName = monthName.ToLower();
            for (int i = 0; (i < ms_months.Length); i++) {
                if ((monthName == ms_months[i])) {
                    return ((i % 12) 
                                + 1);
                }
            }
        }
        
        return 0;
    }
    
    /// <summary>
    /// Reads the next token separated by spaces or tabs, starting at the given index.
    /// </summary>
    /// <returns>
    /// The token, or null with the index set to -1 if no token is left.
    /// </returns>
    private static string GetToken(string input, ref int index) {
        // An index of -1 left by an earlier call, or one past the end, keeps returning null.
        // Callers can therefore chain calls without checking the index after each one.
        if (((index < 0) 
                    || (index > input.Length))) {
            index = -1;
            return null;
        }

        if ((index == input.Length)) {
            index = -1;
            return null;
        }

        // Skip whitespace.
        while (((input[index] == ' ') 
                    || (input[index] == '\t'))) {
            index++;
            if ((index == input.Length)) {
                index = -1;
                return null;
            }
        }

        int start = index;
        // Scan until whitespace is encountered.
        while (((input[index] 
                    != ' ') 
                    && (input[index] != '\t'))) {
            // At the end of the input the index stays at input.Length, and the next call returns
            // null.
            index++;
            if ((index == input.Length)) {
                // We've hit the end of the passed in string.
                break;
            }
        }

        // After the call the index points at the separator that follows the token. Callers that
        // take the rest of the line as a name skip that separator with index + 1.
        return input.Substring(start, (index - start));
    }
    
    /// <summary>
    /// Returns the lower-case value of the type fact of an MLSD line, "file" for system-specific types,
    /// or null for parent and current directory entries and lines without a type fact.
    /// </summary>
    internal static string ParseTypeFact(string input) {
        string fileName;
        string fact = ReadOutMlsdFactString(input, out fileName);
        if ((fact != null)) {
            int index = 0;
            while ((index < fact.Length)) {
                int equals = fact.IndexOf('=', index);
                if ((equals < 0)) {
                    return null;
                }

                int semi = fact.IndexOf(';', equals);
                if ((semi < 0)) {
                    semi = fact.Length;
                }

                // Fact names are compared case-insensitively. The fact string always ends with
                // ';', so the last fact is also split correctly.
                string factName = fact.Substring(index, (equals - index)).ToLower(CultureInfo.InvariantCulture);
                string factValue = fact.Substring((equals + 1), (semi - equals - 1));
                index = (semi + 1);
                if ((factName == "type")) {
                    string value = factValue.ToLower(CultureInfo.InvariantCulture).Trim();
                    if (((value == "pdir") 
                                || (value == "cdir"))) {
                        return null;
                    }

                    // Types beginning with "os." are system-specific, and they are treated as
                    // plain files.
                    if (value.StartsWith("os.")) {
                        return "file";
                    }

                    return value;
                }
            }
        }

        return null;
    }
    
    /// <summary>
    ///      Conversion helper for Y2K
    ///      </summary>
    ///      <param name="month">The month</param>
    ///      <param name="day">The day</param>
    ///      <returns>The correct year for the specified month and day</returns>
    private static int ConvertYear(int month, int day) {
        // A listing date with no year is taken to fall in the last 350 days. A date more than 350
        // days back is moved to the current year. For example, on 10 March a date of "Dec 5" falls
        // in last year, while "Mar 1" is only 9 days back and also stays in last year.
        int year;
        try {
            DateTime now = DateTime.Now;
            year = (now.Year - 1);
            TimeSpan diff = (DateTime.Now - new DateTime(year, month, day));
            if ((diff.TotalDays < 350)) {
                return year;
            }
            return (year + 1);
        }
        catch {
            return DateTime.Now.Year;
        }   
    }
    
    /// <summary>
    /// Parses an MS-DOS style list line
    /// </summary>
    /// <returns>The resulting <see cref="FtpFileInfo"/> or null, if the input string does not represent a valid file system item</returns>
    private static FtpFileInfo ParseMsDosLine(Ftp ftp, string input) {
        int index = 0;
        
        // mm-dd-yy hh:mm[AP]M 
        // 01-23-01  01:40PM       
        
        // Read out date parts
        string datePart = GetToken(input, ref index);
        if ((datePart == null)) {
            return null;
        }

        string[] dateParts = datePart.Split('-');
        if ((dateParts.Length != 3)) {
            return null;
        }

        int month = ParseInt(dateParts[0]);
        int day = ParseInt(dateParts[1]);
        int year = ParseInt(dateParts[2]);
        // Two-digit years 00 to 49 become 2000 to 2049, and 50 to 99 become 1950 to 1999.
        // Four-digit years stay as they are.
        if ((year < 50)) {
            year = (year + 2000);
        }
        else {
            if ((year < 100)) {
                year = (year + 1900);
            }
        }
        
        // Read out time parts
        datePart = GetToken(input, ref index);
        if ((datePart == null)) {
            return null;
        }

        bool pm = false;
        bool twelveHour = false;
        if (datePart.EndsWith("M")) {
            twelveHour = true;
            pm = datePart.EndsWith("PM");
            datePart = datePart.Substring(0, (datePart.Length - 2));
        }

        // Appending ":00" supplies the seconds when the time has none. For example, "01:40"
        // becomes 01:40:00, and a time that already has seconds yields a fourth part that is
        // ignored.
        string[] timeParts = (datePart + ":00").Split(':');
        if (((timeParts.Length < 3) 
                    || (timeParts.Length > 4))) {
            return null;
        }

        int hour = ParseInt(timeParts[0]);
        int minute = ParseInt(timeParts[1]);
        int second = ParseInt(timeParts[2]);

        // Convert 12-hour time to 24-hour time
        if (((hour == 12) 
                    && twelveHour)) {
            hour = 0;
        }

        if (pm) {
            hour = (hour + 12);
        }
        
        // Get whether it is a file or directory
        datePart = GetToken(input, ref index);
        if ((datePart == null)) {
            return null;
        }

        long size = ParseLong(datePart);
        FtpFileType type;
        String name;
        // In this case the third field is a non-number such as "<DIR>". The name is taken at a
        // fixed 10 characters after that token, which depends on the usual column layout.
        if ((size < 0)) {
            size = 0;
            type = FtpFileType.Directory;
            // Get the name as the rest of the line.
            name = input.Substring((index + 10));
        }
        else {
            type = FtpFileType.File;
            // Get the name as the rest of the line.
            name = input.Substring((index + 1));
        }

        DateTime lastModified;
        try {
            // Unparsable fields come out as -1, which makes the constructor throw; the current
            // time is then used instead.
            lastModified = new DateTime(year, month, day, hour, minute, second);
        }
        catch {
            lastModified = DateTime.Now;
        }
        
        // Build file info
        return CreateFileInfo(ftp, input, FtpFileOs.Dos, name, size, type, lastModified, null, null, null, null);
    }
    
    /// <summary>
    /// Parses an EPLF style line
    /// </summary>
    /// <returns>The resulting <see cref="FtpFileInfo"/> or null, if the input string does not represent a valid file system item</returns>
    private static FtpFileInfo ParseEplfLine(Ftp ftp, string input) {
        
        // EPLF format takes this general form:
        // +fact1,fact2,fact3,fact4,fact5,...,factN<TAB>filename
        // We don't care about most attributes, except a few.
        //
        // s - file size
        // m - last modification time
        // / - directory
        // r - file
        if ((input[0] == '+')) {
            FtpFileType type = FtpFileType.File;
            long size = 0;
            DateTime lastModified = DateTime.Now;
            int startIndex = 1;

            // Facts are handled only when a comma follows them, and the first tab starts the name.
            // A line with no tab is rejected.
            for(int index = 1; (index < input.Length); index++) {
                if ((input[index] == '\t')) {
                    // After tab: the name, then done.
                    string name = input.Substring((index + 1), (input.Length - index - 1));
                    return CreateFileInfo(ftp, input, FtpFileOs.EpLf, name, size, type, lastModified, null, null, null, null);
                }

                if ((input[index] == ',')) {
                    // An attribute.
                    switch (input[startIndex]) {
                        case 'r':
                            type = FtpFileType.File;
                            break;
                        case 's':
                            size = ParseLong(input.Substring((startIndex + 1), (index - startIndex - 1)));
                            break;
                        case 'm':
                            try {
                                long dateSecondsFrom1970 = long.Parse(input.Substring((startIndex + 1), (index - startIndex - 1)));
                                // Converts Unix seconds to DateTime ticks. 62135596800 is the
                                // number of seconds from 1 January 0001 to 1 January 1970, and
                                // each second is 10,000,000 ticks.
                                dateSecondsFrom1970 = ((dateSecondsFrom1970 + 62135596800L) 
                                            * 10000000L);
                                lastModified = new DateTime(dateSecondsFrom1970).ToLocalTime();
                            }
                            catch {
                            }
                            break;
                        case '/':
                            type = FtpFileType.Directory;
                            break;
                    }

                    startIndex = (index + 1);
                }
            }
        }
        
        return null;
    }
    
    /// <summary>
    /// Parses an IBM 4690 style list line
    /// </summary>
    /// <returns> The resulting <see cref="FtpFileInfo"/> or null, if the input string does not represent a valid file system item</returns>
    private static FtpFileInfo ParseIbm4690Line(Ftp ftp, string input) {
        int index = 0;
        
        // The line starts with the size
        string token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }

        long size = ParseLong(token);
        if ((size < 0)) {
            return null;
        }

        // A DIR marker before the date makes it a directory
        FtpFileType type = FtpFileType.File;
        token = GetToken(input, ref index);
        string[] dateParts;
        // Tokens are skipped until one of 10 characters splits into 3 parts on '-' (mm-dd-yyyy). A
        // "DIR" token seen on the way marks the entry as a directory.
        for (;;) {
            if ((token == "DIR")) {
                type = FtpFileType.Directory;
            }

            token = GetToken(input, ref index);
            if ((token == null)) {
                return null;
            }

            if ((token.Length == 10)) {
                dateParts = token.Split('-');
                if ((dateParts.Length == 3)) {
                    break;
                }
            }
        }

        int month = ParseInt(dateParts[0]);
        int day = ParseInt(dateParts[1]);
        int year = ParseInt(dateParts[2]);
        if ((year < 50)) {
            year = (year + 2000);
        }
        else {
            if ((year < 100)) {
                year = (year + 1900);
            }
        }
        
        // Read out time parts
        token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }
        
        string[] tokenParts = (token + ":00").Split(':');
        if (((tokenParts.Length < 3) 
                    || (tokenParts.Length > 4))) {
            return null;
        }

        int hour = ParseInt(tokenParts[0]);
        int minute = ParseInt(tokenParts[1]);
        int second = ParseInt(tokenParts[2]);

        DateTime lastModified;
        try {
            lastModified = new DateTime(year, month, day, hour, minute, second);
        }
        catch {
            lastModified = DateTime.Now;
        }
        
        // The name is the rest of the line after the time token, with surrounding whitespace
        // trimmed.
        string name = input.Substring((index + 1)).Trim();
        
        // Build file info
        return CreateFileInfo(ftp, input, FtpFileOs.Ibm4690, name, size, type, lastModified, null, null, null, null);
    }
    
    /// <summary>
    /// Parses a standard FTP directory listing line
    /// </summary>
    /// <returns> The resulting <see cref="FtpFileInfo" /> or null, if the input string does not represent a valid file system item</returns>
    public static FtpFileInfo ParseListing(Ftp ftp, string input, FtpListingCommand command) {
        // MLSD lines go straight to their own parser. Every other line is tried against each
        // format in order until one accepts it, so a looser parser placed earlier could take lines
        // meant for a later one.
        if ((input != null)) {
            if ((command == FtpListingCommand.Mlsd)) {
                return ParseMlsdLine(ftp, input);
            }
            // The length check guards the parsers that read input[0] without checking it first.
            if ((input.Length < 2)) {
                return null;
            }
            FtpFileInfo result = ParseEplfLine(ftp, input);
            if ((result != null)) {
                return result;
            }
            result = ParseUnixLine(ftp, input);
            if ((result != null)) {
                return result;
            }
            result = ParseVmsLine(ftp, input);
            if ((result != null)) {
                return result;
            }
            result = ParseMsDosLine(ftp, input);
            if ((result != null)) {
                return result;
            }
            result = ParseIbm4690Line(ftp, input);
            if ((result != null)) {
                return result;
            }
            result = ParseZosLine(ftp, input);
            if ((result != null)) {
                return result;
            }
            // The bare-name fallback comes last because it accepts almost any line that has no
            // space.
            result = ParseLongListingDirectoryLine(ftp, input);
            if ((result != null)) {
                return result;
            }
        }
        return null;
    }
    
    /// <summary>
    /// Called to read out one MLSD list type value and return where the split is for the next one.
    /// It returns the fact string, and, sets 'fileName' to the file string.
    /// </summary>
    /// <returns> The resulting string or null, if the input string does not represent a valid token</returns>
    private static string ReadOutMlsdFactString(string input, out string fileName) {
        fileName = null;
        string fact;

        // The facts end at the first "; " and the name follows it. If there is no "; ", the first
        // space is the split and a ';' is added so the facts are still terminated.
        int nextSpace = input.IndexOf("; ");
        if ((nextSpace == -1)) {
            nextSpace = input.IndexOf(' ');
            if ((nextSpace == -1)) {
                return null;
            }
            fact = (input.Substring(0, nextSpace) + ";");
            fileName = input.Substring((nextSpace + 1), (input.Length - nextSpace - 1));
        }
        else {
            fact = input.Substring(0, nextSpace);
            fileName = input.Substring((nextSpace + 2), (input.Length - nextSpace - 2));
        }

        // "." and ".." give a null fact, which makes both MLSD parsers skip these entries.
        if (((fileName == ".") 
                    || (fileName == ".."))) {
            return null;
        }

        return fact;
    }
    
    /// <summary>
    /// Parses an MLSD-formatted line. Format is RFC-3659 MLSD.
    /// </summary>
    /// <returns> The resulting <see cref="FtpFileInfo" /> or null, if the input string does not represent a valid file system item</returns>
    internal static FtpFileInfo ParseMlsdLine(Ftp ftp, string input) {
        string fileName;
        string fact = ReadOutMlsdFactString(input, out fileName);
        if ((fact == null)) {
            return null;
        }

        long size = 0;
        FtpFileType type = FtpFileType.File;
        DateTime lastModified = DateTime.Now;
        int index = 0;
        while ((index < fact.Length)) {
            int equals = fact.IndexOf('=', index);
            if ((equals < 0)) {
                return null;
            }

            int semi = fact.IndexOf(';', equals);
            if ((semi < 0)) {
                semi = fact.Length;
            }

            string factName = fact.Substring(index, (equals - index)).ToLower(CultureInfo.InvariantCulture);
            string factValue = fact.Substring((equals + 1), (semi - equals - 1));
            index = (semi + 1);
            switch (factName) {
                case "size":
                    size = ParseLong(factValue);
                    break;
                case "type":
                    // Any type other than file or dir drops the line. This includes cdir, pdir and
                    // "os." types.
                    switch (factValue.ToLower(CultureInfo.InvariantCulture)) {
                        case "file":
                            type = FtpFileType.File;
                            break;
                        case "dir":
                            type = FtpFileType.Directory;
                            break;
                        default:
                            return null;
                    }

                    break;
                case "modify":
                    try {
                        // The modify fact is UTC per RFC 3659, so it is converted to local time.
                        // Fractional seconds make the fact fail this exact format, and the current
                        // time is used instead.
                        lastModified = DateTime.ParseExact(factValue, "yyyyMMddHHmmss", CultureInfo.InvariantCulture).ToLocalTime();
                    }
                    catch (FormatException) {
                        lastModified = DateTime.Now;
                    }

                    break;
                default:
                    break;
            }
        }

        return CreateFileInfo(ftp, input, FtpFileOs.Mlsd, fileName, size, type, lastModified, null, null, null, null);
    }
    
    /// <summary>
    /// Parses a line that holds nothing but a file name
    /// </summary>
    /// <returns>The resulting <see cref="FtpFileInfo"></see> or null, if the input string does not represent a valid file system item</returns>
    private static FtpFileInfo ParseLongListingDirectoryLine(Ftp ftp, string input) {
        if ((input.IndexOfAny(new char[] {' ', '$', ':', '[', ']', '<', '>'}) < 0)) {
            return CreateFileInfo(ftp, input, FtpFileOs.Unknown, input, 0, FtpFileType.File, DateTime.Now, null, null, null, null);
        }

        return null;
    }
    
    /// <summary>
    /// Parses a Unix-style directory listing line
    /// </summary>
    /// <returns> The resulting <see cref="FtpFileInfo" /> or null, if the input string does not represent a valid file system item</returns>
    private static FtpFileInfo ParseUnixLine(Ftp ftp, string input) {
        // Only lines whose first character is a known Unix file-type letter are tried here.
        if ((("-bcdlpsI").IndexOf(input[0]) < 0)) {
            return null;
        }
        
        // Removes ANSI escape sequences that might be contained in the listing
        int start;
        // Each "ESC [ ... m" color sequence is cut out. An unterminated sequence rejects the whole
        // line.
        while (((start = input.IndexOf("\u001B[")) >= 0)) {
            int stop = input.IndexOf('m', start);
            if ((stop < 0)) {
                return null;
            }

            input = (input.Substring(0, start) + input.Substring((stop + 1)));
        }

        int index = 0;
        long size;
        int year = 0;
        int month;
        int day;
        int hour = 0;
        int minute = 0;
        string owner = null;
        string group = null;
        FtpFileType type;
        switch (input[0]) {
            case 'd':
                type = FtpFileType.Directory;
                break;
            case 'l':
                type = FtpFileType.Symlink;
                break;
            default:
                type = FtpFileType.File;
                break;
        }
        
        string permissions = GetToken(input, ref index);
        if ((permissions == null)) {
            return null;
        }
        
        string token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }
        
        string field1 = null;
        string field2 = null;
        string field3 = null;
        string field4 = null;
        // Some servers write "folder" in place of a link count; the token after it is skipped.
        if ((token == "folder")) {
            if ((GetToken(input, ref index) == null)) {
                return null;
            }
        }
        else {
            field3 = token;
            field4 = GetToken(input, ref index);
        }
        
        // The last four tokens before the month name are kept in a sliding window, because the
        // owner, group and size columns differ in number between servers.
        for (;;) {
            // Scan for the month name. The tokens before it are kept as possible
            // owner, group and size fields.
            token = GetToken(input, ref index);
            if ((token == null)) {
                return null;
            }
            
            month = ConvertMonthName(token);
            if ((month == 0)) {
                field1 = field2;
                field2 = field3;
                field3 = field4;
                field4 = token;
                continue;
            }
            
            token = GetToken(input, ref index);
            if ((token == null)) {
                return null;
            }
            // A token of one or two characters after the month is the day, giving the "Mon dd
            // time" order. Otherwise the day came before the month, and the token is already the
            // time or year.
            if ((token.Length <= 2)) {
                day = ParseInt(token);
                token = GetToken(input, ref index);
                if ((token == null)) {
                    return null;
                }
                field1 = field2;
                field2 = field3;
                field3 = field4;
                field4 = null;
            }
            else {
                day = ParseInt(field4);
            }
            long size3 = ParseLong(field3);
            long size4 = ParseLong(field4);
            if ((size3 >= 0)) {
                owner = field1;
                group = field2;
                // A group or size ending in ',' is a device major number, so size is 0 for device
                // entries.
                if (((field2 != null) 
                            && field2.EndsWith(","))) {
                    size = 0;
                }
                else {
                    size = size3;
                }
            }
            else {
                if ((size4 >= 0)) {
                    if (((field3 != null) 
                                && field3.EndsWith(","))) {
                        size = 0;
                    }
                    else {
                        size = size4;
                    }
                }
                else {
                    size = 0;
                }
            }
            // The last token must be "h:mm", "hh:mm" or a year of four or more characters.
            // Anything else rejects the line.
            if ((day > 0)) {
                if (((token.Length == 4) 
                            && (token[1] == ':'))) {
                    hour = ParseInt(token.Substring(0, 1));
                    minute = ParseInt(token.Substring(2, 2));
                    break;
                }
                if (((token.Length == 5) 
                            && (token[2] == ':'))) {
                    hour = ParseInt(token.Substring(0, 2));
                    minute = ParseInt(token.Substring(3, 2));
                    break;
                }
                if ((token.Length >= 4)) {
                    year = ParseInt(token);
                    break;
                }
            }
            return null;
        }

        // A time of day means the listing omitted the year, so it is inferred from the month and
        // day.
        if ((year <= 0)) {
            year = ConvertYear(month, day);
        }
        
        DateTime lastModified;
        try {
            lastModified = new DateTime(year, month, day, hour, minute, 0);
        }
        catch {
            try {
                // An invalid day, such as 31 in a 30-day month, falls back to the first of that
                // month.
                lastModified = new DateTime(year, month, 1, hour, minute, 0);
            }
            catch {
                lastModified = DateTime.Now;
            }
        }

        // The name is everything after the time or year token, so names containing spaces are kept
        // whole.
        string name = input.Substring((index + 1));
        
        // Remove Symlink target from name
        string target = null;
        if ((type == FtpFileType.Symlink)) {
            // Only the last " -> " separates the link target, so an arrow inside the link name
            // stays in the name.
            index = name.LastIndexOf(" -> ");
            if ((index > 0)) {
                target = name.Substring((index + 4)).Trim();
                name = name.Substring(0, index);
            }
        }
        
        if ((name.Length == 0)) {
            return null;
        }

        // Protect against bogus root entries
        if (((name == ".") 
                    || (name == ".."))) {
            return null;
        }

        return CreateFileInfo(ftp, input, FtpFileOs.Unix, name, size, type, lastModified, target, permissions, group, owner);
    }
    
    /// <summary>
    /// Parses a VMS style directory listing line
    /// </summary>
    /// <returns> The resulting <see cref="FtpFileInfo" /> or null, if the input string does not represent a valid file system item</returns>
    private static FtpFileInfo ParseVmsLine(Ftp ftp, string input) {
        int index = 0;
        string token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }

        int separatorIndex = token.IndexOf(";");
        if ((separatorIndex < 0)) {
            return null;
        }

        FtpFileType type = FtpFileType.File;
        string name = token.Substring(0, separatorIndex);
        // A ".DIR" suffix marks a directory and is removed from the name.
        if (name.EndsWith(".DIR")) {
            type = FtpFileType.Directory;
            name = name.Substring(0, (name.Length - 4));
        }

        token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }

        long size = 0;
        long parsedSize = ParseLong(token);
        if ((parsedSize >= 0)) {
            // Size in blocks of 512 bytes
            size = ((parsedSize * 512));
        }
        else {
            // In the "used/allocated" form only the figure after the slash is used, as a byte
            // count.
            separatorIndex = token.LastIndexOf('/');
            if ((separatorIndex > 0)) {
                parsedSize = ParseLong(token.Substring((separatorIndex + 1)));
                if ((parsedSize > 0)) {
                    size = parsedSize;
                }
            }
        }

        // A size field starting with '%' is a server error message, so the entry is returned
        // marked as VmsError.
        if (((size == 0) 
                    && (token[0] == '%'))) {
            return CreateFileInfo(ftp, input, FtpFileOs.VmsError, name, 0, type, DateTime.Now, null, null, null, null);
        }

        token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }

        string[] dateParts = token.Split('-');
        if ((dateParts.Length != 3)) {
            return CreateFileInfo(ftp, input, FtpFileOs.VmsError, name, 0, type, DateTime.Now, null, null, null, null);
        }

        int day = ParseInt(dateParts[0]);
        int month = ConvertMonthName(dateParts[1]);
        int year = ParseInt(dateParts[2]);
        
        // Last modified time
        token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }

        // Hundredths of a second after '.' make a fourth or fifth part, which is ignored.
        string[] timeParts = (token + ":00").Split(new char[] {':', '.'});
        if (((timeParts.Length < 3) 
                    || (timeParts.Length > 5))) {
            return null;
        }
        
        int hour = ParseInt(timeParts[0]);
        int minute = ParseInt(timeParts[1]);
        int second = ParseInt(timeParts[2]);
        
        // Build file info
        DateTime lastModified;
        try {
            lastModified = new DateTime(year, month, day, hour, minute, second);
        }
        catch {
            lastModified = DateTime.Now;
        }
        return CreateFileInfo(ftp, input, FtpFileOs.Vms, name, size, type, lastModified, null, null, null, null);
    }

    /// <summary>
    /// Parses a z/OS data set line. The third column must be a 10-character date starting with 19
    /// or 20, the next-to-last token must be PS, PO or PO-E, and the last token is the data set
    /// name.
    /// </summary>
    private static FtpFileInfo ParseZosLine(Ftp ftp, string input) {
        int index = 0;

        // Volume       Unit    Referred        Ext     Used       Recfm  Lrecl  BlkSz  Dsorg  Dsname

        string token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }

        string volume = token;
        token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }

        string unit = token;
        token = GetToken(input, ref index);
        if ((token == null)) {
            return null;
        }

        string referred = token;
        // The column header line is skipped.
        if (((volume == "Volume") 
                    && (unit == "Unit") 
                    && (referred == "Referred"))) {
            return null;
        }

        if ((referred.Length != 10)) {
            return null;
        }

        string last = null;
        string previous = null;
        for (;;) {
            string next = GetToken(input, ref index);
            if ((next == null)) {
                string organization = previous;
                if (((organization == null) 
                            || ((organization != "PS") 
                            && ((organization != "PO") 
                            && (organization != "PO-E"))))) {
                    return null;
                }

                if ((!referred.StartsWith("20") 
                            && !referred.StartsWith("19"))) {
                    return null;
                }

                return (new FtpFileInfo(ftp, input, FtpFileOs.Zos, "!", last, 0, FtpFileType.File, DateTime.Now, null, null, null, null));
            }

            previous = last;
            last = next;
        }
    }
}
