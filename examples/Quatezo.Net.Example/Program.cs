/*
 * Connects to the SFTP server from the first four arguments, makes the remote folder when it is
 * missing, and then synchronizes the local folder into it recursively, with
 * FileSystem.FileSizeComparer as the comparer. It then prints the server's raw listing of that
 * folder, while the SyncAppliedChange handler prints each change as it is applied. A wrong
 * argument count gives exit code 2, and any exception from connecting onward gives exit code 1.
 */
using System;
using Quatezo.IO;
using Quatezo.Net;

namespace Quatezo.Net.Example
{
    // Backs a local folder up to a folder on an SFTP server (the local folder is the master),
    // then lists the server's copy:
    //   Quatezo.Net.Example.exe host port user password local-folder remote-folder
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length != 6)
            {
                Console.Error.WriteLine("usage: Quatezo.Net.Example host port user password local-folder remote-folder");
                return 2;
            }
            var sftp = new Sftp();
            sftp.HostKeyVerifying += (s, e) =>
            {
                Console.WriteLine("Host key {0}", e.ServerIdentification);
                e.Accept = true;
            };
            sftp.SyncAppliedChange += (s, e) => Console.WriteLine("{0} {1}", e.ChangeType, (e.NewFile ?? e.CurrentFile).Name);
            try
            {
                // int.Parse is inside the try, so a port that is not a number is also reported
                // through the catch with exit code 1.
                sftp.Connect(args[0], int.Parse(args[1]));
                sftp.Authenticate(args[2], args[3]);
                sftp.CheckDirectoryPathOnCreation = true;
                if (!sftp.DirectoryExists(args[5]))
                {
                    sftp.CreateDirectory(args[5]);
                }
                sftp.Synchronize(args[5], args[4], false, new SyncOptions { Recursive = true, Comparer = FileSystem.FileSizeComparer });
                foreach (string line in sftp.ListRawName(args[5]))
                {
                    Console.WriteLine(line);
                }
                sftp.Disconnect();
                return 0;
            }
            catch (Exception x)
            {
                Console.Error.WriteLine(x.Message);
                return 1;
            }
        }
    }
}
