/*
 * Drives Module through a Bridge made in a fresh AppDomain for each case. It checks Execute
 * against a direct Issuer call, and checks the codes returned for a missing file and for an
 * assembly lacking Issuer.Execute. It also runs CopyString and CopyLocale on stack structs.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Xunit;

public unsafe class BridgeTests
{
    // caller is set once per AppDomain, so each case drives the bridge in a domain of its own.
    public class Bridge : MarshalByRefObject
    {
        public static readonly string IssuerPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IpmiCmdIssuer.dll");

        public static Bridge Fresh()
        {
            AppDomain domain = AppDomain.CreateDomain("bridge", null, AppDomain.CurrentDomain.SetupInformation);
            return (Bridge)domain.CreateInstanceAndUnwrap(typeof(Bridge).Assembly.FullName, typeof(Bridge).FullName);
        }

        public int Initialize(string path)
        {
            IntPtr ansi = Marshal.StringToHGlobalAnsi(path);
            try { return Module.MsIpmiInitialize((sbyte*)ansi); }
            finally { Marshal.FreeHGlobal(ansi); }
        }

        /// <summary>
        /// The request goes into a 256-byte stack buffer because MsIpmiExecute copies its response
        /// back into that same pointer, and data is then rebuilt at the returned size.
        /// </summary>
        public int Execute(byte netFn, byte command, ref byte[] data)
        {
            byte* buffer = stackalloc byte[256];
            Marshal.Copy(data, 0, (IntPtr)buffer, data.Length);
            int size = data.Length;
            int code = Module.MsIpmiExecute(netFn, 0, 0x20, command, &size, buffer);
            data = new byte[size];
            Marshal.Copy((IntPtr)buffer, data, 0, size);
            return code;
        }
    }

    [Fact]
    public void IssuesRequestThroughIssuerAssembly()
    {
        Bridge bridge = Bridge.Fresh();
        Assert.Equal(0, bridge.Initialize(Bridge.IssuerPath));
        byte[] data = { 0x01 };
        int size = 1;
        byte[] expected = new byte[256];
        expected[0] = 0x01;
        // Calling Issuer directly with the same request gives the expected bytes and size to
        // compare with the bridge's answer.
        Assert.Equal(0, new IpmiCmdIssuer.Issuer().Execute(0x04, 0, 0x20, 0x2D, ref size, ref expected));
        Assert.Equal(0, bridge.Execute(0x04, 0x2D, ref data));
        Assert.Equal(new ArraySegment<byte>(expected, 0, size), data);
    }

    [Fact]
    public void MissingPathThrowsAndLeavesBridgeUnset()
    {
        Bridge bridge = Bridge.Fresh();
        // LoadFrom throws before caller is set, so Execute returns -1 and a later Initialize with
        // a real path can still succeed.
        Assert.Throws<FileNotFoundException>(() => bridge.Initialize(Bridge.IssuerPath + ".missing"));
        byte[] data = new byte[0];
        Assert.Equal(-1, bridge.Execute(0x06, 0x01, ref data));
        Assert.Equal(0, bridge.Initialize(Bridge.IssuerPath));
        Assert.Equal(0, bridge.Execute(0x06, 0x01, ref data));
    }

    [Fact]
    public void AssemblyWithoutIssuerKeepsStatusZeroAndIssuesNothing()
    {
        Bridge bridge = Bridge.Fresh();
        // The xUnit assembly has no IpmiCmdIssuer.Issuer, so the status stays zero and the result
        // is 1. Caller is still kept, so the next call returns 0 without loading anything, and
        // Execute returns -1.
        Assert.Equal(1, bridge.Initialize(typeof(FactAttribute).Assembly.Location));
        Assert.Equal(0, bridge.Initialize(Bridge.IssuerPath));
        byte[] data = new byte[0];
        Assert.Equal(-1, bridge.Execute(0x06, 0x01, ref data));
    }

    [Theory]
    [InlineData("fifteen chars..")]
    [InlineData("sixteen chars...")]
    public void CopyStringHoldsItsOwnChars(string text)
    {
        IntPtr chars = Marshal.StringToHGlobalAnsi(text);
        std.g right = default(std.g), copy = default(std.g);
        std.g* r = &right;
        *(sbyte**)((byte*)r + 4) = (sbyte*)chars;
        *(int*)((byte*)r + 20) = text.Length;
        *(int*)((byte*)r + 24) = 31;
        // Capacity 31 makes the source read through its pointer. A 15-char copy stays inline and a
        // 16-char copy gets its own block, so freeing chars first checks that the copy owns its
        // text.
        Module.CopyString(&copy, r);
        Marshal.FreeHGlobal(chars);
        Assert.Equal((uint)text.Length, Module.StringSize(&copy));
        Assert.Equal(text, new string(Module.StringCStr(&copy)));
    }

    [Fact]
    public void CopyLocaleSharesFacetAndCountsIt()
    {
        int facet = 1;
        std.locale right = default(std.locale), copy = default(std.locale);
        *(int**)&right = &facet;
        Module.CopyLocale(&copy, &right);
        Assert.Equal((IntPtr)(&facet), *(IntPtr*)&copy);
        // The copy points at the same facet, and its count goes from 1 to 2.
        Assert.Equal(2, facet);
    }
}
