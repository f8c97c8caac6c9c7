/*
 * Low-level helpers that work on native objects through raw pointers and fixed byte offsets,
 * reading and writing every pointer field as a 32-bit int. They cover COM string and variant
 * copies, intrusive reference counts, owning, shared and moving pointer slots, and a GCHandle
 * wrapper. They also give access to the node and iterator layouts of two binary trees, a set and a
 * map, whose accessors all agree on the same offsets. HRESULT failures end in ThrowHResult or
 * _com_issue_error. Ownership differs per slot: tree pointers deep-copy, FieldLocation,
 * FailureResolution and BSTR data slots share and increment a count, and GNodePtrAssign moves.
 */
using System;
using System.Runtime.InteropServices;

internal partial class Module1
{
    internal static unsafe void FreeMemory(void* p)
    {
        delete(p);
    }

    internal static unsafe void* AllocateMemory(uint nSize)
    {
        return @new(nSize);
    }

    /// <summary>
    /// Maps an HRESULT to an exception: the single value -2147024882 goes to
    /// AfxThrowMemoryException, and every other value is passed to AfxThrowOleException, including
    /// non-negative ones, so callers test for failure before calling.
    /// </summary>
    internal static void ThrowHResult(int hr)
    {
        if (hr == -2147024882)
        {
            AfxThrowMemoryException();
        }
        AfxThrowOleException(hr);
    }

    /// <summary>
    /// Replaces self's BSTR with an independent copy of src's; the BSTR pointer is each object's
    /// first 32-bit field. Pairing SysAllocStringByteLen with SysStringByteLen copies the exact
    /// byte length, so embedded nulls and odd byte counts survive. A null source gives a null self
    /// with no error, and an exception is raised only when a non-null source could not be copied.
    /// </summary>
    internal static unsafe ATL.CComBSTR* CComBstrAssign(ATL.CComBSTR* self, ATL.CComBSTR* src)
    {
        char* copy;
        uint source = *(uint*)src;
        if (source == 0u)
        {
            copy = null;
        }
        else
        {
            copy = SysAllocStringByteLen(*(int*)src, SysStringByteLen(source));
        }
        *(int*)self = (int)copy;
        // The failure check comes after the store, so self already holds null when ThrowHResult
        // raises the error.
        if (*(int*)src != 0 && copy == null)
        {
            ThrowHResult(-2147024882);
        }
        return self;
    }

    /// <summary>
    /// Returns a fresh BSTR that the caller owns and must free; self is unchanged, and a null BSTR
    /// gives null rather than an empty string.
    /// </summary>
    internal static unsafe char* CComBstrCopy(ATL.CComBSTR* self)
    {
        uint source = *(uint*)self;
        if (source == 0u)
        {
            return null;
        }
        return SysAllocStringByteLen(*(int*)self, SysStringByteLen(source));
    }

    internal static unsafe bool CComBstrIsNull(ATL.CComBSTR* self)
    {
        return *(int*)self == 0;
    }

    /// <summary>
    /// Zeroing the 16-bit type tag before the copy makes VariantCopy treat the destination as
    /// empty, so it does not try to release whatever the bytes held before.
    /// </summary>
    internal static unsafe ATL.CComVariant* CComVariantAssign(ATL.CComVariant* self, ATL.CComVariant* varSrc)
    {
        *(short*)self = 0;
        int result = VariantCopy((tagVARIANT*)self, (tagVARIANT*)varSrc);
        // On failure the type tag is set to 10 and the failing HRESULT is written at byte offset 8
        // before ThrowHResult, so the object has defined content when the exception leaves.
        if (result < 0)
        {
            *(short*)self = 10;
            *(int*)((byte*)self + 8) = result;
            ThrowHResult(result);
        }
        return self;
    }

    /// <summary>
    /// Unlike CComVariantAssign, the type tag is not cleared first, so VariantCopy releases self's
    /// current contents; a failure is returned as an HRESULT instead of thrown.
    /// </summary>
    internal static unsafe int CComVariantCopy(ATL.CComVariant* self, tagVARIANT* pSrc)
    {
        return VariantCopy((tagVARIANT*)self, pSrc);
    }

    /// <summary>
    /// Same error handling as CComVariantAssign but without zeroing the type tag, so self must
    /// already hold a variant that VariantCopy can release.
    /// </summary>
    internal static unsafe void CComVariantInternalCopy(ATL.CComVariant* self, tagVARIANT* pSrc)
    {
        int result = VariantCopy((tagVARIANT*)self, pSrc);
        if (result < 0)
        {
            *(short*)self = 10;
            *(int*)((byte*)self + 8) = result;
            ThrowHResult(result);
        }
    }

    internal static unsafe ATL.CFileTimeSpan* CFileTimeSpanAssign(ATL.CFileTimeSpan* self, ATL.CFileTimeSpan* span)
    {
        *(long*)self = *(long*)span;
        return self;
    }

    /// <summary>
    /// Returns 0 and does nothing else.
    /// </summary>
    internal static int _AfxInitManaged()
    {
        return 0;
    }

    /// <summary>
    /// Nothing is read from arSrc; the only effect is the cvn call on the member at byte offset 20
    /// of self.
    /// </summary>
    internal static unsafe CArchive* CArchiveAssign(CArchive* self, CArchive* arSrc)
    {
        cvn((ATL.ca*)((byte*)self + 20));
        return self;
    }

    /// <summary>
    /// Copies nothing and returns self; ContainerBaseAuxAssign, CrsDmAssign, DvAssign, DuAssign and
    /// PtAssign behave the same way.
    /// </summary>
    internal static unsafe CDumpContext* CDumpContextAssign(CDumpContext* self, CDumpContext* dcSrc)
    {
        return self;
    }

