using System.Runtime.InteropServices;

//-------------------------------------------------------------------------
// Plain unmanaged blocks that Module reads by offset, each sized by what it reads.

// A 32-bit method handle at 0, a 32-bit target handle at 4 and a status byte at 8.
[StructLayout(LayoutKind.Sequential, Size = 12)]
internal struct IpmiCmdFormatter { }
// The 32-bit handle slot of a method root.
[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct MethodRoot { }
// The 32-bit handle slot of an object root.
[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct ObjectRoot { }
internal struct _s__ThrowInfo { }

namespace std
{
    // Chars inline, or a pointer to them, at 4; the size at 20; the capacity at 24.
    [StructLayout(LayoutKind.Sequential, Size = 28)]
    internal struct g { }
    internal struct v { }
    internal struct o { }
    internal struct f { }
    internal struct _String_base { }
    // A pointer.
    internal unsafe struct _Timevec { private void* _Timeptr; }
    // A pointer to its facet.
    internal unsafe struct locale
    {
        private facet* _Ptr;
        // A 32-bit reference count.
        [StructLayout(LayoutKind.Sequential, Size = 4)]
        internal struct facet { }
    }
    [StructLayout(LayoutKind.Sequential, Size = 4)]
    internal struct _Lockit { }
}
