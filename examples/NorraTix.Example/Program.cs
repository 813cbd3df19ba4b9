using System;
using NorraTix.Licensing.Ftp;
using NorraTix.Net;

namespace NorraTix.Example
{
    // Lists a directory of an FTP server and downloads one file from it:
    //   NorraTix.Example.exe <host> <port> <user> <password> <remote directory> [<remote file> <local file>]
    // The Ftp component checks its licence when it is created; without a licence key it refuses,
    // and the example reports that, as any program using the component would.
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length != 5 && args.Length != 7)
            {
                Console.Error.WriteLine("usage: NorraTix.Example <host> <port> <user> <password> <remote directory> [<remote file> <local file>]");
                return 2;
            }
            Ftp ftp;
            try
            {
                ftp = new Ftp();
            }
            catch (UltimateLicenseException e)
            {
                Console.Error.WriteLine("The FTP component refused to start: {0} ({1})", e.Message, e.Status);
                return 1;
            }
            using (ftp)
            {
                ftp.Connect(args[0], int.Parse(args[1]));
                ftp.Authenticate(args[2], args[3]);
                foreach (FtpFileInfo file in ftp.ListDirectory(args[4]))
                    Console.WriteLine("{0,-10} {1,12} {2:yyyy-MM-dd HH:mm} {3}", file.IsDirectory ? "<dir>" : "", file.Length, file.LastWriteTime, file.Name);
                if (args.Length == 7)
                    Console.WriteLine("{0} bytes downloaded to {1}", ftp.DownloadFile(args[5], args[6], 0, 0), args[6]);
                ftp.Disconnect();
            }
            return 0;
        }
    }
}