    internal static unsafe std._Container_base_aux* ContainerBaseAuxAssign(std._Container_base_aux* self, std._Container_base_aux* other)
    {
        return self;
    }

    /// <summary>
    /// Returns what cvq yields for the member at byte offset 12; RuntimeErrorWhat reads the same
    /// offset.
    /// </summary>
    internal static unsafe sbyte* LogicErrorWhat(std.logic_error* self)
    {
        return cvq((std.cz*)((byte*)self + 12));
    }

    internal static unsafe sbyte* RuntimeErrorWhat(std.runtime_error* self)
    {
        return cvq((std.cz*)((byte*)self + 12));
    }

    internal static unsafe crs.dm* CrsDmAssign(crs.dm* self, crs.dm* other)
    {
        return self;
    }

    /// <summary>
    /// When pBuffer is null the memory at p is released; otherwise nothing is freed and only the
    /// first byte of pBuffer is cleared.
    /// </summary>
    internal static unsafe void delete(void* p, PolymorphicBase* pBuffer)
    {
        if (pBuffer == null)
        {
            delete(p);
        }
        else
        {
            *(sbyte*)pBuffer = 0;
        }
    }

    internal static unsafe ReferenceCount* ReferenceCountInit(ReferenceCount* self)
    {
        *(int*)self = 0;
        return self;
    }

    /// <summary>
    /// Assignment resets the count to zero instead of copying other's, so the target does not take
    /// over the references held on other; the Private, Unchecked and ThreadSafe assignments below
    /// keep the same rule.
    /// </summary>
    internal static unsafe ReferenceCount* ReferenceCountAssign(ReferenceCount* self, ReferenceCount* other)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe bool ReferenceCountIsReferenced(ReferenceCount* self)
    {
        return *(int*)self != 0;
    }

    internal static unsafe PrivateReferenceCount* PrivateReferenceCountAssign(PrivateReferenceCount* self, PrivateReferenceCount* other)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe UncheckedReferenceCount* UncheckedReferenceCountAssign(UncheckedReferenceCount* self, UncheckedReferenceCount* other)
    {
        *(int*)self = 0;
        return self;
    }

    /// <summary>
    /// A plain increment with no synchronization, unlike ThreadSafeReferenceCountAddRef, which uses
    /// InterlockedIncrement on the same first field.
    /// </summary>
    internal static unsafe UncheckedReferenceCount* UncheckedReferenceCountAddRef(UncheckedReferenceCount* self)
    {
        *(int*)self = *(int*)self + 1;
        return self;
    }

    internal static unsafe ThreadSafeReferenceCount* ThreadSafeReferenceCountAssign(ThreadSafeReferenceCount* self, ThreadSafeReferenceCount* other)
    {
        *(int*)self = 0;
        return self;
    }

    /// <summary>
    /// The count sits at byte offset 4 of a FieldLocation; FieldLocationPtrAssign and
    /// FieldLocationAddRef increment this same field.
    /// </summary>
    internal static unsafe UncheckedReferenceCount* FieldLocationGetReferenceCount(FieldLocation* self)
    {
        return (UncheckedReferenceCount*)((byte*)self + 4);
    }

    internal static unsafe void FieldLocationDestroy(FieldLocation* self)
    {
    }

    internal static unsafe bool FieldLocationIsValid(FieldLocation* self)
    {
        return true;
    }

    internal static unsafe ReferenceableClass.ProxyHolder* ProxyHolderInit(ReferenceableClass.ProxyHolder* self)
    {
        *(int*)self = 0;
        return self;
    }

    /// <summary>
    /// Stores ptr as the proxy's first 32-bit field; tag is not read.
    /// </summary>
    internal static unsafe void ProxyObjectAttach(ProxyObject* self, du* tag, ReferenceableClass* ptr)
    {
        *(int*)self = (int)ptr;
    }

    internal static unsafe dv* DvAssign(dv* self, dv* other)
    {
        return self;
    }

    /// <summary>
    /// Shares rp's FieldLocation: the pointer is copied and, when non-null, its count at offset 4
    /// goes up by one, so both slots hold a counted reference. Example: a location with count 1
    /// ends with count 2.
    /// </summary>
    internal static unsafe FieldLocationPtr* FieldLocationPtrAssign(FieldLocationPtr* self, FieldLocationPtr* rp)
    {
        int address = *(int*)rp;
        *(int*)self = address;
        FieldLocation* location = (FieldLocation*)address;
        if (location != null)
        {
            *(int*)((byte*)location + 4) = *(int*)((byte*)location + 4) + 1;
        }
        return self;
    }

    internal static unsafe FieldLocation* FieldLocationPtrGet(FieldLocationPtr* self)
    {
        return (FieldLocation*)(*(int*)self);
    }

    /// <summary>
    /// Returns the cursor stored at byte offset 8. When it is zero, cvs(0) is called first and the
    /// field is read again, so the result is whatever that call left there.
    /// </summary>
    internal static unsafe void* ProxyAllocatorAllocate(ProxyAllocator* self)
    {
        if (*(int*)((byte*)self + 8) == 0)
        {
            cvs(0);
        }
        return (void*)(*(int*)((byte*)self + 8));
    }

    internal static unsafe uint ProxyAllocatorGetAllocationSize(ProxyAllocator* self)
    {
        return 4u;
    }

    /// <summary>
    /// Moves the cursor by 4 bytes, matching ProxyAllocatorGetAllocationSize, so Allocate followed
    /// by Advance hands out consecutive 4-byte slots; example: cursor 0x1000 becomes 0x1004.
    /// </summary>
    internal static unsafe void ProxyAllocatorAdvance(ProxyAllocator* self)
    {
        *(int*)((byte*)self + 8) = *(int*)((byte*)self + 8) + 4;
    }

