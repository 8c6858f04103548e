using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

[SuppressUnmanagedCodeSecurity]
internal partial class Module1
{
    /// <summary>
    /// End cursor of the per-app-domain exit-callback table. _initatexit_app_domain sets it equal
    /// to the begin pointer, so a table with no entries has begin equal to end. The value is stored
    /// encoded by EncodePointer, so any reader has to pass it through DecodePointer before using it
    /// as an address.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitend_app_domain;

    /// <summary>
    /// Holds the raw value of a GCHandle for the lock object. GetLockHandle rebuilds a GCHandle
    /// from it only when it is non-null, and SetLockObject clears it to null before it hands the
    /// new object to fdu.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe void* lockObjectHandle;

    /// <summary>
    /// Count kept by AddLockReference and ReleaseLockReference. It goes back to zero each time a
    /// new lock object is created. When a release brings it down to zero, fdw is called.
    /// </summary>
    [FixedAddressValueType]
    internal static int lockRefCount;

    /// <summary>
    /// Size of the exit table counted in pointer slots, not bytes. The 256 bytes from
    /// Marshal.AllocHGlobal divided by 8-byte slots gives the 32 stored here.
    /// </summary>
    [FixedAddressValueType]
    internal static ulong __exit_list_size_app_domain;

    /// <summary>
    /// Start of the per-app-domain exit table. It is an encoded pointer to the 256-byte block
    /// allocated in _initatexit_app_domain, and that method also copies it into the end cursor.
    /// </summary>
    [FixedAddressValueType]
    internal static unsafe delegate*<void>* __onexitbegin_app_domain;

    /// <summary>
    /// One-shot latch for DomainUnload. Interlocked.Exchange writes 1, and only the caller that
    /// read back 0 runs the teardown, so repeated unload events do nothing. ResetUninitialized puts
    /// it back to 0.
    /// </summary>
    [FixedAddressValueType]
    internal static int isUninitialized;

    /// <summary>
    /// Stage marker of type e.Progress. ResetNativeProgress sets it back to NotStarted, and the
    /// per-process, vtables and per-app-domain markers below have matching Reset helpers.
    /// </summary>
    [FixedAddressValueType]
    internal static e.Progress nativeProgress;

    [FixedAddressValueType]
    internal static e.Progress perProcessProgress;

    /// <summary>
    /// DomainUnload acts only while this is nonzero. ResetInitialized sets it to 0, and after that
    /// unload events are ignored until something sets it again.
    /// </summary>
    [FixedAddressValueType]
    internal static int isInitialized;

    /// <summary>
    /// Flag cleared by ResetVtablesInitialized. It is kept apart from the vtablesProgress marker
    /// declared below.
    /// </summary>
    [FixedAddressValueType]
    internal static bool vtablesInitialized;

    [FixedAddressValueType]
    internal static e.Progress vtablesProgress;

    [FixedAddressValueType]
    internal static e.Progress perAppDomainProgress;

    /// <summary>
    /// Reverses EncodePointer on the same process. The exit-table pointers written by _initatexit_m
    /// and _initatexit_app_domain are kept in encoded form, so they need this call before they can
    /// be dereferenced.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "DecodePointer")]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    public static extern unsafe void* DecodePointer(void* _Ptr);

