/*
 * Static helpers that turn FTP server reply text into values and build the active-mode PORT or
 * EPRT command. Several parsers first call GetResponseText, which drops the three-character code
 * plus separator and keeps only the first line. Malformed replies mostly raise FtpException with
 * status InvalidResponse, but ParseQuotedPath and ParseDataEndPoint can return null instead.
 */
using System;
using System.Globalization;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;

internal static class FtpResponseParser
    {
	/// <summary>
        /// Get a <see cref="string"/> containing the active mode port argument to the PORT FTP command.
        /// </summary>
        /// <param name="localEndPoint">Local FTP control endpoint.</param>
        /// <returns>A <see cref="string"/> containing the active mode port argument.</returns>
        public static string CreatePortCommand(EndPoint localEndPoint)
        {
            IPEndPoint ipEndPoint = localEndPoint as IPEndPoint;
            // Only an IP endpoint can be described by these commands; anything else fails.
            if (ipEndPoint == null) {
                throw new NorraTix.Net.FtpException("Unable to transfer data because the FTP control channel is running over a non-TCP socket.", NorraTix.Net.FtpExceptionStatus.OperationFailed);
            }
            int port = ipEndPoint.Port;
            byte[] addressBytes = HostNameValidator.GetAddressBytes(ipEndPoint.Address);
            string address;
            int scopeIndex;
            // IPv6 uses EPRT with family 2, with the scope suffix after '%' removed and hex digits
            // uppercased. Any other address that is not four bytes falls through and is sent as
            // 0,0,0,0.
            if (addressBytes.Length != 4) {
                if (ipEndPoint.AddressFamily == AddressFamily.InterNetworkV6) {
                    address = ipEndPoint.Address.ToString();
                    scopeIndex = address.IndexOf('%');
                    if (scopeIndex >= 0) {
                        address = address.Substring(0, scopeIndex);
                    }
                    return string.Format("EPRT |2|{0}|{1}|", address.ToUpper(CultureInfo.InvariantCulture), port);
                }
                addressBytes = new byte[4];
            }
            // The port is split into a high and a low byte, e.g. 50000 becomes 195,80, since 195 *
            // 256 + 80 = 50000.
            return string.Format("PORT {0},{1},{2},{3},{4},{5}", addressBytes[0], addressBytes[1], addressBytes[2], addressBytes[3], (port >> 8) & 0xff, port & 0xff);
        }

        public static long ParseCrc(string response)
        {
            try {
                // The whole argument is read as hex, so callers pass just the checksum text; e.g.
                // "1A2B" gives 6699. Non-hex text or a value over 32 bits raises the XCRC error.
                return Convert.ToUInt32(response, 16);
            } catch {
                throw new NorraTix.Net.FtpException(string.Format("Unable to parse server response to {0} command.", "XCRC"), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
            }
        }

        /// <summary>
        /// Parse a FTP server response and get the message text portion.
        /// </summary>
        public static string GetResponseText(string response)
        {
            string text = response;
            int lineEnd = text.IndexOfAny(new char[] { '\n', '\r' });
            // A reply with no line break is rejected. The first four characters are taken as code
            // and separator, e.g. "213 1234\r\n" yields "1234".
            if (lineEnd < 0) {
                throw new NorraTix.Net.FtpException(string.Format("Invalid FTP response ({0}).", "C"), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
            }
            return response.Substring(4, lineEnd - 4).Trim();
        }

        public static long ParseSize(string response)
        {
            try {
                // The catch also wraps an FtpException from GetResponseText, so every failure
                // reports the SIZE error.
                return long.Parse(GetResponseText(response));
            } catch {
                throw new NorraTix.Net.FtpException(string.Format("Unable to parse server response to {0} command.", "SIZE"), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
            }
        }

        public static DateTime ParseModifiedTime(string response)
        {
            DateTime result;
            string text = GetResponseText(response);
            // Accepted lengths are 14 (YYYYMMDDHHMMSS) and 16 to 18, where one separator character
            // and one to three fraction digits follow. Length 15 would be a separator with no
            // digits. The character at index 14 is skipped, not checked.
            if (text.Length < 14) {
                throw new NorraTix.Net.FtpException(string.Format("Unable to parse server response to {0} command.", "MDTM"), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
            }
            if (text.Length > 18) {
                throw new NorraTix.Net.FtpException(string.Format("Unable to parse server response to {0} command.", "MDTM"), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
            }
            if (text.Length == 15) {
                throw new NorraTix.Net.FtpException(string.Format("Unable to parse server response to {0} command.", "MDTM"), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
            }
            // The text is normalised to 18 characters so the last three are milliseconds:
            // "YYYYMMDDHHMMSS.5" pads to ".500", giving 500 ms, and a bare 14-character value
            // becomes ".000".
            if (text.Length == 14) {
                text += ".0";
            }
            text = text.PadRight(18, '0');
            try {
                // Out-of-range fields such as month 13 make the DateTime constructor throw, which
                // becomes the MDTM error. No time zone Kind is set on the result.
                result = new DateTime(int.Parse(text.Substring(0, 4)), int.Parse(text.Substring(4, 2)), int.Parse(text.Substring(6, 2)), int.Parse(text.Substring(8, 2)), int.Parse(text.Substring(10, 2)), int.Parse(text.Substring(12, 2)), int.Parse(text.Substring(15, 3)));
            } catch {
                throw new NorraTix.Net.FtpException(string.Format("Unable to parse server response to {0} command.", "MDTM"), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
            }
            return result;
        }

        public static string ParseMlstLine(string response)
        {
            // The whole reply is lowercased before splitting, so the returned line is lowercase
            // throughout. The first line not starting with 250 is returned, even an empty one; the
            // method throws only when every line starts with 250.
            response = response.Replace("\r", "");
            string lowered = response.ToLower();
            foreach (string rawLine in lowered.Split('\n')) {
                string line = rawLine.Trim();
                if (!line.StartsWith("250")) {
                    return line;
                }
            }
            throw new NorraTix.Net.FtpException(string.Format("Unable to parse server response to {0} command.", "MLST"), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
        }

        public static string ParseQuotedPath(string response)
        {
            response = GetResponseText(response);
            // Returns null when there are fewer than two quote marks. Doubled quotes inside are
            // unescaped: the text "/a ""b""" created yields /a "b".
            if (response.Length < 2) {
                return null;
            }
            int first = response.IndexOf('\"');
            int last = response.LastIndexOf('\"');
            if (last <= first) {
                return null;
            }
            return response.Substring(first + 1, last - first - 1).Replace("\"\"", "\"");
        }

        public static IPEndPoint ParseDataEndPoint(EndPoint controlEndPoint, string command, string response)
        {
            IPEndPoint result = null;
            string text = GetResponseText(response);
            string digits;
            char c;
            string[] parts;
            uint address;
            int port;
            int end;
            int start;
            int length;
            string portText;
            int portNumber;
            IPEndPoint controlIpEndPoint;
            // For PASV the text is reduced to digits, with commas and dots both turned into dots
            // and single spaces kept between runs. All other characters, parentheses included, are
            // dropped.
            if (command == "PASV") {
                digits = "";
                for (int index = 0; index < text.Length; index++) {
                    c = text[index];
                    // A space is appended only after a non-space, so leading and repeated spaces
                    // vanish.
                    if (c != ' ' || (digits.Length > 0 && digits[digits.Length - 1] != ' ')) {
                        if (c >= '0' && c <= '9') {
                            digits = digits + c;
                        }
                        else if (c == '.' || c == ',') {
                            digits = digits + '.';
                        }
                        else if (c == ' ') {
                            digits = digits + ' ';
                        }
                    }
                }
                string[] candidates = digits.Trim(new char[] { ' ', '.' }).Split(' ');
                for (int index = 0; index < candidates.Length; index++) {
                    string candidate = candidates[index];
                    digits = candidate.Trim(new char[] { ' ', '.' });
                    // 11 to 23 characters is the range for six dot-separated byte values. The
                    // first candidate with six parts decides the result: a value over 255 leaves
                    // it null, and null is returned without trying later candidates.
                    if (digits.Length >= 11 && digits.Length <= 23) {
                        parts = digits.Split('.');
                        if (parts.Length == 6) {
                            try {
                                // parts[0] goes in the lowest byte, which IPAddress's integer form
                                // treats as the first octet; the port is p1 * 256 + p2.
                                address = (uint)byte.Parse(parts[0]) | ((uint)byte.Parse(parts[1]) << 8) | ((uint)byte.Parse(parts[2]) << 16) | ((uint)byte.Parse(parts[3]) << 24);
                                port = (byte.Parse(parts[4]) << 8) + byte.Parse(parts[5]);
                                result = new IPEndPoint(address, port);
                            } catch {
                            }
                            return result;
                        }
                    }
                }
            } else {
                // For other commands the port sits between the last "||" and "|)": "(|||50000|)"
                // gives start 2, end 9, length 5 and port 50000. The host comes from the control
                // endpoint.
                end = text.LastIndexOf("|)");
                if (end >= 0) {
                    start = text.LastIndexOf("||", end);
                    if (start >= 0) {
                        length = end - start - 2;
                        if (length > 0) {
                            portText = text.Substring(start + 2, length);

                            // Any failure here, including a non-TCP control endpoint or a port
                            // over 65535, is swallowed and null is returned.
                            try {
                                portNumber = ushort.Parse(portText);
                                controlIpEndPoint = controlEndPoint as IPEndPoint;
                                if (controlIpEndPoint == null) {
                                    throw new NorraTix.Net.FtpException("Unable to transfer data because the FTP control channel is running over a non-TCP socket.", NorraTix.Net.FtpExceptionStatus.OperationFailed);
                                }
                                result = new IPEndPoint(controlIpEndPoint.Address, portNumber);
                            } catch {
                            }
                            return result;
                        }
                    }
                }
            }
            // Reached only when no six-part candidate or no "||...|)" pair is found.
            throw new NorraTix.Net.FtpException(string.Format("Unable to parse server response to {0} command.", command), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
        }

        public static string ParseStouName(string response)
        {
            // A "FILE:" prefix gives the name directly. Otherwise the text after the last " for "
            // is used, or failing that the text after the last space, with dots and spaces
            // trimmed; e.g. "150 Opening connection for abc.txt." gives abc.txt. With no usable
            // space the method throws.
            if (response.StartsWith("FILE:")) {
                return response.Substring(5).Trim();
            }
            int start = response.LastIndexOf(" for ");
            if (start > 0) {
                start += 5;
            }
            else {
                start = response.LastIndexOf(" ");
                if (start > 0) {
                    start++;
                }
            }
            if (start <= 0) {
                throw new NorraTix.Net.FtpException(string.Format("Unable to parse server response to {0} command.", "STOU"), NorraTix.Net.FtpExceptionStatus.InvalidResponse);
            }
            string name = response.Substring(start);
            return name.Trim(new char[] { '.', ' ' });
        }

        public static string StripResponseCode(NorraTix.Net.FtpResponse response)
        {
            if (response.RawResponse == null) {
                return null;
            }
            // Multiline makes ^ and $ apply to each line. The alternatives match leading spaces,
            // the reply code followed by '-' or a space at a line start, and trailing spaces, tabs
            // and carriage returns; every match is replaced with nothing.
            Regex regex = new Regex(string.Format(CultureInfo.InvariantCulture, "(?:^\\x20*|(?:^{0}(?:-{1}| )|[ \t\r]*$))", response.Code, ""), RegexOptions.Multiline);
            return regex.Replace(response.RawResponse, "");
        }
    }