    internal static unsafe uint ProxyAllocatorGetProxyLinkAllocationSize(ProxyAllocator* self)
    {
        return 12u;
    }

    internal static unsafe du* DuInit(du* self)
    {
        return self;
    }

    internal static unsafe du* DuAssign(du* self, du* other)
    {
        return self;
    }

    internal static unsafe void FieldLocationAddRef(FieldLocation* p)
    {
        if (p != null)
        {
            *(int*)((byte*)p + 4) = *(int*)((byte*)p + 4) + 1;
        }
    }

    internal static unsafe EoaType* EoaTypeInit(EoaType* self, int type)
    {
        *(int*)self = type;
        return self;
    }

    internal static unsafe bool UndoCommitPhaseCoreNeedsSchedule(UndoCommitPhaseCore* self)
    {
        return false;
    }

    /// <summary>
    /// A null argument raises an argument-null exception; otherwise the trimmed value must be
    /// non-empty, so whitespace-only text such as "  " also raises an argument exception. Trimming
    /// changes only the local copy, not the caller's string.
    /// </summary>
    internal static void VerifyStringArgumentIsNotNullOrEmpty(string argument, string argName)
    {
        if (argument == null)
        {
            throw new Autodesk.Revit.Exceptions.ArgumentNullException(new Autodesk.Revit.Exceptions.FunctionId(".\\Source\\APIUtility.cpp", 19, "APIUtility::verifyStringArgumentIsNotNullOrEmpty"), argName);
        }
        argument = argument.Trim();
        if (argument.CompareTo(string.Empty) == 0)
        {
            throw new Autodesk.Revit.Exceptions.ArgumentException(new Autodesk.Revit.Exceptions.FunctionId(".\\Source\\APIUtility.cpp", 23, "APIUtility::verifyStringArgumentIsNotNullOrEmpty"), "The value cannot be empty.", argName);
        }
    }

    /// <summary>
    /// TransactionManagerPtr owns its EventTransactionManager: the slot starts at zero, and Destroy
    /// or Reset run EventTransactionManagerDestroy and delete on the held object.
    /// </summary>
    internal static unsafe TransactionManagerPtr* TransactionManagerPtrInit(TransactionManagerPtr* self)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe void TransactionManagerPtrDestroy(TransactionManagerPtr* self)
    {
        EventTransactionManager* manager = (EventTransactionManager*)(*(int*)self);
        if (manager != null)
        {
            EventTransactionManagerDestroy(manager);
            delete(manager);
        }
    }

    /// <summary>
    /// Resetting to the address already held does nothing, so the held object is not deleted while
    /// being installed again; otherwise the old manager, if any, is destroyed and freed before p is
    /// stored. Example: slot holding A, Reset(A) leaves A alive, Reset(B) deletes A and stores B.
    /// </summary>
    internal static unsafe void TransactionManagerPtrReset(TransactionManagerPtr* self, EventTransactionManager* p)
    {
        uint current = *(uint*)self;
        if ((int)current != (int)p)
        {
            EventTransactionManager* manager = (EventTransactionManager*)current;
            if (manager != null)
            {
                EventTransactionManagerDestroy(manager);
                delete(manager);
            }
            *(int*)self = (int)p;
        }
    }

    internal static unsafe EventTransactionManager* TransactionManagerPtrGet(TransactionManagerPtr* self)
    {
        return (EventTransactionManager*)(*(int*)self);
    }

    internal static unsafe bool TransactionManagerPtrIsSet(TransactionManagerPtr* self)
    {
        return *(int*)self != 0;
    }

    /// <summary>
    /// Holds a raw TransactionPhase pointer; Arrow and Deref both return it, and nothing here frees
    /// it.
    /// </summary>
    internal static unsafe TransactionPhasePtr* TransactionPhasePtrInit(TransactionPhasePtr* self)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe TransactionPhase* TransactionPhasePtrArrow(TransactionPhasePtr* self)
    {
        return (TransactionPhase*)(*(int*)self);
    }

    internal static unsafe TransactionPhase* TransactionPhasePtrDeref(TransactionPhasePtr* self)
    {
        return (TransactionPhase*)(*(int*)self);
    }

    internal static unsafe bool TransactionPhasePtrIsSet(TransactionPhasePtr* self)
    {
        return *(int*)self != 0;
    }

    /// <summary>
    /// A normal GCHandle keeps the managed target reachable while native code holds only the handle
    /// value, stored in the slot's 32-bit field.
    /// </summary>
    internal static unsafe GcRoot* GcRootInit(GcRoot* self, object target)
    {
        IntPtr handle = (IntPtr)GCHandle.Alloc(target);
        *(int*)self = (int)handle.ToPointer();
        return self;
    }

    /// <summary>
    /// Allocates a second handle to the same target rather than copying the handle value, so each
    /// GcRoot owns its own handle and freeing one leaves the other valid.
    /// </summary>
    internal static unsafe GcRoot* GcRootAssign(GcRoot* self, GcRoot* other)
    {
        GCHandle source = (GCHandle)new IntPtr(*(int*)other);
        IntPtr handle = (IntPtr)GCHandle.Alloc(source.Target);
        *(int*)self = (int)handle.ToPointer();
        return self;
    }

    /// <summary>
    /// Frees the handle and zeroes the slot, so the freed handle value is not kept.
    /// </summary>
    internal static unsafe void GcRootFree(GcRoot* self)
    {
        GCHandle handle = (GCHandle)new IntPtr(*(int*)self);
        handle.Free();
        *(int*)self = 0;
    }