    /// <summary>
    /// Used by _initatexit_m and _initatexit_app_domain to encode the freshly allocated table
    /// address before storing it in a static field.
    /// </summary>
    [DllImport("KERNEL32.dll", EntryPoint = "EncodePointer")]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    public static extern unsafe void* EncodePointer(void* _Ptr);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    internal static extern uint wWinMainCRTStartup();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetUserNameW(char* p0, uint* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void __CxxUnregisterExceptionObject(void* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int __CxxQueryExceptionSize();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int __CxxDetectRethrow(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int __CxxRegisterExceptionObject(void* p0, void* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void LeaveCriticalSection(_RTL_CRITICAL_SECTION* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void EnterCriticalSection(_RTL_CRITICAL_SECTION* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern uint GetCurrentThreadId();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    internal static extern unsafe void* NewArray(ulong p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int wcscpy_s(char* p0, ulong p1, char* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void InitializeCriticalSection(_RTL_CRITICAL_SECTION* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe long _time64(long* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern double _difftime64(long p0, long p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void DeleteCriticalSection(_RTL_CRITICAL_SECTION* p0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    internal static extern unsafe void DeleteArray(void* p0, ulong p1);

    /// <summary>
    /// Sized release that every Destroy* helper in this file calls when both bit 0 and bit 2 of its
    /// flag argument are set. Each helper passes its own fixed object size, for example 576 in
    /// DestroyCache and 64 in DestroyProperty.
    /// </summary>
    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    internal static extern unsafe void delete(void* p0, ulong p1);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    internal static extern unsafe void DeleteArray(void* p0);

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    internal static extern unsafe void* @new(ulong p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int VariantCopy(tagVARIANT* p0, tagVARIANT* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int VariantClear(tagVARIANT* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void VariantInit(tagVARIANT* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void SysFreeString(char* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int wcsncpy_s(char* p0, ulong p1, char* p2, ulong p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe char* SysAllocString(char* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int isdigit(int p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern ushort towupper(ushort p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int iswlower(ushort p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int iswxdigit(ushort p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern void Sleep(uint p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int VariantChangeType(tagVARIANT* p0, tagVARIANT* p1, ushort p2, ushort p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe uint SafeArrayGetDim(tagSAFEARRAY* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe uint GetTimeZoneInformation(_TIME_ZONE_INFORMATION* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SetEvent(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int QueryPerformanceCounter(_LARGE_INTEGER* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int QueryPerformanceFrequency(_LARGE_INTEGER* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe uint WaitForSingleObject(void* p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void* CreateEventW(_SECURITY_ATTRIBUTES* p0, int p1, int p2, char* p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CloseHandle(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SetThreadPriority(void* p0, int p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetMessageW(tagMSG* p0, HWND__* p1, uint p2, uint p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int PeekMessageW(tagMSG* p0, HWND__* p1, uint p2, uint p3, uint p4);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int PostThreadMessageW(uint p0, uint p1, ulong p2, long p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int ResetEvent(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int VerQueryValueW(void* p0, char* p1, void** p2, uint* p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetFileVersionInfoW(char* p0, uint p1, uint p2, void* p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe uint GetFileVersionInfoSizeW(char* p0, uint* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe uint GetModuleFileNameW(HINSTANCE__* p0, char* p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int LoadTypeLibEx(char* p0, tagREGKIND p1, ITypeLib** p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int CoRevokeClassObject(uint p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CoRegisterClassObject(_GUID* p0, IUnknown* p1, uint p2, uint p3, uint* p4);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SHDeleteKeyW(HKEY__* p0, char* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int DeleteService(SC_HANDLE__* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int ControlService(SC_HANDLE__* p0, uint p1, _SERVICE_STATUS* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CloseServiceHandle(SC_HANDLE__* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int StartServiceW(SC_HANDLE__* p0, uint p1, char** p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe SC_HANDLE__* CreateServiceW(SC_HANDLE__* p0, char* p1, char* p2, uint p3, uint p4, uint p5, uint p6, char* p7, char* p8,
        uint* p9, char* p10, char* p11, char* p12);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe SC_HANDLE__* OpenServiceW(SC_HANDLE__* p0, char* p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int DeregisterEventSource(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int ReportEventW(void* p0, ushort p1, ushort p2, uint p3, void* p4, ushort p5, uint p6, char** p7, void* p8);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void* RegisterEventSourceW(char* p0, char* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern uint GetLastError();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe SC_HANDLE__* OpenSCManagerW(char* p0, char* p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern void CoUninitialize();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe long DispatchMessageW(tagMSG* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CoInitializeSecurity(void* p0, int p1, tagSOLE_AUTHENTICATION_SERVICE* p2, void* p3, uint p4, uint p5, void* p6, uint p7,
        void* p8);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CoInitializeEx(void* p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SetServiceStatus(SERVICE_STATUS_HANDLE__* p0, _SERVICE_STATUS* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int StartServiceCtrlDispatcherW(_SERVICE_TABLE_ENTRYW* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe char* GetCommandLineW();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern ushort GetUserDefaultLangID();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern ushort GetSystemDefaultLangID();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe HINSTANCE__* GetModuleHandleW(char* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe uint FormatMessageW(uint p0, void* p1, uint p2, uint p3, char* p4, uint p5, sbyte** p6);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern uint GetSystemDefaultLCID();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void* CoTaskMemAlloc(ulong p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int AdjustTokenPrivileges(void* p0, int p1, _TOKEN_PRIVILEGES* p2, uint p3, _TOKEN_PRIVILEGES* p4, uint* p5);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int LookupPrivilegeValueW(char* p0, char* p1, _LUID* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int DeleteAce(_ACL* p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int EqualSid(void* p0, void* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int AddAccessDeniedAce(_ACL* p0, uint p1, uint p2, void* p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int AddAce(_ACL* p0, uint p1, uint p2, void* p3, uint p4);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetAclInformation(_ACL* p0, void* p1, uint p2, _ACL_INFORMATION_CLASS p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetKernelObjectSecurity(void* p0, uint p1, void* p2, uint p3, uint* p4);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int IsValidSecurityDescriptor(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetSecurityDescriptorGroup(void* p0, void** p1, int* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetSecurityDescriptorOwner(void* p0, void** p1, int* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SetSecurityDescriptorSacl(void* p0, int p1, _ACL* p2, int p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetSecurityDescriptorSacl(void* p0, int* p1, _ACL** p2, int* p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int IsValidAcl(_ACL* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int AddAccessAllowedAce(_ACL* p0, uint p1, uint p2, void* p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetAce(_ACL* p0, uint p1, void** p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int InitializeAcl(_ACL* p0, uint p1, uint p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetSecurityDescriptorDacl(void* p0, int* p1, _ACL** p2, int* p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int LookupAccountNameW(char* p0, char* p1, void* p2, uint* p3, char* p4, uint* p5, _SID_NAME_USE* p6);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int GetTokenInformation(void* p0, _TOKEN_INFORMATION_CLASS p1, void* p2, uint p3, uint* p4);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void* GetCurrentThread();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int OpenThreadToken(void* p0, uint p1, int p2, void** p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void* GetCurrentProcess();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int OpenProcessToken(void* p0, uint p1, void** p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SetSecurityDescriptorGroup(void* p0, void* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CopySid(uint p0, void* p1, void* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void* malloc(ulong p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe uint GetLengthSid(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SetSecurityDescriptorOwner(void* p0, void* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SetSecurityDescriptorDacl(void* p0, int p1, _ACL* p2, int p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int InitializeSecurityDescriptor(void* p0, uint p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void free(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int StringFromGUID2(_GUID* p0, char* p1, int p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int strncpy_s(sbyte* p0, ulong p1, sbyte* p2, ulong p3);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int toupper(int p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int islower(int p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int isxdigit(int p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int MultiByteToWideChar(uint p0, uint p1, sbyte* p2, int p3, char* p4, int p5);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int WideCharToMultiByte(uint p0, uint p1, char* p2, int p3, sbyte* p4, int p5, sbyte* p6, int* p7);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int strcpy_s(sbyte* p0, ulong p1, sbyte* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern ushort towlower(ushort p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int iswupper(ushort p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int iswspace(ushort p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int wcsncmp(char* p0, char* p1, ulong p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe char* wcschr(char* p0, [MarshalAs(UnmanagedType.U2)] char p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int wcscat_s(char* p0, ulong p1, char* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int _wcsnicmp(char* p0, char* p1, ulong p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int _wcsicmp(char* p0, char* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe double _wtof(char* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SafeArrayPtrOfIndex(tagSAFEARRAY* p0, int* p1, void** p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe uint SafeArrayGetElemsize(tagSAFEARRAY* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SafeArrayGetVartype(tagSAFEARRAY* p0, ushort* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SafeArrayUnaccessData(tagSAFEARRAY* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SafeArrayAccessData(tagSAFEARRAY* p0, void** p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SafeArrayGetUBound(tagSAFEARRAY* p0, uint p1, int* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SafeArrayLock(tagSAFEARRAY* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe tagSAFEARRAY* SafeArrayCreate(ushort p0, uint p1, tagSAFEARRAYBOUND* p2);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SafeArrayUnlock(tagSAFEARRAY* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int VariantChangeTypeEx(tagVARIANT* p0, tagVARIANT* p1, uint p2, ushort p3, ushort p4);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SystemTimeToFileTime(_SYSTEMTIME* p0, _FILETIME* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int VariantTimeToSystemTime(double p0, _SYSTEMTIME* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int SystemTimeToVariantTime(_SYSTEMTIME* p0, double* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int FileTimeToSystemTime(_FILETIME* p0, _SYSTEMTIME* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CoCreateInstance(_GUID* p0, IUnknown* p1, uint p2, _GUID* p3, void** p4);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int ProgIDFromCLSID(_GUID* p0, char** p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CoInitialize(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CoCreateInstanceEx(_GUID* p0, IUnknown* p1, uint p2, _COSERVERINFO* p3, uint p4, tagMULTI_QI* p5);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int CLSIDFromProgID(char* p0, _GUID* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern int iswdigit(ushort p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int RegDeleteKeyW(HKEY__* p0, char* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int RegEnumKeyExW(HKEY__* p0, uint p1, char* p2, uint* p3, uint* p4, char* p5, uint* p6, _FILETIME* p7);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int RegQueryInfoKeyW(HKEY__* p0, char* p1, uint* p2, uint* p3, uint* p4, uint* p5, uint* p6, uint* p7, uint* p8, uint* p9,
        uint* p10, _FILETIME* p11);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int RegSetValueExW(HKEY__* p0, char* p1, uint p2, uint p3, byte* p4, uint p5);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int RegCreateKeyExW(HKEY__* p0, char* p1, uint p2, char* p3, uint p4, uint p5, _SECURITY_ATTRIBUTES* p6, HKEY__** p7, uint* p8);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int RegCloseKey(HKEY__* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int RegQueryValueExW(HKEY__* p0, char* p1, uint* p2, uint* p3, byte* p4, uint* p5);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int RegOpenKeyExW(HKEY__* p0, char* p1, uint p2, uint p3, HKEY__** p4);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void GetSystemTimeAsFileTime(_FILETIME* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe void CoTaskMemFree(void* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int LocalFileTimeToFileTime(_FILETIME* p0, _FILETIME* p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe double wcstod(char* p0, char** p1);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern unsafe int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern void terminate();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    internal static extern unsafe void* _getFiberPtrId();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern void _cexit();

    [DllImport("", CallingConvention = CallingConvention.Cdecl, EntryPoint = "", SetLastError = true)]
    [MethodImpl(MethodImplOptions.Unmanaged)]
    internal static extern void abort();

    [MethodImpl(MethodImplOptions.Unmanaged | MethodImplOptions.PreserveSig)]
    internal static extern void __security_init_cookie();

    /// <summary>
    /// Each AllocBlockN hands the size straight to OpcAlloc, and each FreeBlockN hands the pointer
    /// straight to OpcFree. Having separate methods gives distinct function addresses, such as
    /// FreeBlock6 and FreeBlock78, which are passed to ___CxxCallUnwindDelDtor below.
    /// </summary>
    internal static unsafe void* AllocBlock1(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// OpcFree ignores null, so this also accepts the null result of a failed allocation.
    /// </summary>
    internal static unsafe void FreeBlock1(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Passes both 64-bit times to _difftime64, which returns the first minus the second in seconds
    /// as a double. For example, (100, 40) gives 60.0 and (40, 100) gives -60.0.
    /// </summary>
    internal static double DiffTime(long _Time1, long _Time2)
    {
        return _difftime64(_Time1, _Time2);
    }

    /// <summary>
    /// _time64 returns the current calendar time and, when _Time is non-null, also stores it there.
    /// Passing null just returns the value.
    /// </summary>
    internal static unsafe long GetTime(long* _Time)
    {
        return _time64(_Time);
    }

    /// <summary>
    /// Returns the global g_pCache pointer as it is, with no lock and no null check, so callers
    /// must handle a null cache themselves.
    /// </summary>
    internal static unsafe COpcDaCache* GetCache()
    {
        return g_pCache;
    }

    /// <summary>
    /// Reads the global browse mode with no validation. GetValidateMode below does the same for the
    /// validate mode.
    /// </summary>
    internal static int GetBrowseMode()
    {
        return g_BrowseMode;
    }

    internal static int GetValidateMode()
    {
        return g_ValidateMode;
    }

    /// <summary>
    /// Runs drf on the object, then decides whether to release its memory from the flag bits. A_0 =
    /// 0 only runs drf. A_0 = 1 also frees the block through OpcFree. A_0 = 5 (bits 0 and 2) frees
    /// it through the sized delete with 576 bytes. The pointer is returned in every case, even
    /// after it has been freed, so callers must not use it once bit 0 was set.
    /// </summary>
    internal static unsafe void* DestroyCache(COpcDaCache* a, uint A_0)
    {
        drf(a);
        if ((A_0 & 1u) != 0u)
        {
            if ((A_0 & 4u) == 0u)
            {
                OpcFree((void*)a);
            }
            else
            {
                delete((void*)a, 576uL);
            }
        }

        return (void*)a;
    }

    /// <summary>
    /// The first 8 bytes of a hold a base address. The result is the address of the 8-byte slot at
    /// base + uIndex * 8, so index 3 gives base + 24. It returns the slot, not the pointer stored
    /// in it. No range check is made, so callers must keep uIndex within the filled slots.
    /// </summary>
    internal static unsafe COpcDaProperty** GetPropertyAt(ap* a, uint uIndex)
    {
        return (COpcDaProperty**)(*(long*)a + (long)uIndex * 8);
    }

    /// <summary>
    /// Same arithmetic as GetPropertyAt; the two differ only in name.
    /// </summary>
    internal static unsafe COpcDaProperty** GetPropertyAtConst(ap* a, uint uIndex)
    {
        return (COpcDaProperty**)(*(long*)a + (long)uIndex * 8);
    }

    /// <summary>
    /// Returns the stored base address itself, which is the same address GetPropertyAt gives for
    /// index 0.
    /// </summary>
    internal static unsafe COpcDaProperty** GetPropertyData(ap* a)
    {
        return *(COpcDaProperty***)a;
    }

    internal static unsafe void FreeBlock2(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock2(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock3(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock3(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock4(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock5(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Unsigned right shift by 4 drops the low four bits and does not carry the sign. A key of
    /// 0x123 hashes to 0x12, and -16 hashes to 0x0FFFFFFF instead of staying negative. Keys that
    /// differ only in their low four bits collide.
    /// </summary>
    internal static unsafe uint HashInt(int* cKey)
    {
        return (uint)(*cKey >>> 4);
    }

    /// <summary>
    /// Pure pointer reinterpretation with no adjustment. It works only because the object's memory
    /// begins with the critical section, the same layout DestroySynchObject relies on.
    /// </summary>
    internal static unsafe COpcCriticalSection* AsCriticalSection(COpcSynchObject* a)
    {
        return (COpcCriticalSection*)a;
    }

    internal static unsafe void DestroyStringArray(ai* a)
    {
        dau(a);
    }

    /// <summary>
    /// Hands the object's own address to DeleteCriticalSection. That address must earlier have gone
    /// through InitializeCriticalSection, and no thread may still hold or wait on it.
    /// </summary>
    internal static unsafe void DestroyCriticalSection(COpcCriticalSection* a)
    {
        DeleteCriticalSection((_RTL_CRITICAL_SECTION*)a);
    }

    /// <summary>
    /// Same call as DestroyCriticalSection, so a synch object is torn down as if its first bytes
    /// were a critical section.
    /// </summary>
    internal static unsafe void DestroySynchObject(COpcSynchObject* a)
    {
        DeleteCriticalSection((_RTL_CRITICAL_SECTION*)a);
    }

    internal static unsafe void* AllocBlock4(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock6(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Allocates raw storage, then runs dxo on it with the server and name. On success it returns
    /// the constructed group. If OpcAlloc gives null, it returns null without calling dxo and
    /// without throwing. The first parameter is not used.
    /// </summary>
    internal static unsafe COpcDaGroup* CreateGroup(COpcDaServer* a, COpcDaServer* cServer, COpcString* cName)
    {
        COpcDaGroup* result = (COpcDaGroup*)OpcAlloc(600uL);
        bool b = false;
        try
        {
            if (result != null)
            {
                result = dxo(result, cServer, cName);
                b = true;
            }
            else
            {
                result = null;
                b = true;
            }
        }
        finally
        {
            // b is still false only when dxo threw. In that case the half-built block is handed to
            // ___CxxCallUnwindDelDtor together with FreeBlock6, so the memory is released while
            // the exception keeps propagating. On the success path nothing is freed here.
            if (!b)
            {
                ___CxxCallUnwindDelDtor((delegate*<void*, void>)(&FreeBlock6), (void*)result);
            }
        }

        return result;
    }

    internal static unsafe void* AllocBlock5(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock7(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Returns the global module pointer mu without any check.
    /// </summary>
    internal static unsafe COpcComModule* OpcGetModule()
    {
        return mu;
    }

    /// <summary>
    /// Same release pattern as DestroyCache, with enw as the cleanup step and 216 bytes for the
    /// sized delete. For example, A_0 = 1 frees through OpcFree and A_0 = 5 uses delete.
    /// </summary>
    internal static unsafe void* DestroyComModule(COpcComModule* a, uint A_0)
    {
        enw(a);
        if ((A_0 & 1u) != 0u)
        {
            if ((A_0 & 4u) == 0u)
            {
                OpcFree((void*)a);
            }
            else
            {
                delete((void*)a, 216uL);
            }
        }

        return (void*)a;
    }

    /// <summary>
    /// Always returns null, whatever object is passed.
    /// </summary>
    internal static unsafe uint* GetInterfaceTable(COpcCommon* a)
    {
        return (uint*)null;
    }

    internal static unsafe void FreeBlock8(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock6(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock9(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Always reports ready; the object argument is not read.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool IsComObjectReady(COpcComObject* a)
    {
        return true;
    }

    internal static unsafe void FreeBlock10(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// IsEqualGUID compares all 16 bytes of the two GUIDs and returns nonzero on a match; that
    /// result is turned into a bool here.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool GuidEquals(_GUID* guidOne, _GUID* guidOther)
    {
        return IsEqualGUID(guidOne, guidOther) != 0;
    }

    /// <summary>
    /// Always reports 0, the success HRESULT, and does no work.
    /// </summary>
    internal static unsafe int ComObjectInitialize(COpcComObject* a)
    {
        return 0;
    }

    /// <summary>
    /// The string comparison helpers from here to StringGreater all call esk once and differ only
    /// in how they test the sign of its result. This one is true only when esk returns exactly 0.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StringEquals(COpcString* a, COpcString* szStr)
    {
        int num = esk(a, szStr);
        return num == 0;
    }

    /// <summary>
    /// True for a zero or negative esk result, so equal strings count as less-or-equal.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StringLessOrEqual(COpcString* a, COpcString* szStr)
    {
        return esk(a, szStr) <= 0;
    }

    /// <summary>
    /// True only for a negative esk result; equal strings give false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StringLess(COpcString* a, COpcString* szStr)
    {
        int num = esk(a, szStr);
        return num < 0;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StringNotEquals(COpcString* a, COpcString* szStr)
    {
        return esk(a, szStr) != 0;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool StringGreater(COpcString* a, COpcString* szStr)
    {
        return esk(a, szStr) > 0;
    }

    /// <summary>
    /// Reinterprets the QName pointer as a string pointer with no offset. This depends on the QName
    /// starting with its name string, which is also the spot SetQNameName writes to.
    /// </summary>
    internal static unsafe COpcString* QNameAsString(OpcXml.QName* a)
    {
        return (COpcString*)a;
    }

    internal static unsafe void FreeBlock11(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock7(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock12(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock8(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock13(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock9(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock14(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock10(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Reads the first 8 bytes of a as a position pointer. Iteration over the connection list
    /// starts from this value.
    /// </summary>
    internal static unsafe TOpcPos* GetConnectionListHead(cd* a)
    {
        return *(TOpcPos**)a;
    }

    /// <summary>
    /// Reads the head position and adds 16 to reach the value stored in that node. With a head at
    /// 0x1000 the result is 0x1010. The head must be non-null, since no check is made before the
    /// offset is applied.
    /// </summary>
    internal static unsafe COpcConnectionPoint** GetConnectionListHeadValue(cd* a)
    {
        return (COpcConnectionPoint**)(*(long*)a + 16);
    }

    internal static unsafe void DestroyConnectionList(cd* a)
    {
        dem(a);
    }

    internal static unsafe void FreeBlock15(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock11(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock16(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock12(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Indexes 8-byte slots from the base address stored at a; index 2 gives base + 16. No bound
    /// check is made.
    /// </summary>
    internal static unsafe COpcString* GetStringAt(cf* a, uint uIndex)
    {
        return (COpcString*)(*(long*)a + (long)uIndex * 8);
    }

    internal static unsafe void DestroyStringList(cf* a)
    {
        dft(a);
    }

    internal static unsafe void FreeBlock17(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock13(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock18(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock14(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock19(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock15(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock20(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock16(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock21(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock17(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock22(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock18(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Casts whatever dgr returns for the key to a position pointer.
    /// </summary>
    internal static unsafe TOpcPos* LookupPosition(cg* a, COpcString* cKey)
    {
        return (TOpcPos*)dgr(a, cKey);
    }

    /// <summary>
    /// First copies the key found 8 bytes into the current node into cKey through esh, then
    /// replaces *pos with the position dgo returns. The order matters: once *pos has advanced, the
    /// current node's key can no longer be reached through it.
    /// </summary>
    internal static unsafe void GetNextKey(cg* a, TOpcPos** pos, COpcString* cKey)
    {
        esh(cKey, (COpcString*)(*(long*)pos + 8));
        *pos = dgo(a, *pos);
    }

    internal static unsafe void FreeBlock23(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock19(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock24(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock20(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock25(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock21(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock26(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock22(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock27(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock23(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock28(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock24(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Reads the head position stored in the first 8 bytes of a.
    /// </summary>
    internal static unsafe TOpcPos* GetStringListHead(ch* a)
    {
        return *(TOpcPos**)a;
    }

    /// <summary>
    /// Head node address plus 16, as in GetConnectionListHeadValue. It requires a non-empty list.
    /// </summary>
    internal static unsafe COpcString* GetStringListHeadValue(ch* a)
    {
        return (COpcString*)(*(long*)a + 16);
    }

    internal static unsafe void DestroyStringLinkedList(ch* a)
    {
        dio(a);
    }

    internal static unsafe void FreeBlock29(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock25(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock30(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock26(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Address of the 8-byte slot for uIndex, counted from the base address stored at a. For
    /// example, index 4 gives base + 32.
    /// </summary>
    internal static unsafe COpcString* GetStringArrayAt(ai* a, uint uIndex)
    {
        return (COpcString*)(*(long*)a + (long)uIndex * 8);
    }

    /// <summary>
    /// Same arithmetic as GetStringArrayAt.
    /// </summary>
    internal static unsafe COpcString* GetStringArrayAtConst(ai* a, uint uIndex)
    {
        return (COpcString*)(*(long*)a + (long)uIndex * 8);
    }

    /// <summary>
    /// Returns the base address, which is the slot for index 0.
    /// </summary>
    internal static unsafe COpcString* GetStringArrayData(ai* a)
    {
        return *(COpcString**)a;
    }

    internal static unsafe void FreeBlock31(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock27(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock32(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock28(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock33(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock34(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock35(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock29(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock30(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Maps a COM VARTYPE to a .NET Type by name. Bit 0x2000 selects the array form, and the low 12
    /// bits choose the element type. Type.GetType runs on every call, with no caching. Several
    /// codes share one result: 3 and 22 both give Int32, 19 and 23 give UInt32, and 7 and 64 give
    /// DateTime.
    /// </summary>
    internal static System.Type CvtDataVarEnum(ushort dt)
    {
        // Array branch. For example, 0x2005 masks to 5 and gives Double[], while plain 5 falls
        // through to the scalar switch and gives Double.
        if ((dt & 0x2000u) != 0)
        {
            switch (dt & 0xFFF)
            {
            case 0:
                return System.Type.GetType("System.Void");
            case 4:
                return System.Type.GetType("System.Single[]");
            case 5:
                return System.Type.GetType("System.Double[]");
            case 8:
                return System.Type.GetType("System.String[]");
            case 20:
                return System.Type.GetType("System.Int64[]");
            case 3:
                return System.Type.GetType("System.Int32[]");
            case 22:
                return System.Type.GetType("System.Int32[]");
            case 2:
                return System.Type.GetType("System.Int16[]");
            case 16:
                return System.Type.GetType("System.SByte[]");
            case 21:
                return System.Type.GetType("System.UInt64[]");
            case 19:
                return System.Type.GetType("System.UInt32[]");
            case 23:
                return System.Type.GetType("System.UInt32[]");
            case 18:
                return System.Type.GetType("System.UInt16[]");
            case 17:
                return System.Type.GetType("System.Byte[]");
            case 64:
                return System.Type.GetType("System.DateTime[]");
            case 7:
                return System.Type.GetType("System.DateTime[]");
            case 12:
                return System.Type.GetType("System.Object[]");
            case 11:
                return System.Type.GetType("System.Boolean[]");
            // An array code with an unlisted element type, such as 0x200E, becomes Object[] rather
            // than failing.
            default:
                return System.Type.GetType("System.Object[]");
            }
        }
        // Scalar branch. Bits outside the low 12 other than 0x2000 are ignored here, so 0x4003
        // still maps to Int32.
        switch (dt & 0xFFF)
        {
        case 0:
            return System.Type.GetType("System.Void");
        case 4:
            return System.Type.GetType("System.Single");
        case 5:
            return System.Type.GetType("System.Double");
        case 8:
            return System.Type.GetType("System.String");
        case 20:
            return System.Type.GetType("System.Int64");
        case 3:
            return System.Type.GetType("System.Int32");
        case 22:
            return System.Type.GetType("System.Int32");
        case 2:
            return System.Type.GetType("System.Int16");
        case 16:
            return System.Type.GetType("System.SByte");
        case 21:
            return System.Type.GetType("System.UInt64");
        case 19:
            return System.Type.GetType("System.UInt32");
        case 23:
            return System.Type.GetType("System.UInt32");
        case 18:
            return System.Type.GetType("System.UInt16");
        case 17:
            return System.Type.GetType("System.Byte");
        case 64:
            return System.Type.GetType("System.DateTime");
        case 7:
            return System.Type.GetType("System.DateTime");
        case 12:
            return System.Type.GetType("System.Object");
        case 11:
            return System.Type.GetType("System.Boolean");
        // Any unlisted scalar code, including 14, maps to Void. Because GetVARTYPE turns Decimal
        // into 14, a Decimal converted there and back here comes out as Void.
        default:
            return System.Type.GetType("System.Void");
        }
    }

    /// <summary>
    /// Reverse of CvtDataVarEnum. It tests the type against each known name in turn and returns the
    /// first match. Each scalar code is returned once, so Int32 always gives 3, never 22. netType
    /// must be non-null, because the first Equals call is made on it.
    /// </summary>
    internal static ushort GetVARTYPE(System.Type netType)
    {
        if (netType.Equals(System.Type.GetType("System.Single")))
        {
            return 4;
        }

        if (netType.Equals(System.Type.GetType("System.Double")))
        {
            return 5;
        }

        if (netType.Equals(System.Type.GetType("System.String")))
        {
            return 8;
        }

        if (netType.Equals(System.Type.GetType("System.Int64")))
        {
            return 20;
        }

        if (netType.Equals(System.Type.GetType("System.Int32")))
        {
            return 3;
        }

        if (netType.Equals(System.Type.GetType("System.Int16")))
        {
            return 2;
        }

        if (netType.Equals(System.Type.GetType("System.SByte")))
        {
            return 16;
        }

        if (netType.Equals(System.Type.GetType("System.UInt64")))
        {
            return 21;
        }

        if (netType.Equals(System.Type.GetType("System.UInt32")))
        {
            return 19;
        }

        if (netType.Equals(System.Type.GetType("System.UInt16")))
        {
            return 18;
        }

        if (netType.Equals(System.Type.GetType("System.Byte")))
        {
            return 17;
        }

        if (netType.Equals(System.Type.GetType("System.DateTime")))
        {
            return 7;
        }

        if (netType.Equals(System.Type.GetType("System.Object")))
        {
            return 12;
        }

        if (netType.Equals(System.Type.GetType("System.Boolean")))
        {
            return 11;
        }

        // Decimal has a code in this direction only; CvtDataVarEnum has no case for 14.
        if (netType.Equals(System.Type.GetType("System.Decimal")))
        {
            return 14;
        }

        // Array codes are the element code OR 0x2000. For example, 0x2000 | 4 = 8196 for Single[],
        // and 0x2000 | 3 = 8195 for Int32[].
        if (netType.Equals(System.Type.GetType("System.Single[]")))
        {
            return 8196;
        }

        if (netType.Equals(System.Type.GetType("System.Double[]")))
        {
            return 8197;
        }

        if (netType.Equals(System.Type.GetType("System.String[]")))
        {
            return 8200;
        }

        if (netType.Equals(System.Type.GetType("System.Int64[]")))
        {
            return 8212;
        }

        if (netType.Equals(System.Type.GetType("System.Int32[]")))
        {
            return 8195;
        }

        if (netType.Equals(System.Type.GetType("System.Int16[]")))
        {
            return 8194;
        }

        if (netType.Equals(System.Type.GetType("System.SByte[]")))
        {
            return 8208;
        }

        if (netType.Equals(System.Type.GetType("System.UInt64[]")))
        {
            return 8213;
        }

        if (netType.Equals(System.Type.GetType("System.UInt32[]")))
        {
            return 8211;
        }

        if (netType.Equals(System.Type.GetType("System.UInt16[]")))
        {
            return 8210;
        }

        if (netType.Equals(System.Type.GetType("System.Byte[]")))
        {
            return 8209;
        }

        if (netType.Equals(System.Type.GetType("System.DateTime[]")))
        {
            return 8199;
        }

        if (netType.Equals(System.Type.GetType("System.Object[]")))
        {
            return 8204;
        }

        if (netType.Equals(System.Type.GetType("System.Boolean[]")))
        {
            return 8203;
        }

        // Any type not listed above, for example Char or Guid, gets 13. Only System.Void itself
        // reaches the final 0.
        if (!netType.Equals(System.Type.GetType("System.Void")))
        {
            return 13;
        }

        return 0;
    }

    internal static unsafe void FreeBlock36(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock31(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock37(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock32(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Reads the unsigned key as a signed int and then shifts it unsigned by 4, so 0xFFFFFFF0
    /// hashes to 0x0FFFFFFF, the same value HashInt gives for -16.
    /// </summary>
    internal static unsafe uint HashUInt(uint* cKey)
    {
        return (uint)((*(int*)cKey) >>> 4);
    }

    internal static unsafe void* AllocBlock33(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock38(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock34(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock39(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Runs dlq, then releases memory according to the flag as in DestroyCache. The sized delete
    /// uses 80 bytes.
    /// </summary>
    internal static unsafe void* DestroyTypeDescription(COpcTypeDescription* a, uint A_0)
    {
        dlq(a);
        if ((A_0 & 1u) != 0u)
        {
            if ((A_0 & 4u) == 0u)
            {
                OpcFree((void*)a);
            }
            else
            {
                delete((void*)a, 80uL);
            }
        }

        return (void*)a;
    }

    /// <summary>
    /// Always returns false without reading the element. ReadFieldType and ReadTypeDescription
    /// below do the same.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReadTypeDictionary(COpcTypeDictionary* a, COpcXmlElement* cElement)
    {
        return false;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReadFieldType(COpcFieldType* a, COpcXmlElement* cElement)
    {
        return false;
    }

    /// <summary>
    /// Same release pattern as DestroyCache, with dll as the cleanup step and 152 bytes for the
    /// sized delete.
    /// </summary>
    internal static unsafe void* DestroyFieldType(COpcFieldType* a, uint A_0)
    {
        dll(a);
        if ((A_0 & 1u) != 0u)
        {
            if ((A_0 & 4u) == 0u)
            {
                OpcFree((void*)a);
            }
            else
            {
                delete((void*)a, 152uL);
            }
        }

        return (void*)a;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReadTypeDescription(COpcTypeDescription* a, COpcXmlElement* cElement)
    {
        return false;
    }

    /// <summary>
    /// Address of the 8-byte slot at uIndex from the base address held in a's first field.
    /// GetFieldTypeAt below uses the same stride.
    /// </summary>
    internal static unsafe COpcTypeDescription** GetTypeDescriptionAt(cw* a, uint uIndex)
    {
        return (COpcTypeDescription**)(*(long*)a + (long)uIndex * 8);
    }

    internal static unsafe COpcFieldType** GetFieldTypeAt(cx* a, uint uIndex)
    {
        return (COpcFieldType**)(*(long*)a + (long)uIndex * 8);
    }

    /// <summary>
    /// The returned slot is treated as a COpcXmlElement. That works because the element wrapper is
    /// one 8-byte interface pointer, which GetElementInterface reads from the same place.
    /// </summary>
    internal static unsafe COpcXmlElement* GetElementAt(cy* a, uint uIndex)
    {
        return (COpcXmlElement*)(*(long*)a + (long)uIndex * 8);
    }

    internal static unsafe void DestroyElementArray(cy* a)
    {
        dmt(a);
    }

    /// <summary>
    /// Builds the element with a null interface pointer. CreateElement clears the slot first, so
    /// the element starts out empty.
    /// </summary>
    internal static unsafe void InitEmptyElement(COpcXmlElement* a)
    {
        CreateElement(a, (IUnknown*)null);
    }

    internal static unsafe void FreeBlock40(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock41(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock35(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Returns the interface pointer stored in the attribute's first 8 bytes. No reference count is
    /// added.
    /// </summary>
    internal static unsafe IXMLDOMAttribute* GetAttributeInterface(COpcXmlAttribute* a)
    {
        return *(IXMLDOMAttribute**)a;
    }

    /// <summary>
    /// Reads the head position from the first field of a.
    /// </summary>
    internal static unsafe TOpcPos* GetNodeListHead(cz* a)
    {
        return *(TOpcPos**)a;
    }

    internal static unsafe void DestroyNodeList(cz* a)
    {
        dny(a);
    }

    internal static unsafe void FreeBlock42(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock36(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock43(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock37(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock44(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock38(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Reinterprets the schema pointer as a QName with no offset. Together with QNameAsString, this
    /// lets a schema pointer be read as its leading string.
    /// </summary>
    internal static unsafe OpcXml.QName* SchemaAsQName(OpcXml.Schema* a)
    {
        return (OpcXml.QName*)a;
    }

    /// <summary>
    /// Returns the interface pointer held in the element's first 8 bytes without calling AddRef.
    /// </summary>
    internal static unsafe IXMLDOMElement* GetElementInterface(COpcXmlElement* a)
    {
        return *(IXMLDOMElement**)a;
    }

    internal static unsafe void* AllocBlock39(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock45(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Same copy-then-advance order as GetNextKey: the key at node + 8 is copied into cKey, then
    /// dql supplies the next position.
    /// </summary>
    internal static unsafe void GetNextStringKey(bv* a, TOpcPos** pos, COpcString* cKey)
    {
        esh(cKey, (COpcString*)(*(long*)pos + 8));
        *pos = dql(a, *pos);
    }

    internal static unsafe void FreeBlock46(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock47(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock48(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock40(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock49(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Treats the start of the version info as a string and releases only that. Any other fields it
    /// holds are left untouched here.
    /// </summary>
    internal static unsafe void DestroyVersionInfo(OpcDaVersionInfo* a)
    {
        DestroyString((COpcString*)a);
    }

    /// <summary>
    /// Runs drb, then frees according to the flag as in DestroyCache. The sized delete uses 168
    /// bytes.
    /// </summary>
    internal static unsafe void* DestroyCacheItem(COpcDaCacheItem* a, uint A_0)
    {
        drb(a);
        if ((A_0 & 1u) != 0u)
        {
            if ((A_0 & 4u) == 0u)
            {
                OpcFree((void*)a);
            }
            else
            {
                delete((void*)a, 168uL);
            }
        }

        return (void*)a;
    }

    /// <summary>
    /// Always reports success without reading cRoot. CacheSave below also returns true and writes
    /// nothing.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CacheLoad(COpcDaCache* a, COpcXmlElement* cRoot)
    {
        return true;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CacheSave(COpcDaCache* a, COpcXmlElement* cRoot)
    {
        return true;
    }

    /// <summary>
    /// Reads the first field of a as an int pointer.
    /// </summary>
    internal static unsafe int* GetIntListHead(da* a)
    {
        return *(int**)a;
    }

    /// <summary>
    /// Address of the 8-byte slot holding the browse element pointer at uIndex. No bound check is
    /// made.
    /// </summary>
    internal static unsafe tagOPCBROWSEELEMENT** GetBrowseElementAt(db* a, uint uIndex)
    {
        return (tagOPCBROWSEELEMENT**)(*(long*)a + (long)uIndex * 8);
    }

    internal static unsafe void FreeBlock50(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock41(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock51(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock52(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock42(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Hands the string to esq. DestroyString, ClearValue and ClearText below make the same call.
    /// </summary>
    internal static unsafe void ReleaseString(COpcString* a)
    {
        esq(a);
    }

    internal static unsafe void DestroyVariant(COpcVariant* a)
    {
        ewa(a);
    }

    /// <summary>
    /// The property ID is the first 32-bit field of the property, read as signed and returned as
    /// unsigned.
    /// </summary>
    internal static unsafe uint GetPropertyID(COpcDaProperty* a)
    {
        return (uint)*(int*)a;
    }

    /// <summary>
    /// Reads the head position from the first field of a.
    /// </summary>
    internal static unsafe TOpcPos* GetItemListHead(dd* a)
    {
        return *(TOpcPos**)a;
    }

    internal static unsafe void DestroyItemList(dd* a)
    {
        dvl(a);
    }

    internal static unsafe void FreeBlock53(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock43(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock54(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock44(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Reinterprets the wrapper as a VARIANT with no offset, which relies on the VARIANT being its
    /// first member. GetVariantConst and ToVariant do the same.
    /// </summary>
    internal static unsafe tagVARIANT* GetVariant(COpcVariant* a)
    {
        return (tagVARIANT*)a;
    }

    internal static unsafe tagVARIANT* GetVariantConst(COpcVariant* a)
    {
        return (tagVARIANT*)a;
    }

    internal static unsafe void* AllocBlock45(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock55(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// This As* helper and the others like it below return their argument unchanged and never call
    /// AddRef or QueryInterface. The caller keeps whatever reference it already had.
    /// </summary>
    internal static unsafe IEnumOPCItemAttributes* AsEnumItemAttributes(IEnumOPCItemAttributes* a)
    {
        return a;
    }

    internal static unsafe IUnknown* AsUnknown(IUnknown* a)
    {
        return a;
    }

    /// <summary>
    /// Initializes the buffer by calling dwq with 0.
    /// </summary>
    internal static unsafe void InitBuffer(COpcDaBuffer* a)
    {
        dwq(a, 0u);
    }

    internal static unsafe void* AllocBlock46(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock56(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock47(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock57(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe IOPCItemMgt* AsItemMgt(IOPCItemMgt* a)
    {
        return a;
    }

    internal static unsafe IOPCItemDeadbandMgt* AsItemDeadbandMgt(IOPCItemDeadbandMgt* a)
    {
        return a;
    }

    internal static unsafe IOPCItemSamplingMgt* AsItemSamplingMgt(IOPCItemSamplingMgt* a)
    {
        return a;
    }

    internal static unsafe IOPCSyncIO2* AsSyncIO2(IOPCSyncIO2* a)
    {
        return a;
    }

    internal static unsafe IOPCSyncIO* AsSyncIO(IOPCSyncIO* a)
    {
        return a;
    }

    internal static unsafe IOPCAsyncIO3* AsAsyncIO3(IOPCAsyncIO3* a)
    {
        return a;
    }

    internal static unsafe IOPCAsyncIO2* AsAsyncIO2(IOPCAsyncIO2* a)
    {
        return a;
    }

    internal static unsafe IOPCGroupStateMgt2* AsGroupStateMgt2(IOPCGroupStateMgt2* a)
    {
        return a;
    }

    internal static unsafe IOPCGroupStateMgt* AsGroupStateMgt(IOPCGroupStateMgt* a)
    {
        return a;
    }

    /// <summary>
    /// Runs dwy, then releases according to the flag as in DestroyCache. The sized delete uses 176
    /// bytes.
    /// </summary>
    internal static unsafe void* DestroyGroupItem(COpcDaGroupItem* a, uint A_0)
    {
        dwy(a);
        if ((A_0 & 1u) != 0u)
        {
            if ((A_0 & 4u) == 0u)
            {
                OpcFree((void*)a);
            }
            else
            {
                delete((void*)a, 176uL);
            }
        }

        return (void*)a;
    }

    /// <summary>
    /// Accepts a VARTYPE only if its base type is in the list below and its flag bits are either
    /// none or exactly 0x2000.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsValidType(ushort vtType)
    {
        // With the array bit set, no other high bit may be present. 0x2003 passes, but 0x6003
        // masks to 0x2003, which differs from 0x6003, so it fails. Without the array bit this test
        // is skipped, so 0x4003 passes on its base type 3.
        if ((vtType & 0x2000u) != 0 && (ushort)(vtType & 0xFFF | 0x2000) != vtType)
        {
            return false;
        }

        // The accepted base types are 0, 2 to 8, 11, 12, 14 and 16 to 21. Codes 22, 23 and 64 are
        // rejected here even though CvtDataVarEnum maps them.
        switch (vtType & 0xFFF)
        {
        case 0:
        case 2:
        case 3:
        case 4:
        case 5:
        case 6:
        case 7:
        case 8:
        case 11:
        case 12:
        case 14:
        case 16:
        case 17:
        case 18:
        case 19:
        case 20:
        case 21:
            return true;
        default:
            return false;
        }
    }

    /// <summary>
    /// Empty body: cacheID is left exactly as the caller passed it.
    /// </summary>
    internal static unsafe void getCacheItemID(COpcString* clientID, COpcString* cacheID)
    {
    }

    /// <summary>
    /// Uses a 48-byte stride per element, so index 2 lies at base + 96, counted from the base
    /// address stored in a's first field.
    /// </summary>
    internal static unsafe tagOPCITEMVQT* GetItemVqtAt(dh* a, uint uIndex)
    {
        return (tagOPCITEMVQT*)(*(long*)a + (long)uIndex * 48);
    }

    /// <summary>
    /// Uses a 24-byte stride, the size of a VARIANT on a 64-bit build, so index 3 lies at base +
    /// 72.
    /// </summary>
    internal static unsafe tagVARIANT* GetVariantAt(di* a, uint uIndex)
    {
        return (tagVARIANT*)(*(long*)a + (long)uIndex * 24);
    }

    /// <summary>
    /// Uses a 4-byte stride per unsigned int, so index 5 lies at base + 20.
    /// </summary>
    internal static unsafe uint* GetUIntAt(dj* a, uint uIndex)
    {
        return (uint*)(*(long*)a + (long)uIndex * 4);
    }

    internal static unsafe void DestroyResultArray(dk* a)
    {
        ecb(a);
    }

    internal static unsafe void FreeBlock58(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock59(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// dkv returns the slot for cKey, and the 8-byte pointer value held in *cValue is copied into
    /// that slot. Only the pointer is copied, not the item it points to.
    /// </summary>
    internal static unsafe void SetCacheItem(cr* a, uint* cKey, COpcDaCacheItem** cValue)
    {
        (*(long*)dkv(a, cKey)) = *(long*)cValue;
    }

    internal static unsafe TOpcPos* GetUpdateListHead(dl* a)
    {
        return *(TOpcPos**)a;
    }

    internal static unsafe TOpcPos* GetThreadListHead(dm* a)
    {
        return *(TOpcPos**)a;
    }

    internal static unsafe void FreeBlock60(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock48(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock61(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock49(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock50(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock62(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock51(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock63(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock64(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock65(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock66(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock52(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock67(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock53(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock54(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock55(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock56(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock68(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock57(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock69(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock58(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock59(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// The cast to uint comes before the shift, so only the low 32 bits of the pointer are hashed.
    /// A pointer of 0x1_0000_0040 hashes to 0x4, the same as 0x0_0000_0040.
    /// </summary>
    internal static unsafe uint HashCacheItem(COpcDaCacheItem** cKey)
    {
        return (uint)(*(long*)cKey) >> 4;
    }

    internal static unsafe void* AllocBlock60(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock70(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Runs egw, then releases according to the flag as in DestroyCache. The sized delete uses 64
    /// bytes.
    /// </summary>
    internal static unsafe void* DestroyProperty(COpcDaProperty* a, uint A_0)
    {
        egw(a);
        if ((A_0 & 1u) != 0u)
        {
            if ((A_0 & 4u) == 0u)
            {
                OpcFree((void*)a);
            }
            else
            {
                delete((void*)a, 64uL);
            }
        }

        return (void*)a;
    }

    internal static unsafe IOPCBrowseServerAddressSpace* AsBrowseServerAddressSpace(IOPCBrowseServerAddressSpace* a)
    {
        return a;
    }

    internal static unsafe IOPCItemProperties* AsItemProperties(IOPCItemProperties* a)
    {
        return a;
    }

    internal static unsafe IOPCServer* AsServer(IOPCServer* a)
    {
        return a;
    }

    internal static unsafe IOPCBrowse* AsBrowse(IOPCBrowse* a)
    {
        return a;
    }

    internal static unsafe IOPCItemIO* AsItemIO(IOPCItemIO* a)
    {
        return a;
    }

    /// <summary>
    /// Checks the out pointer first, then writes the fixed value 1 as the namespace type and
    /// returns 0. The server argument is not read.
    /// </summary>
    internal static unsafe int QueryOrganization(COpcDaServer* a, tagOPCNAMESPACETYPE* pNameSpaceType)
    {
        if (pNameSpaceType == null)
        {
            // -2147024809 is 0x80070057, the value HRESULT_FROM_WIN32 produces for error code 87.
            return -2147024809;
        }

        *(int*)pNameSpaceType = 1;
        return 0;
    }

    /// <summary>
    /// Only the null check on the out pointer is done; szItemID is never examined.
    /// </summary>
    internal static unsafe int BrowseAccessPaths(COpcDaServer* a, char* szItemID, IEnumString** ppIEnumString)
    {
        if (ppIEnumString == null)
        {
            return -2147024809;
        }

        *(long*)ppIEnumString = 0L;
        // The out pointer is cleared before the failure code 0x80004001 is returned, so callers
        // never receive a leftover enumerator.
        return -2147467263;
    }

    /// <summary>
    /// Copies the key at node + 8 into cKey, then advances *pos through czl, in the same order as
    /// GetNextKey.
    /// </summary>
    internal static unsafe void GetNextPropertyKey(ak* a, TOpcPos** pos, COpcString* cKey)
    {
        esh(cKey, (COpcString*)(*(long*)pos + 8));
        *pos = czl(a, *pos);
    }

    /// <summary>
    /// Address of the 8-byte slot for uIndex, counted from the base address stored in a.
    /// </summary>
    internal static unsafe COpcDaCacheItem** GetCacheItemAt(dq* a, uint uIndex)
    {
        return (COpcDaCacheItem**)(*(long*)a + (long)uIndex * 8);
    }

    internal static unsafe void FreeBlock71(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock61(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock62(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock72(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock73(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock63(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock64(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock74(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock65(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock75(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock66(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Thread entry point that casts the parameter to an update-thread object and runs ekn on it.
    /// The thread always exits with 0, whatever ekn does.
    /// </summary>
    internal static unsafe uint UpdateThreadProc(void* lpParameter)
    {
        ekn((COpcDaUpdateThread*)lpParameter);
        return 0u;
    }

    internal static unsafe void DestroyUpdateList(dl* a)
    {
        ecy(a);
    }

    /// <summary>
    /// Same shape as UpdateThreadProc, running eld on a write-thread object and returning 0.
    /// </summary>
    internal static unsafe uint WriteThreadProc(void* lpParameter)
    {
        eld((COpcDaWriteThread*)lpParameter);
        return 0u;
    }

    /// <summary>
    /// Deletes the critical section at the write thread's own address, so that object must begin
    /// with an initialized critical section that no thread still holds.
    /// </summary>
    internal static unsafe void DestroyWriteThreadLock(COpcDaWriteThread* a)
    {
        DeleteCriticalSection((_RTL_CRITICAL_SECTION*)a);
    }

    /// <summary>
    /// GetMessageW returns 0 when WM_QUIT is retrieved and -1 on error, so callers must not treat
    /// every nonzero result as a message.
    /// </summary>
    internal static unsafe int GetMessage(tagMSG* lpMsg, HWND__* hWnd, uint wMsgFilterMin, uint wMsgFilterMax)
    {
        return GetMessageW(lpMsg, hWnd, wMsgFilterMin, wMsgFilterMax);
    }

    /// <summary>
    /// Thread entry point that runs ell on the scan-thread object and always returns 0.
    /// </summary>
    internal static unsafe uint PropertyScanThreadProc(void* lpParameter)
    {
        ell((PropertyItemScanThread*)lpParameter);
        return 0u;
    }

    /// <summary>
    /// Reads the head position from the first field of a.
    /// </summary>
    internal static unsafe TOpcPos* GetScanListHead(dw* a)
    {
        return *(TOpcPos**)a;
    }

    internal static unsafe void DestroyScanList(dw* a)
    {
        els(a);
    }

    internal static unsafe void FreeBlock76(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock67(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock77(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock68(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Runs dqx, then releases according to the flag as in DestroyCache. The sized delete uses 144
    /// bytes.
    /// </summary>
    internal static unsafe void* DestroyBrowseElement(COpcBrowseElement* a, uint A_0)
    {
        dqx(a);
        if ((A_0 & 1u) != 0u)
        {
            if ((A_0 & 4u) == 0u)
            {
                OpcFree((void*)a);
            }
            else
            {
                delete((void*)a, 144uL);
            }
        }

        return (void*)a;
    }

    /// <summary>
    /// Allocates 144 bytes and calls ema with the new block and the source a. If OpcAlloc gives
    /// null, the result is null. If ema throws, the finally block releases the raw block through
    /// FreeBlock78, because b was never set.
    /// </summary>
    internal static unsafe COpcBrowseElement* CreateBrowseElement(COpcBrowseElement* a)
    {
        COpcBrowseElement* result = (COpcBrowseElement*)OpcAlloc(144uL);
        bool b = false;
        try
        {
            if (result != null)
            {
                result = ema(result, a);
                b = true;
            }
            else
            {
                result = null;
                b = true;
            }
        }
        finally
        {
            if (!b)
            {
                ___CxxCallUnwindDelDtor((delegate*<void*, void>)(&FreeBlock78), (void*)result);
            }
        }

        return result;
    }

    internal static unsafe void* AllocBlock69(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock70(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock71(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock78(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Inverse of GuidEquals: true only when IsEqualGUID returns 0.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool GuidNotEquals(_GUID* guidOne, _GUID* guidOther)
    {
        return IsEqualGUID(guidOne, guidOther) == 0;
    }

    internal static unsafe IClassFactory* AsClassFactory(IClassFactory* a)
    {
        return a;
    }

    internal static unsafe void FreeBlock79(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock72(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Forwards the service start arguments to enz with the global g_pModule.
    /// </summary>
    internal static unsafe void ServiceMain(uint dwArgc, char** lpszArgv)
    {
        enz(g_pModule, dwArgc, lpszArgv);
    }

    /// <summary>
    /// Forwards every service control code unchanged to eoa with g_pModule.
    /// </summary>
    internal static unsafe void ServiceHandler(uint fdwControl)
    {
        eoa(g_pModule, fdwControl);
    }

    /// <summary>
    /// Wrapper over DispatchMessageW, which returns the window procedure's result.
    /// </summary>
    internal static unsafe long DispatchMessage(tagMSG* lpMsg)
    {
        return DispatchMessageW(lpMsg);
    }

    /// <summary>
    /// Returns the pointer stored in the first 8 bytes of the security object, unchecked.
    /// </summary>
    internal static unsafe void* GetSecurityDescriptor(COpcSecurity* a)
    {
        return *(void**)a;
    }

    /// <summary>
    /// Reinterprets the text pointer as a string with no offset.
    /// </summary>
    internal static unsafe COpcString* TextAsString(COpcText* a)
    {
        return (COpcString*)a;
    }

    /// <summary>
    /// Looks the message text up in two places. First the named module's message table, using the
    /// handle from GetModuleHandleW; then, if that yields nothing, the system table with no source.
    /// One character of dwLength is held back from each call. Returns true as soon as either call
    /// writes characters. If the first call fails, the second overwrites the buffer.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool FormatErrorMessage(ushort langID, uint dwCode, char* szModuleName, char* tsBuffer, uint dwLength)
    {
        void* hModule = GetModuleHandleW(szModuleName);
        // Flags 2560 (0xA00) go with the module handle as source; the fallback below passes null
        // as source with flags 4608 (0x1200). FormatMessageW returns the number of characters
        // written, and 0 means failure.
        uint num = FormatMessageW(2560u, hModule, dwCode, langID, tsBuffer, dwLength - 1, null);
        if (num != 0 || (num = FormatMessageW(4608u, null, dwCode, langID, tsBuffer, dwLength - 1, null)) != 0)
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// Thin wrapper that passes all arguments unchanged to FormatMessageW.
    /// </summary>
    internal static unsafe uint FormatMessage(uint dwFlags, void* lpSource, uint dwMessageId, uint dwLanguageId, char* lpBuffer, uint nSize,
        sbyte** Arguments)
    {
        return FormatMessageW(dwFlags, lpSource, dwMessageId, dwLanguageId, lpBuffer, nSize, Arguments);
    }

    internal static unsafe IConnectionPoint* AsConnectionPoint(IConnectionPoint* a)
    {
        return a;
    }

    internal static unsafe void FreeBlock80(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe IConnectionPointContainer* AsConnectionPointContainer(IConnectionPointContainer* a)
    {
        return a;
    }

    internal static unsafe void FreeBlock81(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock73(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void* AllocBlock74(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe IEnumConnectionPoints* AsEnumConnectionPoints(IEnumConnectionPoints* a)
    {
        return a;
    }

    internal static unsafe IEnumString* AsEnumString(IEnumString* a)
    {
        return a;
    }

    internal static unsafe IEnumUnknown* AsEnumUnknown(IEnumUnknown* a)
    {
        return a;
    }

    /// <summary>
    /// Converts a Win32 error code to an HRESULT. Values that are 0 or already have the top bit set
    /// (negative as int) come back unchanged. Others keep only their low 16 bits under 0x80070000.
    /// For example, 5 gives 0x80070005 (-2147024891), and 0x12345 gives 0x80072345.
    /// </summary>
    internal static int HRESULT_FROM_WIN32(uint x)
    {
        if ((int)x <= 0)
        {
            return (int)x;
        }

        return (int)((x & 0xFFFF) | 0x80070000u);
    }

    /// <summary>
    /// Clears the string's single pointer field, leaving an empty string. The overloads below clear
    /// it the same way before passing the text to esr, so esr never sees whatever bytes were there
    /// before.
    /// </summary>
    internal static unsafe COpcString* InitString(COpcString* a)
    {
        *(long*)a = 0L;
        return a;
    }

    /// <summary>
    /// Narrow-character overload: the pointer field is zeroed, then the text goes to esr.
    /// </summary>
    internal static unsafe COpcString* InitString(COpcString* a, sbyte* szStr)
    {
        *(long*)a = 0L;
        esr(a, szStr);
        return a;
    }

    /// <summary>
    /// Wide-character overload of the same sequence.
    /// </summary>
    internal static unsafe COpcString* InitString(COpcString* a, char* wszStr)
    {
        *(long*)a = 0L;
        esr(a, wszStr);
        return a;
    }

    internal static unsafe void DestroyString(COpcString* a)
    {
        esq(a);
    }

    /// <summary>
    /// Releases any existing buffer through esq first, then stores the new block from eta in the
    /// pointer field. Calling eta first would overwrite and lose the old buffer's address.
    /// </summary>
    internal static unsafe void AllocateString(COpcString* a, uint uLength)
    {
        esq(a);
        *(void**)a = eta(uLength);
    }

    /// <summary>
    /// Frees the buffer pointer held in the reader's first field through OpcFree. OpcFree ignores
    /// null, so a reader with no buffer passes through.
    /// </summary>
    internal static unsafe void DestroyTextReader(COpcTextReader* a)
    {
        OpcFree(*(void**)a);
    }

    /// <summary>
    /// Thread entry point that returns evb's result as the thread exit code, unlike the other
    /// *ThreadProc wrappers, which always return 0.
    /// </summary>
    internal static unsafe uint ThreadProc(void* lpParameter)
    {
        return evb((COpcThread*)lpParameter);
    }

    /// <summary>
    /// Uses the first 32-bit field of the thread object as the target thread ID. PostThreadMessageW
    /// returns nonzero on success, and that becomes true.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool PostMessageToThread(COpcThread* a, uint uMsgID, ulong wParam, long lParam)
    {
        return PostThreadMessageW(*(uint*)a, uMsgID, wParam, lParam) != 0;
    }

    /// <summary>
    /// Thread entry point that runs evm on the pool object and always returns 0.
    /// </summary>
    internal static unsafe uint ThreadPoolProc(void* lpParameter)
    {
        evm((COpcThreadPool*)lpParameter);
        return 0u;
    }

    internal static unsafe void DestroyThreadList(dm* a)
    {
        edd(a);
    }

    internal static unsafe void FreeBlock82(void* p)
    {
        OpcFree(p);
    }

    /// <summary>
    /// Calls exy on the value. ClearAnyType below makes the identical call.
    /// </summary>
    internal static unsafe void ResetAnyType(OpcXml.AnyType* cValue)
    {
        exy(cValue);
    }

    internal static unsafe void ClearAnyType(OpcXml.AnyType* cValue)
    {
        exy(cValue);
    }

    /// <summary>
    /// Address of the 8-byte slot for uIndex, counted from the base address stored in a.
    /// GetAttributeInterface reads that same 8-byte slot as the interface pointer.
    /// </summary>
    internal static unsafe COpcXmlAttribute* GetAttributeAt(eq* a, uint uIndex)
    {
        return (COpcXmlAttribute*)(*(long*)a + (long)uIndex * 8);
    }

    internal static unsafe void DestroyAttributeArray(eq* a)
    {
        eyk(a);
    }

    /// <summary>
    /// Builds the attribute from a null interface pointer, so it starts empty.
    /// </summary>
    internal static unsafe void InitEmptyAttribute(COpcXmlAttribute* a)
    {
        CreateAttribute(a, (IUnknown*)null);
    }

    internal static unsafe void FreeBlock83(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void FreeBlock84(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock75(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Compares the two 64-bit currency values as whole integers. The fixed scale is the same on
    /// both sides, so plain integer order matches value order.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CurrencyLess(tagCY* a, tagCY* b)
    {
        return *(long*)a < *(long*)b;
    }

    /// <summary>
    /// Currency values are unequal exactly when their 64-bit integer forms differ.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool CurrencyNotEquals(tagCY* a, tagCY* b)
    {
        return *(long*)a != *(long*)b;
    }

    /// <summary>
    /// Writes the new name with esh into the string at the start of the QName, the same place
    /// QNameAsString reads from.
    /// </summary>
    internal static unsafe void SetQNameName(OpcXml.QName* a, COpcString* cName)
    {
        esh((COpcString*)a, cName);
    }

    internal static unsafe void FreeBlock85(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock76(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Zeroes the interface slot before calling ezl, so ezl works on a cleared slot rather than
    /// leftover memory.
    /// </summary>
    internal static unsafe COpcXmlAttribute* CreateAttribute(COpcXmlAttribute* a, IUnknown* ipUnknown)
    {
        *(long*)a = 0L;
        ezl(a, ipUnknown);
        return a;
    }

    /// <summary>
    /// Copy-construct form: the slot is cleared, then ezl gets the interface pointer read from the
    /// source attribute's first 8 bytes.
    /// </summary>
    [SpecialName]
    internal static unsafe COpcXmlAttribute* CreateAttribute(COpcXmlAttribute* a, COpcXmlAttribute* cAttribute)
    {
        *(long*)a = 0L;
        ezl(a, *(IUnknown**)cAttribute);
        return a;
    }

    /// <summary>
    /// Assignment with a self-check. When a and cAttribute are the same object, nothing is done, so
    /// ezl is never asked to replace a slot with its own pointer.
    /// </summary>
    internal static unsafe COpcXmlAttribute* AssignAttribute(COpcXmlAttribute* a, COpcXmlAttribute* cAttribute)
    {
        if (a != cAttribute)
        {
            ezl(a, *(IUnknown**)cAttribute);
        }

        return a;
    }

    /// <summary>
    /// Element counterpart of CreateAttribute: the slot is cleared, then fam sets it from
    /// ipUnknown.
    /// </summary>
    internal static unsafe COpcXmlElement* CreateElement(COpcXmlElement* a, IUnknown* ipUnknown)
    {
        *(long*)a = 0L;
        fam(a, ipUnknown);
        return a;
    }

    /// <summary>
    /// Copy form: fam receives the interface pointer stored at the start of the source element.
    /// </summary>
    [SpecialName]
    internal static unsafe COpcXmlElement* CreateElement(COpcXmlElement* a, COpcXmlElement* cElement)
    {
        *(long*)a = 0L;
        fam(a, *(IUnknown**)cElement);
        return a;
    }

    /// <summary>
    /// Skips the call to fam when assigning an element to itself.
    /// </summary>
    internal static unsafe COpcXmlElement* AssignElement(COpcXmlElement* a, COpcXmlElement* cElement)
    {
        if (a != cElement)
        {
            fam(a, *(IUnknown**)cElement);
        }

        return a;
    }

    internal static unsafe tagVARIANT* ToVariant(COpcVariant* a)
    {
        return (tagVARIANT*)a;
    }

    internal static unsafe void FreeBlock86(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock77(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    internal static unsafe void FreeBlock87(void* p)
    {
        OpcFree(p);
    }

    internal static unsafe void* AllocBlock78(ulong nSize)
    {
        return OpcAlloc(nSize);
    }

    /// <summary>
    /// Returns c unchanged when matching is case-sensitive; otherwise it passes c through toupper.
    /// For example, 97 ('a') becomes 65 ('A'), while digits and symbols come back as they were.
    /// </summary>
    internal static int ToCaseChar(int c, [MarshalAs(UnmanagedType.U1)] bool bCaseSensitive)
    {
        int result = c;
        if (!bCaseSensitive)
        {
            result = toupper(c);
        }

        return result;
    }

    /// <summary>
    /// Always returns false and never writes *pdwValue, so callers keep whatever default they
    /// stored there.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool OpcRegGetValue(HKEY__* hBaseKey, char* tsSubKey, char* tsValueName, uint* pdwValue)
    {
        return false;
    }

    /// <summary>
    /// Calls the six-argument overload with registry value type 3 and passes all other arguments
    /// through unchanged.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool OpcRegSetValue(HKEY__* hBaseKey, char* tsSubKey, char* tsValueName, byte* pValue, uint dwLength)
    {
        return OpcRegSetValue(hBaseKey, tsSubKey, tsValueName, 3u, pValue, dwLength);
    }

    /// <summary>
    /// Releases memory through CoTaskMemFree, so every block handed here must come from the COM
    /// task allocator. Null is skipped explicitly.
    /// </summary>
    internal static unsafe void OpcFree(void* pBlock)
    {
        if (pBlock != null)
        {
            CoTaskMemFree(pBlock);
        }
    }

    /// <summary>
    /// Passes the full Int64 range to fbv, maximum first and then minimum. ReadUInt64 below passes
    /// ulong.MaxValue and 0 to fbu in the same order.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReadInt64(COpcString* cText, long* cValue)
    {
        return fbv(cText, cValue, long.MaxValue, long.MinValue);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReadUInt64(COpcString* cText, ulong* cValue)
    {
        return fbu(cText, cValue, ulong.MaxValue, 0uL);
    }

    /// <summary>
    /// Passes double.MaxValue and 2.2250738585072014E-308, the smallest positive normal double, to
    /// fbw as its two bounds.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReadDouble(COpcString* cText, double* cValue)
    {
        return fbw(cText, cValue, double.MaxValue, 2.2250738585072014E-308);
    }

    /// <summary>
    /// Stores a copy made by OpcStrDup from esg's result and always reports success. It does not
    /// check whether the copy came back null.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReadString(COpcString* cText, char** cValue)
    {
        *cValue = OpcStrDup(esg(cText));
        return true;
    }

    internal static unsafe void ClearValue(COpcString* cValue)
    {
        esq(cValue);
    }

    internal static unsafe void ClearText(COpcString* cValue)
    {
        esq(cValue);
    }

    /// <summary>
    /// The read and write helpers for COpcString both copy through esh, but with the argument order
    /// swapped. Read copies cText into cValue; WriteOpcString below copies cValue into cText. Both
    /// always return true.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReadOpcString(COpcString* cText, COpcString* cValue)
    {
        esh(cValue, cText);
        return true;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool WriteOpcString(COpcString* cValue, COpcString* cText)
    {
        esh(cText, cValue);
        return true;
    }

    /// <summary>
    /// Returns etf's own success flag. WriteGuid below, by contrast, ignores what etg does and
    /// always returns true.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool ReadGuid(COpcString* cText, _GUID* cValue)
    {
        return etf(cText, cValue);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool WriteGuid(_GUID* cValue, COpcString* cText)
    {
        etg(cText, cValue);
        return true;
    }

    /// <summary>
    /// Returns the buffer pointer stored in the reader's first field, the same field
    /// DestroyTextReader frees.
    /// </summary>
    internal static unsafe char* GetReaderBuffer(COpcTextReader* a)
    {
        return *(char**)a;
    }

    /// <summary>
    /// Widens the int count to ulong and calls the ulong overload with the same pointer, element
    /// size and destructor.
    /// </summary>
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [SecurityCritical]
    internal static unsafe void __ehvec_dtor(void* ptr, ulong size, int count, delegate*<void*, void> destructor)
    {
        __ehvec_dtor(ptr, size, (ulong)count, destructor);
    }

    /// <summary>
    /// Rebuilds a GCHandle from lockObjectHandle and returns it boxed as a ValueType, or returns
    /// null when no handle is stored. Callers have to unbox it to a GCHandle.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    internal static unsafe ValueType GetLockHandle()
    {
        if (lockObjectHandle != null)
        {
            IntPtr intPtr = new IntPtr(lockObjectHandle);
            return GCHandle.FromIntPtr(intPtr);
        }

        return null;
    }

    /// <summary>
    /// lockObjectHandle is cleared before fdu stores the object, so GetLockHandle stops returning
    /// the old handle.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void SetLockObject(object value)
    {
        lockObjectHandle = null;
        fdu(value);
    }

    /// <summary>
    /// True exactly when fdv returns a non-null object. EnterLock and ExitLock use that same
    /// object.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool HasLockObject()
    {
        return fdv() != null;
    }

    /// <summary>
    /// The first reference creates a new object and restarts the count at 0; every call then adds
    /// one. Two InitializeLock calls leave the count at 2, so two releases are needed before fdw
    /// runs.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void AddLockReference()
    {
        if (!HasLockObject())
        {
            SetLockObject(new object());
            lockRefCount = 0;
        }

        lockRefCount++;
    }

    /// <summary>
    /// Decrements without a lower bound. fdw runs only on the call that makes the count exactly 0,
    /// so releasing more times than acquiring drives it negative and fdw is not called again.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void ReleaseLockReference()
    {
        lockRefCount--;
        if (lockRefCount == 0)
        {
            fdw();
        }
    }

    /// <summary>
    /// Calls Monitor.Enter on fdv's object. Monitor.Enter throws ArgumentNullException for null, so
    /// call this only when HasLockObject is true, or use TryEnterLock.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void EnterLock()
    {
        Monitor.Enter(fdv());
    }

    /// <summary>
    /// Must be called by the same thread that entered, or Monitor.Exit throws
    /// SynchronizationLockException.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void ExitLock()
    {
        Monitor.Exit(fdv());
    }

    /// <summary>
    /// Enters only when a lock object exists and returns whether it did. The caller should call
    /// ExitLock or TryExitLock only after a true result.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool TryEnterLock()
    {
        bool result = false;
        if (HasLockObject())
        {
            EnterLock();
            result = true;
        }

        return result;
    }

    [DebuggerStepThrough]
    [SecurityCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool TryExitLock()
    {
        bool result = false;
        if (HasLockObject())
        {
            ExitLock();
            result = true;
        }

        return result;
    }

    /// <summary>
    /// Adds a reference, creating the lock object if there is none, then reports whether an object
    /// now exists.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool InitializeLock()
    {
        AddLockReference();
        return HasLockObject();
    }

    /// <summary>
    /// Drops one reference; it has to be balanced against each earlier InitializeLock.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static void TerminateLock()
    {
        ReleaseLockReference();
    }

    /// <summary>
    /// Builds the exit table kept in cuu, cuy and cuv, but only if InitializeLock reports a lock
    /// object. Returns 1 on success and 0 otherwise, leaving those fields unchanged.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe int _initatexit_m()
    {
        bool flag = true;
        int result = 0;
        if (InitializeLock() == flag)
        {
            // 256 bytes at 8 bytes per function pointer gives the 32 slots stored in cuv. Begin
            // and end both start at the same encoded address, so the table starts with no entries.
            IntPtr intPtr = Marshal.AllocHGlobal(256);
            cuu = (delegate*<void>*)EncodePointer(intPtr.ToPointer());
            cuy = cuu;
            cuv = 32uL;
            result = 1;
        }

        return result;
    }

    /// <summary>
    /// Builds the per-app-domain table in the same way as _initatexit_m, but it returns 1 even when
    /// InitializeLock fails and the table fields are left unset.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe int _initatexit_app_domain()
    {
        bool flag = true;
        if (InitializeLock() == flag)
        {
            IntPtr intPtr = Marshal.AllocHGlobal(256);
            __onexitbegin_app_domain = (delegate*<void>*)EncodePointer(intPtr.ToPointer());
            __onexitend_app_domain = __onexitbegin_app_domain;
            __exit_list_size_app_domain = 32uL;
        }

        return 1;
    }

    /// <summary>
    /// Raised when cleanup fails after a load failure. Both the original exception and the one from
    /// cleanup are kept, and the second may be null.
    /// </summary>
    internal static void ThrowNestedModuleLoadException(Exception innerException, Exception nestedException)
    {
        throw new e.ModuleLoadExceptionHandlerException("A nested exception occurred after the primary exception that caused the C++ module to fail to load.\n",
            innerException, nestedException);
    }

    internal static void ThrowModuleLoadException(string errorMessage)
    {
        throw new e.ModuleLoadException(errorMessage);
    }

    internal static void ThrowModuleLoadException(string errorMessage, Exception innerException)
    {
        throw new e.ModuleLoadException(errorMessage, innerException);
    }

    /// <summary>
    /// Adds handler to the uninitializer's list; InitializeUninitializer passes DomainUnload here.
    /// </summary>
    internal static void RegisterModuleUninitializer(EventHandler handler)
    {
        e.ModuleUninitializer._ModuleUninitializer.AddHandler(handler);
    }

    /// <summary>
    /// True when __scrt_native_dllmain_reason is greater than 1; 0 and 1 both give false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool __scrt_is_safe_for_managed_code()
    {
        return __scrt_native_dllmain_reason > 1u;
    }

    /// <summary>
    /// Keeps a boxed int.MaxValue alive and returns 0; it reads nothing through cookie.
    /// </summary>
    [SecuritySafeCritical]
    internal static unsafe int DefaultDomainCallback(void* cookie)
    {
        GC.KeepAlive(int.MaxValue);
        return 0;
    }

    /// <summary>
    /// True in two cases. Either fen() holds and cwd is clear, or feo() holds, cwj is clear and
    /// native startup has not started. NativeExitCallback clears cwd and cwj, so after it runs this
    /// can report true again.
    /// </summary>
    [SecuritySafeCritical]
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsInitializationNeeded()
    {
        if ((fen() && !cwd) || (feo() && !cwj && __scrt_current_native_startup_state == __scrt_native_startup_state.__scrt_native_startup_not_started))
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// Returns the cwb flag without changing it.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsDefaultDomainInitialized()
    {
        return cwb;
    }

    /// <summary>
    /// The Reset helpers from here to ResetPerProcessProgress each put one static back to its
    /// starting value. Clearing isInitialized makes DomainUnload do nothing until it is set again.
    /// </summary>
    internal static void ResetInitialized()
    {
        isInitialized = 0;
    }

    internal static void ResetUninitialized()
    {
        isUninitialized = 0;
    }

    internal static void ResetVtablesInitialized()
    {
        vtablesInitialized = false;
    }

    internal static void ResetVtablesProgress()
    {
        vtablesProgress = e.Progress.NotStarted;
    }

    internal static void ResetNativeProgress()
    {
        nativeProgress = e.Progress.NotStarted;
    }

    internal static void ResetPerAppDomainProgress()
    {
        perAppDomainProgress = e.Progress.NotStarted;
    }

    internal static void ResetPerProcessProgress()
    {
        perProcessProgress = e.Progress.NotStarted;
    }

    /// <summary>
    /// Stores a stage-specific failure message in the handle before calling fer. If fer throws,
    /// Initialize reports this text.
    /// </summary>
    [SecuritySafeCritical]
    internal static unsafe void InitializeDefaultAppDomain(e.LanguageSupport* a)
    {
        SetHandleText((fi*)a, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
        fer();
    }

    /// <summary>
    /// Same pattern as InitializeDefaultAppDomain: the message for this stage is stored first, then
    /// DomainUnload is registered for unload events.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void InitializeUninitializer(e.LanguageSupport* a)
    {
        SetHandleText((fi*)a, "The C++ module failed to load during registration for the unload events.\n");
        RegisterModuleUninitializer(DomainUnload);
    }

    /// <summary>
    /// Runs _app_exit_callback; DomainUnload and Cleanup call it after decrementing cwe.
    /// </summary>
    [SecurityCritical]
    internal static void RunAppExitCallback()
    {
        _app_exit_callback();
    }

    /// <summary>
    /// Order matters here. _exit_callback runs first, then cwd is cleared. When cwg is set, _cexit
    /// runs, the native startup state goes back to not started and cwg is cleared. cwj is cleared
    /// last. Always returns 0.
    /// </summary>
    [SecurityCritical]
    internal static unsafe int NativeExitCallback(void* cookie)
    {
        _exit_callback();
        cwd = false;
        if (cwg)
        {
            _cexit();
            __scrt_current_native_startup_state = __scrt_native_startup_state.__scrt_native_startup_not_started;
            cwg = false;
        }

        cwj = false;
        return 0;
    }

    /// <summary>
    /// Acts only when isInitialized is nonzero and this is the first call to swap isUninitialized
    /// to 1. It decrements the shared count cwe and always runs the app exit callback. ffi runs
    /// only when this decrement took cwe to 0.
    /// </summary>
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [PrePrepareMethod]
    [SecurityCritical]
    internal static void DomainUnload(object A_0, EventArgs A_1)
    {
        if (isInitialized != 0 && Interlocked.Exchange(ref isUninitialized, 1) == 0)
        {
            bool num = Interlocked.Decrement(ref cwe) == 0;
            RunAppExitCallback();
            if (num)
            {
                ffi();
            }
        }
    }

    /// <summary>
    /// Undoes one count taken in Initialize: it decrements cwe, runs the exit callback, and calls
    /// ffi if the count reached 0. Any failure during this is rethrown as a nested load exception
    /// that carries innerException, which may be null, together with the new failure.
    /// </summary>
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void Cleanup(e.LanguageSupport* a, Exception innerException)
    {
        try
        {
            bool num = Interlocked.Decrement(ref cwe) == 0;
            RunAppExitCallback();
            if (num)
            {
                ffi();
            }
        }
        catch (Exception nestedException)
        {
            ThrowNestedModuleLoadException(innerException, nestedException);
        }
        catch
        {
            ThrowNestedModuleLoadException(innerException, null);
        }
    }

    /// <summary>
    /// Gives the support structure a fresh GCHandle with no target. This must happen before any
    /// SetHandleText or GetHandleText call on it.
    /// </summary>
    [SecurityCritical]
    internal static unsafe e.LanguageSupport* CreateLanguageSupport(e.LanguageSupport* a)
    {
        AllocHandle((fi*)a);
        return a;
    }

    /// <summary>
    /// Frees the handle and zeroes its field, so the structure cannot be used for handle text
    /// afterwards.
    /// </summary>
    [SecurityCritical]
    internal static unsafe void DestroyLanguageSupport(e.LanguageSupport* a)
    {
        FreeHandle((fi*)a);
    }

    /// <summary>
    /// Stores a general failure message, takes one count on cwe, then calls fff. If anything
    /// throws, the count is returned through Cleanup only when it was actually taken. A load
    /// exception is then thrown with whatever text the handle holds at that moment, so a stage that
    /// stored its own message before failing is the one reported.
    /// </summary>
    [SecurityCritical]
    [DebuggerStepThrough]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    internal static unsafe void Initialize(e.LanguageSupport* a)
    {
        bool flag = false;
        RuntimeHelpers.PrepareConstrainedRegions();
        try
        {
            SetHandleText((fi*)a, "The C++ module failed to load.\n");
            // The increment and the flag are placed in the finally of an empty try inside a
            // constrained region, so a thread abort cannot land between them. flag is therefore
            // true exactly when cwe was incremented.
            RuntimeHelpers.PrepareConstrainedRegions();
            try
            {
            }
            finally
            {
                Interlocked.Increment(ref cwe);
                flag = true;
            }

            // Any exception from fff, or from setting the text above, reaches the handlers below.
            fff(a);
        }
        catch (Exception innerException)
        {
            // The catch without an exception variable below handles non-Exception throws the same
            // way but passes a null inner exception.
            if (flag)
            {
                Cleanup(a, innerException);
            }

            ThrowModuleLoadException(GetHandleText((fi*)a), innerException);
        }
        catch
        {
            if (flag)
            {
                Cleanup(a, null);
            }

            ThrowModuleLoadException(GetHandleText((fi*)a), null);
        }
    }

    /// <summary>
    /// The first 8 bytes of a hold a GCHandle value. The handle's target is returned as a string,
    /// so the target must be a string or null.
    /// </summary>
    [SecuritySafeCritical]
    internal static unsafe string GetHandleText(fi* a)
    {
        IntPtr intPtr = new IntPtr(*(long*)a);
        GCHandle gCHandle = (GCHandle)intPtr;
        return (string)gCHandle.Target;
    }

    /// <summary>
    /// Replaces the target of the existing handle in place. No new handle is allocated, so a must
    /// already have one from AllocHandle.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe fi* SetHandleText(fi* a, string t)
    {
        IntPtr intPtr = new IntPtr(*(long*)a);
        GCHandle gCHandle = (GCHandle)intPtr;
        gCHandle.Target = t;
        return a;
    }

    /// <summary>
    /// Frees the handle and then zeroes the stored value. A later GetHandleText or SetHandleText on
    /// a would then fail to convert the zero value to a GCHandle.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe void FreeHandle(fi* a)
    {
        IntPtr intPtr = new IntPtr(*(long*)a);
        GCHandle gCHandle = (GCHandle)intPtr;
        gCHandle.Free();
        *(long*)a = 0L;
    }

    /// <summary>
    /// Allocates a normal GCHandle with a null target and stores its raw value in a's first field;
    /// SetHandleText fills in the target later.
    /// </summary>
    [SecuritySafeCritical]
    [DebuggerStepThrough]
    internal static unsafe fi* AllocHandle(fi* a)
    {
        IntPtr intPtr = (IntPtr)GCHandle.Alloc(null);
        *(void**)a = intPtr.ToPointer();
        return a;
    }

    /// <summary>
    /// Widens the int count to ulong and calls the ulong overload with the same constructor and
    /// destructor.
    /// </summary>
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    internal static unsafe void __ehvec_ctor(void* ptr, ulong size, int count, delegate*<void*, void> constructor, delegate*<void*, void> destructor)
    {
        __ehvec_ctor(ptr, size, (ulong)count, constructor, destructor);
    }

    /// <summary>
    /// Handle of the module that contains the e.ThisModule type; ResolveMethodPointer resolves its
    /// tokens against it.
    /// </summary>
    [DebuggerStepThrough]
    internal static ModuleHandle GetThisModuleHandle()
    {
        return typeof(e.ThisModule).Module.ModuleHandle;
    }

    /// <summary>
    /// Treats the incoming pointer value as a method metadata token, not as an address. The token
    /// is resolved in this module and the method's native entry point is returned. A value that is
    /// not a valid method token for this module makes ResolveMethodHandle throw.
    /// </summary>
    [DebuggerStepThrough]
    [SecurityCritical]
    internal static unsafe delegate*<void*> ResolveMethodPointer(delegate*<void*> methodToken)
    {
        RuntimeMethodHandle methodHandle = GetThisModuleHandle().ResolveMethodHandle((int)(nint)methodToken);
        IntPtr functionPointer = methodHandle.GetFunctionPointer();
        return (delegate*<void*>)functionPointer.ToPointer();
    }
}
