/*
 * Declares a COM interface, found by its GUID and based on IUnknown, that drag-and-drop code can
 * query on a data object to run the transfer asynchronously.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace solmetix.DragDrop
{
    [ComImport()]
    [Guid("3D8B0590-F691-11d2-8EA9-006097DF5BD4")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IAsyncOperation
    {
        /// <summary>
        /// COM calls through the vtable in declaration order, so these methods must stay in this
        /// order. The int arguments carry Win32 BOOL values, nonzero meaning true.
        /// </summary>
        void SetAsyncMode([In] int fDoOpAsync);
        void GetAsyncMode(out int pfIsOpAsync);
        void StartOperation([In] IBindCtx pbcReserved);
        void InOperation(out int pfInAsyncOp);
        void EndOperation([In] int hResult, [In] IBindCtx pbcReserved, [In] uint dwEffects);
    }
}