    /// <summary>
    /// Runs EventTransactionManagerDestroy, then frees the memory only when bit 0 of flags is set;
    /// example: flags 1 destroys and frees, flags 0 only destroys. The ProxyLink and SetTree
    /// deleting destructors follow the same pattern.
    /// </summary>
    internal static unsafe void* EventTransactionManagerDeletingDestructor(EventTransactionManager* self, uint flags)
    {
        EventTransactionManagerDestroy(self);
        if ((flags & 1u) != 0u)
        {
            delete(self);
        }
        return self;
    }

    /// <summary>
    /// The FailureResolution count is at byte offset 12 and is changed with InterlockedIncrement; a
    /// null pointer is ignored.
    /// </summary>
    internal static unsafe void FailureResolutionAddRef(FailureResolution* p)
    {
        if (p != null)
        {
            InterlockedIncrement((int*)((byte*)p + 12));
        }
    }

    internal static unsafe EventTransactionManager* TransactionManagerPtrArrow(TransactionManagerPtr* self)
    {
        return (EventTransactionManager*)(*(int*)self);
    }

    internal static unsafe void* ProxyLinkMzDeletingDestructor(mz* self, uint flags)
    {
        ProxyLinkDestroy((ProxyLink*)self);
        if ((flags & 1u) != 0u)
        {
            delete(self);
        }
        return self;
    }

    internal static unsafe void* ProxyLinkNbDeletingDestructor(nb* self, uint flags)
    {
        ProxyLinkDestroy((ProxyLink*)self);
        if ((flags & 1u) != 0u)
        {
            delete(self);
        }
        return self;
    }

    internal static unsafe void ProxyLinkMzDestroy(mz* self)
    {
        ProxyLinkDestroy((ProxyLink*)self);
    }

    internal static unsafe void ProxyLinkNbDestroy(nb* self)
    {
        ProxyLinkDestroy((ProxyLink*)self);
    }

    /// <summary>
    /// Shares rp's FailureResolution by copying the pointer and atomically incrementing its count
    /// at offset 12 when it is non-null.
    /// </summary>
    internal static unsafe FailureResolutionPtr* FailureResolutionPtrAssign(FailureResolutionPtr* self, FailureResolutionPtr* rp)
    {
        int address = *(int*)rp;
        *(int*)self = address;
        FailureResolution* resolution = (FailureResolution*)address;
        if (resolution != null)
        {
            InterlockedIncrement((int*)((byte*)resolution + 12));
        }
        return self;
    }

    /// <summary>
    /// A pointer P from cwd counts as alive when it is non-null and P - 4 is non-zero, the same
    /// test as WeakProxyIsAlive. For a live source cwd is called again and the result is shifted
    /// down by 4 and back up by 4, so cwe receives it unchanged; example: P = 0x2004 gives adjusted
    /// 0x2000 and cwe(0x2004). A dead source passes null to cwf.
    /// </summary>
    internal static unsafe WeakProxy* WeakProxyAssign(WeakProxy* self, WeakProxy* wp)
    {
        ReferenceableClass* target;
        ReferenceableClass* locked = cwd((ProxyLink*)wp);
        bool alive = locked != null && (nint)locked - 4 != 0;
        if (alive)
        {
            ReferenceableClass* current = cwd((ProxyLink*)wp);
            nint adjusted;
            if (current != null)
            {
                adjusted = (nint)current - 4;
            }
            else
            {
                adjusted = 0;
            }
            target = cwe((ReferenceableClass*)(adjusted + 4));
        }
        else
        {
            target = null;
        }
        cwf((ProxyLink*)self, target);
        return self;
    }

    internal static unsafe FailureResolution* FailureResolutionPtrGet(FailureResolutionPtr* self)
    {
        return (FailureResolution*)(*(int*)self);
    }

    /// <summary>
    /// Converts the pointer from cwd to the object 4 bytes lower; example: 0x3004 becomes 0x3000,
    /// while null stays null instead of becoming -4.
    /// </summary>
    internal static unsafe ExceptionHandler* WeakProxyGetExceptionHandler(WeakProxy* self)
    {
        ReferenceableClass* locked = cwd((ProxyLink*)self);
        nint address;
        if (locked != null)
        {
            address = (nint)locked - 4;
        }
        else
        {
            address = 0;
        }
        return (ExceptionHandler*)address;
    }

    /// <summary>
    /// Also false when cwd returns exactly 4, since that would map to a zero address;
    /// WeakProxyIsValid uses the identical test.
    /// </summary>
    internal static unsafe bool WeakProxyIsAlive(WeakProxy* self)
    {
        ReferenceableClass* locked = cwd((ProxyLink*)self);
        return locked != null && (nint)locked - 4 != 0;
    }

    internal static unsafe bool WeakProxyIsValid(WeakProxy* self)
    {
        ReferenceableClass* locked = cwd((ProxyLink*)self);
        return locked != null && (nint)locked - 4 != 0;
    }

    internal static unsafe void CObjectDump(CObject* self, CDumpContext* dc)
    {
    }

    internal static unsafe void CObjectAssertValid(CObject* self)
    {
    }

    internal static unsafe void CObjectSerialize(CObject* self, CArchive* ar)
    {
    }

    /// <summary>
    /// Atomic counterpart of UncheckedReferenceCountAddRef on the first 32-bit field.
    /// </summary>
    internal static unsafe ThreadSafeReferenceCount* ThreadSafeReferenceCountAddRef(ThreadSafeReferenceCount* self)
    {
        InterlockedIncrement((int*)self);
        return self;
    }

