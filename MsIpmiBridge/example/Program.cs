/*
 * Loads IpmiCmdIssuer.dll from beside the executable through MsIpmiInitialize. It then parses the
 * hex request bytes into a 256-byte unmanaged buffer and hands it to MsIpmiExecute, which
 * overwrites both the buffer and size with the response before they are printed.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

//-------------------------------------------------------------------------
// Does the native caller's part: Example <NetFn> <command> [request bytes], all in hex.
internal static class Program
{
    private static unsafe int Main(string[] args)
    {
        IntPtr path = Marshal.StringToHGlobalAnsi(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IpmiCmdIssuer.dll"));
        if (Module.MsIpmiInitialize((sbyte*)path) != 0)
        {
            Console.Error.WriteLine("IpmiCmdIssuer.dll holds no Issuer.Execute");
            return 1;
        }
        byte* data = (byte*)Marshal.AllocHGlobal(256);
        int size = args.Length - 2;
        for (int i = 0; i < size; i++)
            data[i] = Convert.ToByte(args[i + 2], 16);
        // LUN 0 and address 0x20 are passed as fixed values, and size goes by pointer so it comes
        // back as the response length.
        int code = Module.MsIpmiExecute(Convert.ToByte(args[0], 16), 0, 0x20, Convert.ToByte(args[1], 16), &size, data);
        Console.Write("completion code {0:X2}, response:", code);
        for (int i = 0; i < size; i++)
            Console.Write(" {0:X2}", data[i]);
        Console.WriteLine();
        return 0;
    }
}
