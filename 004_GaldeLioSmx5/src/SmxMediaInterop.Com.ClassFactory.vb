' Declares the COM class-factory interface under its fixed IID so managed code can have a native
' factory create objects.
Imports System.Runtime.InteropServices

''' <summary>
''' Generic definition of every IClassFactory that exists.
''' </summary>
<ComImport, Guid("00000001-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IClassFactory
    ''' <summary>
    ''' riid names the interface wanted; ppvObject receives the created object.
    ''' </summary>
    Function CreateInstance(<[In], MarshalAs(UnmanagedType.IUnknown)> pUnkOuter As Object,
        <[In], MarshalAs(UnmanagedType.LPStruct)> riid As Guid,
        <MarshalAs(UnmanagedType.IUnknown)> <Out> ByRef ppvObject As Object) As Integer
    Function LockServer(<[In], MarshalAs(UnmanagedType.Bool)> fLock As Boolean) As Integer
End Interface