    internal static unsafe ATL.IAtlStringMgr* AtlGetStringManager()
    {
        return AfxGetStringManager();
    }

    internal static unsafe void delete(void* p, void* place)
    {
    }

    /// <summary>
    /// size is ignored and _Where is returned, so the object is built in memory the caller already
    /// holds.
    /// </summary>
    internal static unsafe void* @new(uint size, void* _Where)
    {
        return _Where;
    }

    /// <summary>
    /// Only negative HRESULTs reach _com_issue_error; positive success codes pass silently.
    /// </summary>
    internal static void CheckHResult(int hr)
    {
        if (hr < 0)
        {
            _com_issue_error(hr);
        }
    }

    /// <summary>
    /// Shares s's data block rather than copying the string: the pointer is copied and, when
    /// non-null, the count at offset 8 of the block is atomically incremented. Example: a block
    /// with count 1 ends with count 2, held by both objects.
    /// </summary>
    internal static unsafe _bstr_t* BstrAssign(_bstr_t* self, _bstr_t* s)
    {
        int data = *(int*)s;
        *(int*)self = data;
        if (data != 0)
        {
            InterlockedIncrement((int*)(data + 8));
        }
        return self;
    }

    internal static unsafe void BstrAddRef(_bstr_t* self)
    {
        uint data = *(uint*)self;
        if (data != 0u)
        {
            InterlockedIncrement((int*)(data + 8u));
        }
    }

    /// <summary>
    /// Returns the count read after incrementing, e.g. 3 when it was 2.
    /// </summary>
    internal static unsafe uint BstrDataAddRef(_bstr_t.Data_t* self)
    {
        int* count = (int*)((byte*)self + 8);
        InterlockedIncrement(count);
        return (uint)(*count);
    }

    /// <summary>
    /// VariantInit first makes self an empty variant, so VariantCopy does not release the old
    /// bytes; failures go to _com_issue_error instead of ThrowHResult.
    /// </summary>
    internal static unsafe _variant_t* VariantAssign(_variant_t* self, _variant_t* varSrc)
    {
        VariantInit((tagVARIANT*)self);
        int result = VariantCopy((tagVARIANT*)self, (tagVARIANT*)varSrc);
        if (result < 0)
        {
            _com_issue_error(result);
        }
        return self;
    }

    /// <summary>
    /// Both this and CrsPqAssign deep-copy through SetTreePtrAssign, so the copy holds a separate
    /// tree.
    /// </summary>
    internal static unsafe crs.pb* CrsPbAssign(crs.pb* self, crs.pb* other)
    {
        SetTreePtrAssign((std.SetTreePtr*)self, (std.SetTreePtr*)other);
        return self;
    }

    /// <summary>
    /// SetTreeDestroy runs on the held tree, then its address goes to cxf with count 1; the slot
    /// keeps the address. SetTreePtrReset and SetTreePtrFree do the same.
    /// </summary>
    internal static unsafe void CrsPqFree(crs.pq* self)
    {
        uint tree = *(uint*)self;
        if (tree != 0u)
        {
            SetTreeDestroy((std.SetTree*)tree);
            cxf((void*)(*(int*)self), 1u);
        }
    }

    internal static unsafe crs.pq* CrsPqAssign(crs.pq* self, crs.pq* other)
    {
        SetTreePtrAssign((std.SetTreePtr*)self, (std.SetTreePtr*)other);
        return self;
    }

    internal static unsafe ElementIterationOptions* ElementIterationOptionsAssign(ElementIterationOptions* self, ElementIterationOptions* rhs)
    {
        *(int*)self = *(int*)rhs;
        return self;
    }

    internal static unsafe pt* PtAssign(pt* self, pt* other)
    {
        return self;
    }

    /// <summary>
    /// Deep copy: self is cleared first, so a null source leaves self null. Otherwise the 20-byte
    /// block from cxg(1, 20, 0) is passed with the source tree to bwv, and only after that succeeds
    /// is the block stored in self.
    /// </summary>
    internal static unsafe std.SetTreePtr* SetTreePtrAssign(std.SetTreePtr* self, std.SetTreePtr* _X)
    {
        *(int*)self = 0;
        if (*(int*)_X != 0)
        {
            std.SetTree* tree = (std.SetTree*)cxg(1u, 20u, 0);
            bool constructed = false;
            try
            {
                if (tree != null)
                {
                    std.SetTree* source = (std.SetTree*)(*(int*)_X);
                    bwv(tree, source);
                }
                constructed = true;
            }
            finally
            {
                // If bwv throws, constructed stays false, so the block goes to cxf before the
                // exception propagates and self still holds zero.
                if (!constructed)
                {
                    cxf(tree, 1u);
                }
            }
            *(int*)self = (int)tree;
        }
        return self;
    }

    internal static unsafe void SetTreePtrReset(std.SetTreePtr* self)
    {
        uint tree = *(uint*)self;
        if (tree != 0u)
        {
            SetTreeDestroy((std.SetTree*)tree);
            cxf((void*)(*(int*)self), 1u);
        }
    }

    internal static unsafe std.SetTree* SetTreePtrGet(std.SetTreePtr* self)
    {
        return (std.SetTree*)(*(int*)self);
    }

    internal static unsafe bool SetTreePtrIsSet(std.SetTreePtr* self)
    {
        return *(int*)self != 0;
    }

    internal static unsafe void SetTreePtrFree(std.SetTreePtr* self)
    {
        uint tree = *(uint*)self;
        if (tree != 0u)
        {
            SetTreeDestroy((std.SetTree*)tree);
            cxf((void*)(*(int*)self), 1u);
        }
    }

