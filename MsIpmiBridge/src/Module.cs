/*
 * Bridges a native caller to a managed IPMI command issuer loaded by reflection, and also holds
 * unmanaged helpers for a native string, locale and time-vector layout. MsIpmiInitialize allocates
 * a 12-byte formatter with libc malloc and fills it through NewFormatter. Two GCHandles, stored as
 * 32-bit integers at offsets 0 and 4, root the Execute MethodInfo and an Issuer instance, and a
 * byte at offset 8 records whether both were found. The formatter is kept in the static caller,
 * and MsIpmiExecute later reads it through GetMethod, GetTarget and IsFlagSet to invoke Execute
 * with copied request bytes. The string helpers share one layout: inline characters or a heap
 * pointer at offset 4, the length at offset 20 and the capacity at offset 24.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

//-------------------------------------------------------------------------
internal unsafe partial class Module
{
    //---------------------------------------------------------------------
    [DllImport("libc", EntryPoint = "malloc")]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe void* @new(uint p0);
    [DllImport("libc", EntryPoint = "free")]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe void delete(void* p0);
    [DllImport("libc", EntryPoint = "memmove")]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe void* memmove(void* p0, void* p1, uint p2);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe void ReleaseLockit(std._Lockit* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    [SpecialName()]
    public static extern unsafe std._Lockit* AcquireLockit(std._Lockit* p0, int p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe void ThrowLengthError(std._String_base* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe void __CxxUnregisterExceptionObject(void* p0, 
                                                                    int p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe void _CxxThrowException(void* p0, 
                                                        _s__ThrowInfo* p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe int __CxxRegisterExceptionObject(void* p0, 
                                                                 void* p1);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern int __CxxQueryExceptionSize();
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe int __CxxDetectRethrow(void* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe int __CxxExceptionFilter(void* p0, void* p1, 
                                                         int p2, void* p3);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe void ThrowRangeError(std._String_base* p0);
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    [SuppressUnmanagedCodeSecurity()]
    public static extern unsafe int RuntimeCall(void* p0, uint p1, void* p2);
    //---------------------------------------------------------------------
    // The formatter that MsIpmiInitialize builds once for the whole process.
    public static unsafe IpmiCmdFormatter* caller;
    //---------------------------------------------------------------------
    public static unsafe MethodInfo GetMethod(IpmiCmdFormatter* t)
    {
        // The handle value is widened back into an IntPtr and cast to the GCHandle that
        // NewMethodRoot allocated, so Target is the MethodInfo that SetMethodRoot stored, or null
        // if NewFormatter found no Execute.
        IntPtr handlePointer;
        handlePointer = new IntPtr();
        // The first 4 bytes of the formatter hold a GCHandle stored as a 32-bit integer.
        handlePointer = new IntPtr(*(int*)t);
        GCHandle handle;
        handle = (GCHandle)handlePointer;
        return (MethodInfo)handle.Target;
    }
    //---------------------------------------------------------------------
    public static unsafe Object GetTarget(IpmiCmdFormatter* t)
    {
        // Works like GetMethod but reads the handle at offset 4, which NewFormatter points at the
        // Issuer instance created by Activator.CreateInstance.
        IntPtr handlePointer;
        handlePointer = new IntPtr();
        handlePointer = new IntPtr(*(int*)((byte*)t + 4));
        GCHandle handle;
        handle = (GCHandle)handlePointer;
        return handle.Target;
    }
    //---------------------------------------------------------------------
    [return: MarshalAs(UnmanagedType.U1)]
    public static unsafe bool IsFlagSet(IpmiCmdFormatter* t)
    {
        // The byte at offset 8 is 1 only after NewFormatter found Execute and created its
        // instance, and MsIpmiExecute refuses to run while it is 0.
        return *(byte*)((byte*)t + 8) != 0;
    }
    //---------------------------------------------------------------------
    public static unsafe int MsIpmiInitialize(sbyte* path)
    {
        // A second call keeps the existing formatter and returns 0 without loading any assembly,
        // whatever path is passed.
        if (caller != null)
            return 0;
        IpmiCmdFormatter* memory;
        IpmiCmdFormatter* formatter;
        // 12 bytes cover the two 4-byte handle slots at offsets 0 and 4 and the status byte at
        // offset 8.
        memory = (IpmiCmdFormatter*)@new(12);
        bool constructed;
        constructed = false;
        try 
        {
            memory = memory == (IpmiCmdFormatter*)null ? (IpmiCmdFormatter*)null : 
                                                         NewFormatter(memory, 
                                                                      (sbyte*)path);
            constructed = true;
            formatter = memory;
        }
        finally
        {
            // If NewFormatter throws, constructed stays false and the raw block is freed with delete
            // before the exception leaves, so a failed construction never reaches caller.
            if (!constructed)
                delete((void*)memory);
        }
        memory = formatter;
        caller = (IpmiCmdFormatter*)memory;
        // The return value is the inverse of the status byte: 0 when Execute was found (byte 1),
        // and 1 when the assembly loaded but had no Issuer.Execute (byte 0).
        return *(byte*)((byte*)memory + 8) == 0 ? 1 : 0;
    }
    //---------------------------------------------------------------------
    public static unsafe int MsIpmiExecute(byte netFn, byte lun, byte addr, 
                                           byte command, int* size, byte* data)
    {
        // Without a formatter whose status byte is set, nothing is called.
        if (caller == null || !IsFlagSet(caller))
            return -1;
        byte[] buffer;
        // 256 bytes hold any IPMI response.
        buffer = new byte[256];
        // Only *size bytes of the request are copied in, and the rest of the 256-byte buffer stays
        // zero.
        Marshal.Copy((IntPtr)data, buffer, 0, *size);
        object[] arguments;
        // The array order is the parameter order Execute is invoked with: netFn, lun, addr,
        // command, size, buffer.
        arguments = new object[] { netFn, lun, addr, command, *size, buffer };
        int code;
        // The result is unboxed straight to int, so Execute has to return int, and an exception
        // thrown by Execute comes out of Invoke wrapped in a TargetInvocationException.
        code = (int)GetMethod(caller).Invoke(GetTarget(caller), arguments);
        *size = (int)arguments[4];
        // Invoke writes ref or out parameters back into the arguments array, so elements 4 and 5
        // carry Execute's new length and bytes. That length decides how much is copied back: a
        // 3-byte request answered with 7 bytes leaves *size at 7 and fills data[0] through
        // data[6].
        Marshal.Copy((byte[])arguments[5], 0, (IntPtr)data, *size);
        return code;
    }
    //---------------------------------------------------------------------
    [SpecialName()]
    public static unsafe IpmiCmdFormatter* NewFormatter(IpmiCmdFormatter* t, sbyte* path)
    {
        // The assembly is loaded first, so a path that fails to load leaves no roots behind.
        Assembly assembly;
        // LoadFrom throws if the file cannot be loaded, and the exception passes out to
        // MsIpmiInitialize, whose finally block frees the 12-byte block.
        assembly = Assembly.LoadFrom(new string(path));
        // Both roots are created with null targets and the status byte is cleared before the
        // lookup, so the formatter has a complete layout even when Execute is missing.
        NewMethodRoot((MethodRoot*)t);
        NewObjectRoot((ObjectRoot*)((byte*)t + 4));
        *(byte*)((byte*)t + 8) = 0;
        Type type;
        type = assembly.GetType("IpmiCmdIssuer.Issuer");
        MethodInfo method;
        // GetMethod with a name alone finds a public method called Execute, static or instance,
        // and Activator.CreateInstance needs a public parameterless constructor on Issuer.
        method = type == null ? null : type.GetMethod("Execute");
        // An assembly without Issuer.Execute leaves the status byte zero.
        if (method != null)
        {
            // The handles already exist from NewMethodRoot and NewObjectRoot, so setting their
            // targets keeps the integers stored at offsets 0 and 4 valid.
            SetMethodRoot((MethodRoot*)t, method);
            SetObjectRoot((ObjectRoot*)((byte*)t + 4), Activator.CreateInstance(type));
            *(byte*)((byte*)t + 8) = 1;
        }
        return t;
    }
    //---------------------------------------------------------------------
    [SpecialName()]
    public static unsafe MethodRoot* NewMethodRoot(MethodRoot* t)
    {
        GCHandle handle;
        GCHandle allocated;
        handle = default(GCHandle);
        // GCHandle.Alloc(null) gives a Normal handle with no target. Its value is kept as a 32-bit
        // integer in the first 4 bytes of t, and every reader rebuilds the IntPtr from that
        // integer.
        allocated = GCHandle.Alloc(null);
        handle = allocated;
        IntPtr handlePointer;
        handlePointer = (IntPtr)handle;
        *(int*)t = (int)handlePointer.ToInt32();
        return t;
    }
    //---------------------------------------------------------------------
    public static unsafe void DeleteMethodRoot(MethodRoot* t)
    {
        IntPtr handlePointer;
        handlePointer = new IntPtr();
        handlePointer = new IntPtr(*(int*)t);
        GCHandle handle;
        handle = (GCHandle)handlePointer;
        // After Free the slot is set to 0, so it no longer holds a handle value.
        handle.Free();
        *(int*)t = 0;
    }
    //---------------------------------------------------------------------
    public static unsafe MethodRoot* SetMethodRoot(MethodRoot* root, MethodInfo t)
    {
        IntPtr handlePointer;
        handlePointer = new IntPtr();
        handlePointer = new IntPtr(*(int*)root);
        GCHandle handle;
        handle = (GCHandle)handlePointer;
        // Only the target changes, and the handle and the integer in root stay the same.
        handle.Target = t;
        return root;
    }
    //---------------------------------------------------------------------
    public static unsafe MethodInfo GetMethodRoot(MethodRoot* t)
    {
        IntPtr handlePointer;
        handlePointer = new IntPtr();
        handlePointer = new IntPtr(*(int*)t);
        GCHandle handle;
        handle = (GCHandle)handlePointer;
        // Returns null until SetMethodRoot has stored a method.
        return (MethodInfo)handle.Target;
    }
    //---------------------------------------------------------------------
    [SpecialName()]
    public static unsafe ObjectRoot* NewObjectRoot(ObjectRoot* t)
    {
        GCHandle handle;
        GCHandle allocated;
        handle = default(GCHandle);
        // Uses the same scheme as NewMethodRoot, for the slot that roots an object rather than a
        // MethodInfo.
        allocated = GCHandle.Alloc(null);
        handle = allocated;
        IntPtr handlePointer;
        handlePointer = (IntPtr)handle;
        *(int*)t = (int)handlePointer.ToInt32();
        return t;
    }
    //---------------------------------------------------------------------
    public static unsafe void DeleteObjectRoot(ObjectRoot* t)
    {
        IntPtr handlePointer;
        handlePointer = new IntPtr();
        handlePointer = new IntPtr(*(int*)t);
        GCHandle handle;
        handle = (GCHandle)handlePointer;
        // Mirrors DeleteMethodRoot: the handle is freed and the slot is cleared to 0.
        handle.Free();
        *(int*)t = 0;
    }
    //---------------------------------------------------------------------
    public static unsafe ObjectRoot* SetObjectRoot(ObjectRoot* root, Object t)
    {
        IntPtr handlePointer;
        handlePointer = new IntPtr();
        handlePointer = new IntPtr(*(int*)root);
        GCHandle handle;
        handle = (GCHandle)handlePointer;
        // A Normal handle keeps its target reachable for the garbage collector while the handle
        // lives, even though only native memory refers to it.
        handle.Target = t;
        return root;
    }
    //---------------------------------------------------------------------
    public static unsafe Object GetObjectRoot(ObjectRoot* t)
    {
        IntPtr handlePointer;
        handlePointer = new IntPtr();
        handlePointer = new IntPtr(*(int*)t);
        GCHandle handle;
        handle = (GCHandle)handlePointer;
        // Returns null until SetObjectRoot has stored an object.
        return handle.Target;
    }
    //---------------------------------------------------------------------
    public static unsafe void AssignChar(sbyte* _Left, sbyte* _Right)
    {
        *(sbyte*)_Left = *(sbyte*)_Right;
    }
    //---------------------------------------------------------------------
    public static unsafe sbyte* MoveChars(sbyte* _First1, sbyte* _First2, 
                                          uint _Count)
    {
        void* source;
        void* second;
        void* result;
        source = default(void*);
        second = _First2;
        source = (void*)second;
        // memmove copies overlapping ranges correctly and returns its destination, so the result
        // equals _First1.
        result = (void*)memmove((void*)_First1, (void*)source, _Count);
        return (sbyte*)result;
    }
    //---------------------------------------------------------------------
    [SpecialName()]
    public static unsafe std.f* CopyAllocator(std.f* t, std.f* __unnamed000)
    {
        // Nothing is read from the source, and t is returned as it is.
        return (std.f*)t;
    }
    //---------------------------------------------------------------------
    [SpecialName()]
    public static unsafe std._Timevec* MoveTimevec(std._Timevec* t, 
                                                   std._Timevec* _Right)
    {
        *(void**)t = *(void**)_Right;
        *(void**)_Right = null;
        // The pointer now belongs to t, and _Right was set to null above so that it no longer
        // refers to it.
        return (std._Timevec*)t;
    }
    //---------------------------------------------------------------------
    public static unsafe std._Timevec* AssignTimevec(std._Timevec* t, 
                                                     std._Timevec* _Right)
    {
        *(void**)t = *(void**)_Right;
        *(void**)_Right = null;
        // Performs the same pointer transfer as MoveTimevec, used for assignment rather than
        // construction.
        return (std._Timevec*)t;
    }
    //---------------------------------------------------------------------
    [SpecialName()]
    public static unsafe std.locale* CopyLocale(std.locale* t, 
                                                std.locale* _Right)
    {
        void* facet;
        void* value;
        value = *(void**)_Right;
        facet = value;
        *(void**)t = facet;
        // The copy shares the facet pointer with _Right, so the facet's count is raised by one for
        // the new holder.
        AddFacetReference((std.locale.facet*)facet);
        return (std.locale*)t;
    }
    //---------------------------------------------------------------------
    public static unsafe void AddFacetReference(std.locale.facet* t)
    {
        // The facet's reference count is its first 4 bytes.
        *(int*)t += 1;
    }
    //---------------------------------------------------------------------
    [SpecialName()]
    public static unsafe std.g* CopyString(std.g* t, std.g* _Right)
    {
        *(int*)((byte*)t + 24) = 15;
        *(int*)((byte*)t + 20) = 0;
        *(sbyte*)((byte*)t + 4) = 0;
        // t is first set up as an empty inline string (capacity 15, length 0, a zero at offset 4).
        // Passing uint.MaxValue as the count then copies all of _Right, because AssignString clips
        // the count to _Right's length.
        AssignString(t, _Right, 0, uint.MaxValue);
        return (std.g*)t;
    }
    //---------------------------------------------------------------------
    public static unsafe std.g* AssignString(std.g* t, std.g* _Right, uint _Roff, 
                                             uint _Count)
    {
        // The count is clipped to what _Right holds from _Roff on.
        uint rest;
        rest = StringSize(_Right) - _Roff;
        if (_Count > rest)
            _Count = rest;
        sbyte* data;
        // Up to 15 chars stay inline; more go to a block whose capacity is stored at offset 24.
        if (_Count >= 16)
        {
            // Example: _Right of length 20 with _Roff 3 and _Count uint.MaxValue gives rest 17, so
            // _Count becomes 17. That is at least 16, so 18 bytes are allocated (17 chars plus the
            // terminator) and the capacity is set to 17.
            data = Allocate((std.o*)t, _Count + 1);
            *(sbyte**)((byte*)t + 4) = data;
            *(int*)((byte*)t + 24) = (int)_Count;
        }
        else
        {
            // The inline path leaves the capacity as it was, so StringPtr reads inline only while
            // the capacity is still below 16, as CopyString sets it.
            data = (sbyte*)((byte*)t + 4);
        }
        // Characters are read from _Right's current buffer starting at _Roff. The terminator then
        // goes at index _Count, which fits both the 16-byte inline area and the _Count + 1 block.
        MoveChars(data, StringPtr(_Right) + _Roff, _Count);
        *(int*)((byte*)t + 20) = (int)_Count;
        *(data + _Count) = 0;
        return t;
    }
    //---------------------------------------------------------------------
    public static unsafe uint StringSize(std.g* t)
    {
        // The length does not include the terminating zero.
        return (uint)*(int*)((byte*)t + 20);
    }
    //---------------------------------------------------------------------
    public static unsafe sbyte* StringCStr(std.g* t)
    {
        uint capacity;
        // A capacity of 16 or more means the bytes at offset 4 hold a heap pointer, and below that
        // the characters themselves start at offset 4.
        capacity = (uint)*(int*)((byte*)t + 24);
        void* data;
        if (capacity >= 16)
        {
            data = *(sbyte**)((byte*)t + 4);
        }
        else
        {
            data = (sbyte*)((byte*)t + 4);
        }
        return (sbyte*)data;
    }
    //---------------------------------------------------------------------
    [SpecialName()]
    public static unsafe std.v* ConstructStringValue(std.v* t, std.o* _Al)
    {
        // Nothing is initialised: t is returned unchanged and _Al is not read.
        return (std.v*)t;
    }
    //---------------------------------------------------------------------
    [SpecialName()]
    public static unsafe std.o* CopyCharAllocator(std.o* t, std.o* __unnamed000)
    {
        // Nothing is read from the source, and t is returned as it is.
        return (std.o*)t;
    }
    //---------------------------------------------------------------------
    public static unsafe sbyte* StringPtr(std.g* t)
    {
        // Uses the same capacity test as StringCStr, and AssignString reads its source through
        // this.
        uint capacity;
        capacity = (uint)*(int*)((byte*)t + 24);
        void* data;
        if (capacity >= 16)
        {
            data = *(sbyte**)((byte*)t + 4);
        }
        else
        {
            data = (sbyte*)((byte*)t + 4);
        }
        return (sbyte*)data;
    }
    //---------------------------------------------------------------------
    public static unsafe void Deallocate(std.o* t, sbyte* _Ptr, uint __unnamed001)
    {
        // The size argument is ignored because free needs only the pointer.
        delete((void*)_Ptr);
    }
    //---------------------------------------------------------------------
    public static unsafe uint StringMaxSize(std.g* t)
    {
        // 4294967294 is uint.MaxValue minus one.
        return 4294967294;
    }
    //---------------------------------------------------------------------
    public static unsafe sbyte* Allocate(std.o* t, uint _Count)
    {
        // AssignString calls this for strings of 16 or more chars, and the block is returned
        // through Deallocate.
        return (sbyte*)@new(_Count);
    }
    //---------------------------------------------------------------------
    public static unsafe uint AllocatorMaxSize(std.o* t)
    {
        // Returns the largest uint value.
        return uint.MaxValue;
    }
    //---------------------------------------------------------------------
    public static unsafe sbyte* AllocateBytes(uint _Count, sbyte* __unnamed001)
    {
        // Allocates through malloc like Allocate but takes no allocator, and the second parameter
        // is not read.
        return (sbyte*)@new(_Count);
    }
}
//-----------------------------------------------------------------------------