    /// <summary>
    /// Passes count as the second argument of cxg with a first argument of 1, the same call pattern
    /// SetTreePtrAssign uses for a 20-byte tree.
    /// </summary>
    internal static unsafe sbyte* SetNodeAllocate(crs.qr* self, uint count)
    {
        return (sbyte*)cxg(1u, count, 0);
    }

    internal static unsafe qv* QvAssign(qv* self, qv* other)
    {
        cxc((TreeNodeAllocator.info*)self, (TreeNodeAllocator.info*)other);
        return self;
    }

    internal static unsafe void QvDestroy(qv* self)
    {
        cxb((TreeNodeAllocator.info*)self);
    }

    internal static unsafe void SetNodeDeallocate(crs.qr* self, void* p, uint nObjects)
    {
        cxf(p, nObjects);
    }

    /// <summary>
    /// Node layout shared by these accessors: left link at 0, parent at 4, right at 8, color byte
    /// at 12, nil byte at 13 and the ElementId value at 16. MapTree nodes use the same offsets.
    /// </summary>
    internal static unsafe sbyte* SetNodeIsNil(std.SetTree._Node* _P)
    {
        return (sbyte*)((byte*)_P + 13);
    }

    internal static unsafe std.SetTree._Node** SetNodeLeft(std.SetTree._Node* _P)
    {
        return (std.SetTree._Node**)_P;
    }

    internal static unsafe std.SetTree._Node** SetNodeRight(std.SetTree._Node* _P)
    {
        return (std.SetTree._Node**)((byte*)_P + 8);
    }

    /// <summary>
    /// Builds an end iterator: the first three 32-bit fields are zeroed, including the owner slot
    /// at 8, and the node slot at 12 gets the head node read from the tree's offset 4.
    /// </summary>
    internal static unsafe std.SetTree.iterator* SetTreeEnd(std.SetTree* self, std.SetTree.iterator* result)
    {
        std.SetTree._Node* head = (std.SetTree._Node*)(*(int*)((byte*)self + 4));
        *(int*)result = 0;
        *(int*)((byte*)result + 4) = 0;
        *(int*)((byte*)result + 4 + 4) = 0;
        *(int*)((byte*)result + 4 + 8) = (int)head;
        return result;
    }

    /// <summary>
    /// The element count is at byte offset 12 of the tree.
    /// </summary>
    internal static unsafe uint SetTreeSize(std.SetTree* self)
    {
        return *(uint*)((byte*)self + 12);
    }

    /// <summary>
    /// Returns the address of the head node's offset-0 link; SetTreeRightmost and SetTreeRoot
    /// return the head's offset-8 and offset-4 links, and SetTreeRootNode is identical to
    /// SetTreeRoot.
    /// </summary>
    internal static unsafe std.SetTree._Node** SetTreeHead(std.SetTree* self)
    {
        return (std.SetTree._Node**)(*(int*)((byte*)self + 4));
    }

    internal static unsafe std.SetTree._Node** SetTreeRightmost(std.SetTree* self)
    {
        return (std.SetTree._Node**)(*(int*)((byte*)self + 4) + 8);
    }

    internal static unsafe std.SetTree._Node** SetTreeRoot(std.SetTree* self)
    {
        return (std.SetTree._Node**)(*(int*)((byte*)self + 4) + 4);
    }

    internal static unsafe std.SetTree._Node** SetTreeRootNode(std.SetTree* self)
    {
        return (std.SetTree._Node**)(*(int*)((byte*)self + 4) + 4);
    }

    /// <summary>
    /// An iterator is 16 bytes with a const_iterator embedded at offset 4, which is why the
    /// equality and increment helpers pass self + 4: the owner pointer sits at iterator offset 8
    /// (const offset 4) and the node at offset 12 (const offset 8).
    /// </summary>
    internal static unsafe std.SetTree.iterator* SetIteratorInit(std.SetTree.iterator* self, std.SetTree._Node* _P, std.SetTree** _ppT)
    {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)((byte*)self + 4 + 4) = (int)_ppT;
        *(int*)((byte*)self + 4 + 8) = (int)_P;
        return self;
    }

    internal static unsafe bool SetIteratorEquals(std.SetTree.iterator* self, std.SetTree.const_iterator* _X)
    {
        return SetConstIteratorEquals((std.SetTree.const_iterator*)((byte*)self + 4), _X);
    }

    /// <summary>
    /// Returns the node pointer, not the stored value; SetNodeValue on it reaches the ElementId at
    /// offset 16.
    /// </summary>
    internal static unsafe std.SetTree._Node* SetIteratorDeref(std.SetTree.iterator* self)
    {
        return (std.SetTree._Node*)(*(int*)((byte*)self + 12));
    }

    internal static unsafe std.rq* RqInit(std.rq* self)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe std.rr* RrInit(std.rr* self)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe sbyte* SetNodeColor(std.SetTree._Node* _P)
    {
        return (sbyte*)((byte*)_P + 12);
    }

    internal static unsafe std.SetTree._Node** SetNodeParent(std.SetTree._Node* _P)
    {
        return (std.SetTree._Node**)((byte*)_P + 4);
    }

    internal static unsafe ElementId* SetNodeValue(std.SetTree._Node* _P)
    {
        return (ElementId*)((byte*)_P + 16);
    }

    internal static unsafe bool SetIteratorNotEquals(std.SetTree.iterator* self, std.SetTree.const_iterator* _X)
    {
        return !SetConstIteratorEquals((std.SetTree.const_iterator*)((byte*)self + 4), _X);
    }

    /// <summary>
    /// The const_iterator is 12 bytes: zero at 0, owner at 4, node at 8.
    /// </summary>
    internal static unsafe std.SetTree.const_iterator* SetConstIteratorInit(std.SetTree.const_iterator* self, std.SetTree._Node* _P, std.SetTree** _ppT)
    {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = (int)_ppT;
        *(int*)((byte*)self + 8) = (int)_P;
        return self;
    }

    internal static unsafe std.SetTree._Node* SetConstIteratorDeref(std.SetTree.const_iterator* self)
    {
        return (std.SetTree._Node*)(*(int*)((byte*)self + 8));
    }

    internal static unsafe std.rs* RsInit(std.rs* self)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe std.rt* RtInit(std.rt* self)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe void SetTreeDestroyValue(std.SetTree* self, ElementId* _P)
    {
    }

    /// <summary>
    /// Advancing is delegated to the embedded const_iterator at offset 4.
    /// </summary>
    internal static unsafe std.SetTree.iterator* SetIteratorIncrement(std.SetTree.iterator* self)
    {
        SetConstIteratorIncrement((std.SetTree.const_iterator*)((byte*)self + 4));
        return self;
    }

    internal static unsafe void SetTreeTidy(std.SetTree* _Ptr)
    {
        SetTreeDestroy(_Ptr);
    }

    /// <summary>
    /// Equal addresses are skipped; swapping a byte with itself would change nothing.
    /// </summary>
    internal static unsafe void SwapBytes(sbyte* _Left, sbyte* _Right)
    {
        if ((nint)_Left != (nint)_Right)
        {
            sbyte value = *_Left;
            *_Left = *_Right;
            *_Right = value;
        }
    }

    internal static unsafe void DestroyElementId(ElementId* _Ptr)
    {
    }

    internal static unsafe void* SetTreeDeletingDestructor(std.SetTree* self, uint flags)
    {
        SetTreeDestroy(self);
        if ((flags & 1u) != 0u)
        {
            delete(self);
        }
        return self;
    }

    /// <summary>
    /// Moves ownership: the node is read from rhs before rhs is cleared, so self-assignment keeps
    /// it. Example: if self and rhs are the same slot holding N, the slot becomes 0 and then N
    /// again.
    /// </summary>
    internal static unsafe GNodePtr* GNodePtrAssign(GNodePtr* self, GNodePtr* rhs)
    {
        GNode* node = (GNode*)(*(int*)rhs);
        *(int*)rhs = 0;
        *(int*)self = (int)node;
        return self;
    }

    /// <summary>
    /// Hands the node to the caller and leaves the slot zero, so the slot no longer refers to it.
    /// </summary>
    internal static unsafe GNode* GNodePtrRelease(GNodePtr* self)
    {
        int node = *(int*)self;
        *(int*)self = 0;
        return (GNode*)node;
    }

    internal static unsafe std._Iterator_base_aux* IteratorBaseAuxInit(std._Iterator_base_aux* self)
    {
        *(int*)self = 0;
        return self;
    }

    /// <summary>
    /// MapTree counterpart of CrsPqFree; CrsTaFree, MapTreePtrReset and MapTreePtrFree are
    /// identical, running MapTreeDestroy before cxf and leaving the slot unchanged.
    /// </summary>
    internal static unsafe void CrsSzFree(crs.sz* self)
    {
        uint tree = *(uint*)self;
        if (tree != 0u)
        {
            MapTreeDestroy((std.MapTree*)tree);
            cxf((void*)(*(int*)self), 1u);
        }
    }

    internal static unsafe void CrsTaFree(crs.ta* self)
    {
        uint tree = *(uint*)self;
        if (tree != 0u)
        {
            MapTreeDestroy((std.MapTree*)tree);
            cxf((void*)(*(int*)self), 1u);
        }
    }

    internal static unsafe void MapTreePtrReset(std.MapTreePtr* self)
    {
        uint tree = *(uint*)self;
        if (tree != 0u)
        {
            MapTreeDestroy((std.MapTree*)tree);
            cxf((void*)(*(int*)self), 1u);
        }
    }

    internal static unsafe void MapTreePtrFree(std.MapTreePtr* self)
    {
        uint tree = *(uint*)self;
        if (tree != 0u)
        {
            MapTreeDestroy((std.MapTree*)tree);
            cxf((void*)(*(int*)self), 1u);
        }
    }

    internal static unsafe std.MapTree* MapTreePtrGet(std.MapTreePtr* self)
    {
        return (std.MapTree*)(*(int*)self);
    }

    internal static unsafe bool MapTreePtrIsSet(std.MapTreePtr* self)
    {
        return *(int*)self != 0;
    }

    internal static unsafe void MapNodeDeallocate(crs.tj* self, void* p, uint nObjects)
    {
        cxf(p, nObjects);
    }

    internal static unsafe void TlDestroy(tl* self)
    {
        cxb((TreeNodeAllocator.info*)self);
    }

    /// <summary>
    /// Same layout as SetTreeEnd: the node slot at 12 holds the head node and the other fields are
    /// zero.
    /// </summary>
    internal static unsafe std.MapTree.iterator* MapTreeEnd(std.MapTree* self, std.MapTree.iterator* result)
    {
        std.MapTree._Node* head = (std.MapTree._Node*)(*(int*)((byte*)self + 4));
        *(int*)result = 0;
        *(int*)((byte*)result + 4) = 0;
        *(int*)((byte*)result + 4 + 4) = 0;
        *(int*)((byte*)result + 4 + 8) = (int)head;
        return result;
    }

    internal static unsafe sbyte* MapNodeAllocate(crs.tj* self, uint count)
    {
        return (sbyte*)cxg(1u, count, 0);
    }

    internal static unsafe tl* TlAssign(tl* self, tl* other)
    {
        cxc((TreeNodeAllocator.info*)self, (TreeNodeAllocator.info*)other);
        return self;
    }

    internal static unsafe uint MapTreeSize(std.MapTree* self)
    {
        return *(uint*)((byte*)self + 12);
    }

    /// <summary>
    /// Recursively copies the subtree at _X under parent _P. The node stored at the tree's offset 8
    /// acts as the nil node: it is returned for a nil source and is the first link value for each
    /// new node's children. For a real source node, cak is given _P and _X's color byte, cal
    /// receives the new and source values at offset 16, and the left and right links are then
    /// replaced by copies of _X's children, parented to the new node.
    /// </summary>
    internal static unsafe std.MapTree._Node* MapTreeCopy(std.MapTree* self, std.MapTree._Node* _X, std.MapTree._Node* _P)
    {
        std.MapTree._Node* result = (std.MapTree._Node*)(*(int*)((byte*)self + 8));
        if (*(sbyte*)((byte*)_X + 13) == 0)
        {
            std.MapTree._Node* node = cak(self, _P, *(sbyte*)((byte*)_X + 12));
            cal(self, (std.tx*)((byte*)node + 16), (std.tx*)((byte*)_X + 16));
            *(int*)node = *(int*)((byte*)self + 8);
            *(int*)((byte*)node + 8) = *(int*)((byte*)self + 8);
            // result still holds the offset-8 node here, so the new node becomes the return value,
            // the root of the copied subtree. Example: a leaf source gives one node whose two
            // children both come back as the nil node.
            if (result == (std.MapTree._Node*)(*(int*)((byte*)self + 8)))
            {
                result = node;
            }
            *(int*)node = (int)MapTreeCopy(self, (std.MapTree._Node*)(*(int*)_X), node);
            *(int*)((byte*)node + 8) = (int)MapTreeCopy(self, (std.MapTree._Node*)(*(int*)((byte*)_X + 8)), node);
        }
        return result;
    }

    internal static unsafe std.MapTree._Node** MapTreeHead(std.MapTree* self)
    {
        return (std.MapTree._Node**)(*(int*)((byte*)self + 4));
    }

    internal static unsafe std.MapTree._Node** MapTreeRightmost(std.MapTree* self)
    {
        return (std.MapTree._Node**)(*(int*)((byte*)self + 4) + 8);
    }

    internal static unsafe std.MapTree._Node** MapTreeRoot(std.MapTree* self)
    {
        return (std.MapTree._Node**)(*(int*)((byte*)self + 4) + 4);
    }

    internal static unsafe std.MapTree._Node** MapTreeRootNode(std.MapTree* self)
    {
        return (std.MapTree._Node**)(*(int*)((byte*)self + 4) + 4);
    }

    /// <summary>
    /// Same 16-byte layout as SetIteratorInit.
    /// </summary>
    internal static unsafe std.MapTree.iterator* MapIteratorInit(std.MapTree.iterator* self, std.MapTree._Node* _P, std.MapTree** _ppT)
    {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = 0;
        *(int*)((byte*)self + 4 + 4) = (int)_ppT;
        *(int*)((byte*)self + 4 + 8) = (int)_P;
        return self;
    }

    internal static unsafe bool MapIteratorNotEquals(std.MapTree.iterator* self, std.MapTree.const_iterator* _X)
    {
        return !MapConstIteratorEquals((std.MapTree.const_iterator*)((byte*)self + 4), _X);
    }

    internal static unsafe std.tv* TvInit(std.tv* self)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe std.tw* TwInit(std.tw* self)
    {
        *(int*)self = 0;
        return self;
    }

    internal static unsafe sbyte* MapNodeColor(std.MapTree._Node* _P)
    {
        return (sbyte*)((byte*)_P + 12);
    }

    internal static unsafe sbyte* MapNodeIsNil(std.MapTree._Node* _P)
    {
        return (sbyte*)((byte*)_P + 13);
    }

    internal static unsafe std.MapTree._Node** MapNodeLeft(std.MapTree._Node* _P)
    {
        return (std.MapTree._Node**)_P;
    }

    internal static unsafe std.MapTree._Node** MapNodeParent(std.MapTree._Node* _P)
    {
        return (std.MapTree._Node**)((byte*)_P + 4);
    }

    internal static unsafe std.MapTree._Node** MapNodeRight(std.MapTree._Node* _P)
    {
        return (std.MapTree._Node**)((byte*)_P + 8);
    }

    internal static unsafe std.tx* MapNodeValue(std.MapTree._Node* _P)
    {
        return (std.tx*)((byte*)_P + 16);
    }

    internal static unsafe std.MapTree.iterator* MapIteratorIncrement(std.MapTree.iterator* self)
    {
        MapConstIteratorIncrement((std.MapTree.const_iterator*)((byte*)self + 4));
        return self;
    }

    internal static unsafe bool MapIteratorEquals(std.MapTree.iterator* self, std.MapTree.const_iterator* _X)
    {
        return MapConstIteratorEquals((std.MapTree.const_iterator*)((byte*)self + 4), _X);
    }

    internal static unsafe std.MapTree._Node* MapIteratorDeref(std.MapTree.iterator* self)
    {
        return (std.MapTree._Node*)(*(int*)((byte*)self + 12));
    }

    internal static unsafe std.MapTree.const_iterator* MapConstIteratorInit(std.MapTree.const_iterator* self, std.MapTree._Node* _P, std.MapTree** _ppT)
    {
        *(int*)self = 0;
        *(int*)((byte*)self + 4) = (int)_ppT;
        *(int*)((byte*)self + 8) = (int)_P;
        return self;
    }
}
