' Bridges managed callers to paired 32-bit and 64-bit native exports for OCR, MICR, camera and
' scanner reads, image preparation, version, license, trace and image loading. The process bitness
' in Is64Bit chooses the export for each call. Structure arguments take a round trip: each is
' written into an unmanaged block in its marshalled layout, copied into a byte array, handed to
' the native call, and rebuilt from that array by pinning it and calling PtrToStructure. Text the
' native side returns is read out of fixed HGlobal buffers as ANSI strings, and those buffers are
' freed afterwards. Image handles are IntPtr values that are passed by reference to the native
' calls, and ampFreeImage hands a handle to the native free export.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Linq

Imports System.Text
Imports System.Drawing 'for constructing image from buffer

Partial Public Class AmpLibAPI
    ''' <summary>
    ''' True when IntPtr is 8 bytes, as in a 64-bit process, and false in a 32-bit process where it
    ''' is 4; every wrapper below reads it to pick the export matching the process, and it is set
    ''' once when the class is first initialised.
    ''' </summary>
    Public Shared Is64Bit As Boolean = IntPtr.Size = 8
    ''' <summary>
    ''' Private constructor, so code outside the class cannot create an instance; the members here
    ''' are all Shared and are called through the class name.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Runs the native OCR read on the image handle pWSrc, passing OCRInfo as a byte array so that
    ''' the native side reads its fields and writes results into the same bytes.
    ''' </summary>
    Public Shared Function ampReadOCR(ByRef pWSrc As IntPtr, ByRef OCRInfo As ampOCRINFO) As Integer

        'OCR
        Dim compRetcode As Integer
        ' Flatten the structure: size it by its marshalled layout, write it into a fresh HGlobal
        ' block, copy that block into data and free the block at once; from here on data is the
        ' only copy the native call sees.
        Dim structSize As Integer = Marshal.SizeOf(Of ampOCRINFO)(OCRInfo)
        Dim StrucPtr As IntPtr = Marshal.AllocHGlobal(structSize)
        Dim data() As Byte = New Byte(structSize - 1) {}
        ' False because the block is newly allocated and holds no earlier structure whose contents
        ' would need releasing first.
        Marshal.StructureToPtr(Of ampOCRINFO)(OCRInfo, StrucPtr, False)
        Marshal.Copy(StrucPtr, data, 0, structSize)
        Marshal.FreeHGlobal(StrucPtr)

        ' The two exports take the same arguments, and a process can load only the one matching
        ' its own bitness.
        If Is64Bit Then
            compRetcode = ampReadOCR64_DLL(pWSrc, data)
        Else
            compRetcode = ampReadOCR32_DLL(pWSrc, data)
        End If

        ' On any nonzero code OCRInfo is left exactly as the caller passed it; results are copied
        ' back only on 0.
        If compRetcode <> 0 Then
            Return compRetcode
        End If

        ' Pin data so the garbage collector cannot move it while PtrToStructure builds a new
        ' ampOCRINFO from the bytes the native call wrote; the handle is freed straight after, and
        ' the new value replaces the caller's through ByRef.
        Dim allocations As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
        OCRInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampOCRINFO)), ampOCRINFO)
        allocations.Free()

        ' Always 0 here, because every other code returned above.
        Return compRetcode

    End Function
    ''' <summary>
    ''' Camera read of front and rear image handles that returns MICR text in szMicrOutput and fills
    ''' pCameraResult and pResultInfo, with both structures passed as byte arrays in the way
    ''' ampReadOCR passes its structure.
    ''' </summary>
    Public Shared Function ampReadCamera(ByRef pWFront As IntPtr, ByRef pWRear As IntPtr,
                                          ByVal szInputOptions As String, ByRef szMicrOutput As String,
                                          ByRef pWFrontTIFF As IntPtr, ByRef pWRearTIFF As IntPtr,
                                          ByRef pCameraResult As ampCameraRes,
                                          ByRef pResultInfo As ampMICRINFO) As Integer
        ' The MICR text comes back through a fixed 304-byte HGlobal buffer allocated below; after
        ' the call it is read as a null-terminated ANSI string and then freed.
        Dim compRetCode As Integer
        Dim encoding As New ASCIIEncoding()

        'allocate unmanaged memory for string of variable length
        Dim szMicrBuff As IntPtr = Marshal.AllocHGlobal(304)
        Dim resStructSize, resInfoSize As Integer
        Dim resInfoData(), resData() As Byte
        'copy data into unmanaged memory
        Dim allocations As GCHandle
        ' Both result structures are sized by their marshalled layout and flattened into their own
        ' byte arrays before the call.
        resStructSize = Marshal.SizeOf(pCameraResult)
        resInfoSize = Marshal.SizeOf(pResultInfo)
        Dim infoStructPtr As IntPtr
        infoStructPtr = Marshal.AllocHGlobal(resInfoSize)
        'allocate and initialize byte array of size of structure
        ReDim resInfoData(resInfoSize - 1)
        Marshal.StructureToPtr(Of ampMICRINFO)(pResultInfo, infoStructPtr, False)
        Marshal.Copy(infoStructPtr, resInfoData, 0, resInfoSize)
        Marshal.FreeHGlobal(infoStructPtr)
        Dim structPtr As IntPtr
        structPtr = Marshal.AllocHGlobal(resStructSize)
        'allocate and initialize byte array of size of structure
        ReDim resData(resStructSize - 1)
        Marshal.StructureToPtr(Of ampCameraRes)(pCameraResult, structPtr, False)
        Marshal.Copy(structPtr, resData, 0, resStructSize)
        Marshal.FreeHGlobal(structPtr)

        ' resData and resInfoData go to the native call as arrays and are read back afterwards, so
        ' whatever the native side writes into them becomes the returned structures.
        If Is64Bit Then
            compRetCode = ampReadCamera64_DLL(pWFront, pWRear, szInputOptions, szMicrBuff, pWFrontTIFF, pWRearTIFF, resData, resInfoData)
        Else
            compRetCode = ampReadCamera32_DLL(pWFront, pWRear, szInputOptions, szMicrBuff, pWFrontTIFF, pWRearTIFF, resData, resInfoData)
        End If

        ' Read before freeing: PtrToStringAnsi copies the text up to the first null into a managed
        ' string, after which the buffer can be released.
        szMicrOutput = Marshal.PtrToStringAnsi(szMicrBuff)

        Marshal.FreeHGlobal(szMicrBuff)

        'if results are present maibe the info data is there too...
        allocations = GCHandle.Alloc(resInfoData, GCHandleType.Pinned)
        ' Unlike the single-structure readers, both structures are rebuilt whatever compRetCode
        ' is, so on a failure the caller receives whatever bytes the arrays hold, which are its
        ' own values if the native side wrote nothing.
        pResultInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampMICRINFO)), ampMICRINFO)
        allocations.Free()
        allocations = GCHandle.Alloc(resData, GCHandleType.Pinned)
        pCameraResult = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampCameraRes)), ampCameraRes)
        allocations.Free()

        Return compRetCode
    End Function
    ''' <summary>
    ''' Same flow as ampReadCamera but with the ampCameraRes2 result layout and two extra gray image
    ''' handles, which go to the native call by reference without any marshalling here.
    ''' </summary>
    Public Shared Function ampReadCameraEx(ByRef pWFront As IntPtr, ByRef pWRear As IntPtr,
                                          ByVal szInputOptions As String, ByRef szMicrOutput As String,
                                          ByRef pWFrontTIFF As IntPtr, ByRef pWRearTIFF As IntPtr,
                                          ByRef pCameraResult2 As ampCameraRes2,
                                          ByRef pResultInfo As ampMICRINFO,
                                          ByRef pWFrontGray As IntPtr, ByRef pWRearGray As IntPtr) As Integer
        Dim compRetCode As Integer
        Dim encoding As New ASCIIEncoding()

        'allocate unmanaged memory for string of variable length
        Dim szMicrBuff As IntPtr = Marshal.AllocHGlobal(304)
        Dim resStructSize, resInfoSize As Integer
        Dim resInfoData(), resData() As Byte
        'copy data into unmanaged memory
        Dim allocations As GCHandle
        ' resData is sized from ampCameraRes2 and must match that layout exactly, because it is
        ' rebuilt as that type after the call.
        resStructSize = Marshal.SizeOf(pCameraResult2)
        resInfoSize = Marshal.SizeOf(pResultInfo)
        Dim infoStructPtr As IntPtr
        infoStructPtr = Marshal.AllocHGlobal(resInfoSize)
        'allocate and initialize byte array of size of structure
        ReDim resInfoData(resInfoSize - 1)
        Marshal.StructureToPtr(Of ampMICRINFO)(pResultInfo, infoStructPtr, False)
        Marshal.Copy(infoStructPtr, resInfoData, 0, resInfoSize)
        Marshal.FreeHGlobal(infoStructPtr)
        Dim structPtr As IntPtr
        structPtr = Marshal.AllocHGlobal(resStructSize)
        'allocate and initialize byte array of size of structure
        ReDim resData(resStructSize - 1)
        Marshal.StructureToPtr(Of ampCameraRes2)(pCameraResult2, structPtr, False)
        Marshal.Copy(structPtr, resData, 0, resStructSize)
        Marshal.FreeHGlobal(structPtr)

        If Is64Bit Then
            compRetCode = ampReadCameraEx64_DLL(pWFront, pWRear, szInputOptions, szMicrBuff, pWFrontTIFF, pWRearTIFF, resData, resInfoData, pWFrontGray, pWRearGray)
        Else
            compRetCode = ampReadCameraEx32_DLL(pWFront, pWRear, szInputOptions, szMicrBuff, pWFrontTIFF, pWRearTIFF, resData, resInfoData, pWFrontGray, pWRearGray)
        End If

        ' Same order as in ampReadCamera: copy the text out first, then free the buffer.
        szMicrOutput = Marshal.PtrToStringAnsi(szMicrBuff)

        Marshal.FreeHGlobal(szMicrBuff)

        'if results are present maibe the info data is there too...
        allocations = GCHandle.Alloc(resInfoData, GCHandleType.Pinned)
        ' As in ampReadCamera, both structures are rebuilt regardless of the return code.
        pResultInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampMICRINFO)), ampMICRINFO)
        allocations.Free()
        allocations = GCHandle.Alloc(resData, GCHandleType.Pinned)
        pCameraResult2 = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampCameraRes2)), ampCameraRes2)
        allocations.Free()

        Return compRetCode
    End Function
    ''' <summary>
    ''' Same signature and flow as ampReadCamera, including the ampCameraRes result type and the
    ''' 304-byte MICR buffer, but calling the scanner-for-checks exports.
    ''' </summary>
    Public Shared Function ampReadScannerForChecks(ByRef pWFront As IntPtr, ByRef pWRear As IntPtr,
                                          ByVal szInputOptions As String, ByRef szMicrOutput As String,
                                          ByRef pWFrontTIFF As IntPtr, ByRef pWRearTIFF As IntPtr,
                                          ByRef pScannerResult As ampCameraRes,
                                          ByRef pResultInfo As ampMICRINFO) As Integer
        Dim compRetCode As Integer
        Dim encoding As New ASCIIEncoding()

        'allocate unmanaged memory for string of variable length
        Dim szMicrBuff As IntPtr = Marshal.AllocHGlobal(304)
        Dim resStructSize, resInfoSize As Integer
        Dim resInfoData(), resData() As Byte
        'copy data into unmanaged memory
        Dim allocations As GCHandle
        resStructSize = Marshal.SizeOf(pScannerResult)
        resInfoSize = Marshal.SizeOf(pResultInfo)
        Dim infoStructPtr As IntPtr
        infoStructPtr = Marshal.AllocHGlobal(resInfoSize)
        'allocate and initialize byte array of size of structure
        ReDim resInfoData(resInfoSize - 1)
        Marshal.StructureToPtr(Of ampMICRINFO)(pResultInfo, infoStructPtr, False)
        Marshal.Copy(infoStructPtr, resInfoData, 0, resInfoSize)
        Marshal.FreeHGlobal(infoStructPtr)
        Dim structPtr As IntPtr
        structPtr = Marshal.AllocHGlobal(resStructSize)
        'allocate and initialize byte array of size of structure
        ReDim resData(resStructSize - 1)
        Marshal.StructureToPtr(Of ampCameraRes)(pScannerResult, structPtr, False)
        Marshal.Copy(structPtr, resData, 0, resStructSize)
        Marshal.FreeHGlobal(structPtr)

        If Is64Bit Then
            compRetCode = ampReadScannerForChecks64_DLL(pWFront, pWRear, szInputOptions, szMicrBuff, pWFrontTIFF, pWRearTIFF, resData, resInfoData)
        Else
            compRetCode = ampReadScannerForChecks32_DLL(pWFront, pWRear, szInputOptions, szMicrBuff, pWFrontTIFF, pWRearTIFF, resData, resInfoData)
        End If

        ' The text is copied into a managed string before the unmanaged buffer is freed.
        szMicrOutput = Marshal.PtrToStringAnsi(szMicrBuff)

        Marshal.FreeHGlobal(szMicrBuff)

        'if results are present maibe the info data is there too...
        allocations = GCHandle.Alloc(resInfoData, GCHandleType.Pinned)
        ' Results are rebuilt whatever compRetCode is, as in the camera readers.
        pResultInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampMICRINFO)), ampMICRINFO)
        allocations.Free()
        allocations = GCHandle.Alloc(resData, GCHandleType.Pinned)
        pScannerResult = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampCameraRes)), ampCameraRes)
        allocations.Free()

        Return compRetCode
    End Function
    ''' <summary>
    ''' MICR read on pWSrc with the same byte-array round trip and early return as ampReadOCR;
    ''' MicrInfo changes only when the native call returns 0.
    ''' </summary>
    Public Shared Function ampReadMicr(ByRef pWSrc As IntPtr, ByRef MicrInfo As ampMICRINFO) As Integer

        'MICR
        Dim compRetcode As Integer
        Dim structSize As Integer = Marshal.SizeOf(Of ampMICRINFO)(MicrInfo)
        Dim StrucPtr As IntPtr = Marshal.AllocHGlobal(structSize)
        Dim data() As Byte = New Byte(structSize - 1) {}
        Marshal.StructureToPtr(Of ampMICRINFO)(MicrInfo, StrucPtr, False)
        Marshal.Copy(StrucPtr, data, 0, structSize)
        Marshal.FreeHGlobal(StrucPtr)

        If Is64Bit Then
            compRetcode = ampReadMicr64_DLL(pWSrc, data)
        Else
            compRetcode = ampReadMicr32_DLL(pWSrc, data)
        End If

        If compRetcode <> 0 Then
            Return compRetcode
        End If

        Dim allocations As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
        MicrInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampMICRINFO)), ampMICRINFO)
        allocations.Free()

        Return compRetcode

    End Function
    ''' <summary>
    ''' Page variant of ampReadMicr: the four ROI integers go straight to the native export as the
    ''' caller's own variables, with no local copies, while MicrInfo takes the usual round trip and
    ''' is updated only on a 0 return.
    ''' </summary>
    Public Shared Function ampReadMicrPage(ByRef pWSrc As IntPtr, ByRef MicrInfo As ampMICRINFO, ByRef nRoiX As Integer, ByRef nRoiY As Integer, ByRef nRoiDX As Integer, ByRef nRoiDY As Integer) As Integer

        'MICR
        Dim compRetcode As Integer
        Dim structSize As Integer = Marshal.SizeOf(Of ampMICRINFO)(MicrInfo)
        Dim StrucPtr As IntPtr = Marshal.AllocHGlobal(structSize)
        Dim data() As Byte = New Byte(structSize - 1) {}
        Marshal.StructureToPtr(Of ampMICRINFO)(MicrInfo, StrucPtr, False)
        Marshal.Copy(StrucPtr, data, 0, structSize)
        Marshal.FreeHGlobal(StrucPtr)

        If Is64Bit Then
            compRetcode = ampReadMicrPage64_DLL(pWSrc, data, nRoiX, nRoiY, nRoiDX, nRoiDY)
        Else
            compRetcode = ampReadMicrPage32_DLL(pWSrc, data, nRoiX, nRoiY, nRoiDX, nRoiDY)
        End If

        If compRetcode <> 0 Then
            Return compRetcode
        End If

        Dim allocations As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
        MicrInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampMICRINFO)), ampMICRINFO)
        allocations.Free()

        Return compRetcode

    End Function
    ''' <summary>
    ''' Camera variant of ampReadMicr with the identical round trip; on a nonzero code MicrInfo is
    ''' left as passed.
    ''' </summary>
    Public Shared Function ampReadMicrCamera(ByRef pWSrc As IntPtr, ByRef MicrInfo As ampMICRINFO) As Integer

        'MICR
        Dim compRetcode As Integer
        Dim structSize As Integer = Marshal.SizeOf(Of ampMICRINFO)(MicrInfo)
        Dim StrucPtr As IntPtr = Marshal.AllocHGlobal(structSize)
        Dim data() As Byte = New Byte(structSize - 1) {}
        Marshal.StructureToPtr(Of ampMICRINFO)(MicrInfo, StrucPtr, False)
        Marshal.Copy(StrucPtr, data, 0, structSize)
        Marshal.FreeHGlobal(StrucPtr)

        If Is64Bit Then
            compRetcode = ampReadMicrCamera64_DLL(pWSrc, data)
        Else
            compRetcode = ampReadMicrCamera32_DLL(pWSrc, data)
        End If

        If compRetcode <> 0 Then
            Return compRetcode
        End If

        Dim allocations As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
        MicrInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampMICRINFO)), ampMICRINFO)
        allocations.Free()

        Return compRetcode

    End Function
    ''' <summary>
    ''' Scanner variant of ampReadMicr with the identical round trip and early return.
    ''' </summary>
    Public Shared Function ampReadMicrScanner(ByRef pWSrc As IntPtr, ByRef MicrInfo As ampMICRINFO) As Integer

        Dim compRetcode As Integer
        Dim structSize As Integer = Marshal.SizeOf(Of ampMICRINFO)(MicrInfo)
        Dim StrucPtr As IntPtr = Marshal.AllocHGlobal(structSize)
        Dim data() As Byte = New Byte(structSize - 1) {}
        Marshal.StructureToPtr(Of ampMICRINFO)(MicrInfo, StrucPtr, False)
        Marshal.Copy(StrucPtr, data, 0, structSize)
        Marshal.FreeHGlobal(StrucPtr)

        If Is64Bit Then
            compRetcode = ampReadMicrScanner64_DLL(pWSrc, data)
        Else
            compRetcode = ampReadMicrScanner32_DLL(pWSrc, data)
        End If

        If compRetcode <> 0 Then
            Return compRetcode
        End If

        Dim allocations As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
        MicrInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampMICRINFO)), ampMICRINFO)
        allocations.Free()

        Return compRetcode

    End Function
    ''' <summary>
    ''' Prepares pWdest from pWSrc under PrepInfo; PrepInfo is round-tripped as a byte array and is
    ''' updated only when the native call returns 0.
    ''' </summary>
    Public Shared Function ampPrepMicr(ByRef pWSrc As IntPtr, ByRef pWdest As IntPtr, ByRef PrepInfo As ampPrepInfo) As Integer

        'MICR
        Dim compRetcode As Integer
        Dim structSize As Integer = Marshal.SizeOf(Of ampPrepInfo)(PrepInfo)
        Dim StrucPtr As IntPtr = Marshal.AllocHGlobal(structSize)
        Dim data() As Byte = New Byte(structSize - 1) {}
        Marshal.StructureToPtr(Of ampPrepInfo)(PrepInfo, StrucPtr, False)
        Marshal.Copy(StrucPtr, data, 0, structSize)
        Marshal.FreeHGlobal(StrucPtr)

        If Is64Bit Then
            compRetcode = ampPrepMicr64_DLL(pWSrc, pWdest, data)
        Else
            compRetcode = ampPrepMicr32_DLL(pWSrc, pWdest, data)
        End If

        If compRetcode <> 0 Then
            Return compRetcode
        End If

        Dim allocations As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
        PrepInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampPrepInfo)), ampPrepInfo)
        allocations.Free()

        Return compRetcode

    End Function
    ''' <summary>
    ''' Edge-based preparation from pWSrc into pWdest that round-trips both PrepInfo and the ampQUAD
    ''' pVirtualCoord, and reports a glyph count, a glyph box and four strength values through ByRef
    ''' outputs.
    ''' </summary>
    Public Shared Function ampSobelEdgePrepEx(ByRef pWSrc As IntPtr, ByRef pWdest As IntPtr, ByRef PrepInfo As ampPrepInfo,
                                            nImageType As Integer, ByRef pVirtualCoord As ampQUAD,
                                            nMinDx As Integer, nMinDy As Integer,
                                            nMinGlyphs As Integer, nTypeGlyphs As Integer,
                                            ByRef pnFoundGlyphs As Integer,
                                            ByRef pnGlyphX As Integer,
                                            ByRef pnGlyphY As Integer,
                                            ByRef pnGlyphDX As Integer,
                                            ByRef pnGlyphDY As Integer,
                                            ByRef pnStrengthLeftOut As Integer,
                                            ByRef pnStrengthRightOut As Integer,
                                            ByRef pnStrengthTopOut As Integer,
                                            ByRef pnStrengthBottomOut As Integer) As Integer
        Dim compRetcode As Integer
        Dim structSize As Integer
        Dim StrucPtr As IntPtr
        Dim pdata() As Byte
        Dim qstructSize As Integer
        Dim qStrucPtr As IntPtr
        Dim qdata() As Byte
        ' Outputs are gathered in zero-initialised locals and copied to the caller only after a 0
        ' return, so on failure every ByRef output keeps the value the caller passed in.
        Dim nFoundGlyphs As Int32 = 0
        Dim nGlyphX As Int32 = 0
        Dim nGlyphY As Int32 = 0
        Dim nGlyphDX As Int32 = 0
        Dim nGlyphDY As Int32 = 0
        Dim nStrengthLeftOut As Int32 = 0
        Dim nStrengthRightOut As Int32 = 0
        Dim nStrengthTopOut As Int32 = 0
        Dim nStrengthBottomOut As Int32 = 0

        'copy data into unmanaged memory
        structSize = Marshal.SizeOf(Of ampPrepInfo)(PrepInfo)
        StrucPtr = Marshal.AllocHGlobal(structSize)
        pdata = New Byte(structSize - 1) {}
        Marshal.StructureToPtr(Of ampPrepInfo)(PrepInfo, StrucPtr, False)
        Marshal.Copy(StrucPtr, pdata, 0, structSize)
        Marshal.FreeHGlobal(StrucPtr)
        'copy data into unmanaged memory
        qstructSize = Marshal.SizeOf(Of ampQUAD)(pVirtualCoord)
        qStrucPtr = Marshal.AllocHGlobal(qstructSize)
        qdata = New Byte(qstructSize - 1) {}
        Marshal.StructureToPtr(Of ampQUAD)(pVirtualCoord, qStrucPtr, False)
        Marshal.Copy(qStrucPtr, qdata, 0, qstructSize)
        Marshal.FreeHGlobal(qStrucPtr)

        'call native library procedure
        If Is64Bit Then
            compRetcode = ampSobelEdgePrepEx64_DLL(pWSrc, pWdest, pdata, nImageType, qdata, nMinDx, nMinDy,
                                                 nMinGlyphs, nTypeGlyphs,
                                                 nFoundGlyphs, nGlyphX, nGlyphY, nGlyphDX, nGlyphDY,
                                                 nStrengthLeftOut, nStrengthRightOut, nStrengthTopOut, nStrengthBottomOut)
        Else
            compRetcode = ampSobelEdgePrepEx32_DLL(pWSrc, pWdest, pdata, nImageType, qdata, nMinDx, nMinDy,
                                                 nMinGlyphs, nTypeGlyphs,
                                                 nFoundGlyphs, nGlyphX, nGlyphY, nGlyphDX, nGlyphDY,
                                                 nStrengthLeftOut, nStrengthRightOut, nStrengthTopOut, nStrengthBottomOut)
        End If
        'convert return buffer to managed data type
        If compRetcode <> 0 Then
            Return compRetcode
        End If
        ' Both arrays are rebuilt only after success; the early return above leaves PrepInfo and
        ' pVirtualCoord exactly as passed.
        Dim allocations As GCHandle = GCHandle.Alloc(pdata, GCHandleType.Pinned)
        PrepInfo = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampPrepInfo)), ampPrepInfo)
        allocations.Free()
        allocations = GCHandle.Alloc(qdata, GCHandleType.Pinned)
        pVirtualCoord = DirectCast(Marshal.PtrToStructure(allocations.AddrOfPinnedObject(), GetType(ampQUAD)), ampQUAD)
        allocations.Free()
        ' Hand each native output to the matching caller parameter, in the same order they were
        ' passed to the export.
        pnFoundGlyphs = nFoundGlyphs
        pnGlyphX = nGlyphX
        pnGlyphY = nGlyphY
        pnGlyphDX = nGlyphDX
        pnGlyphDY = nGlyphDY
        pnStrengthLeftOut = nStrengthLeftOut
        pnStrengthRightOut = nStrengthRightOut
        pnStrengthTopOut = nStrengthTopOut
        pnStrengthBottomOut = nStrengthBottomOut

        Return compRetcode
    End Function
    ''' <summary>
    ''' Passes the handle to the native free export and returns its code; there is no Try, so
    ''' interop exceptions reach the caller.
    ''' </summary>
    Public Shared Function ampFreeImage(ByRef pWdest As IntPtr) As Integer
        If Is64Bit Then
            Return ampFreeImage64_DLL(pWdest)
        Else
            Return ampFreeImage32_DLL(pWdest)
        End If
    End Function
    ''' <summary>
    ''' Fetches a name string and four version parts from the native library, turning any exception
    ''' into a return code instead of letting it propagate.
    ''' </summary>
    Public Shared Function ampGetFileVersion(ByRef szName As String, ByRef nMajor1 As Integer, ByRef nMajor2 As Integer, ByRef nMinor1 As Integer, ByRef nMinor2 As Integer) As Integer

        Dim compRetCode As Integer

        ' Zero-initialised so that, if the native call throws before writing, the caller gets 0
        ' for every part alongside AMPLIB_WRAPPER_EXCEPTION.
        Dim iMajor1 As Integer = 0
        Dim iMajor2 As Integer = 0
        Dim iMinor1 As Integer = 0
        Dim iMinor2 As Integer = 0
        'allocate unmanaged memory for string of variable length
        Dim szbuff As IntPtr = Marshal.AllocHGlobal(1000)
        ' The name buffer is a fixed 1000-byte HGlobal block, read as an ANSI string up to its
        ' first null.
        Try
            If Is64Bit Then
                compRetCode = ampGetFileVersion64_DLL(szbuff, iMajor1, iMajor2, iMinor1, iMinor2)
            Else
                compRetCode = ampGetFileVersion32_DLL(szbuff, iMajor1, iMajor2, iMinor1, iMinor2)
            End If

            szName = Marshal.PtrToStringAnsi(szbuff)

        Catch ex As Exception
            ' Any exception from the call, such as a missing DLL or entry point, becomes
            ' AMPLIB_WRAPPER_EXCEPTION with an empty name.
            compRetCode = AMPLIB_WRAPPER_EXCEPTION
            szName = ""
        End Try
        nMajor1 = iMajor1
        nMajor2 = iMajor2
        nMinor1 = iMinor1
        nMinor2 = iMinor2

        ' Freed after the Try, and reached on both paths because the Catch handles every exception
        ' type.
        Marshal.FreeHGlobal(szbuff)

        Return compRetCode

    End Function
    ''' <summary>
    ''' Returns the expiration value and packs the per-entry flags of an ampLICENSEINFO into one
    ''' integer bitmask.
    ''' </summary>
    Public Shared Function ampGetLicenseInfo(ByRef ExpDate As Integer, ByRef licdata As Integer) As Integer

        Dim compRetCode As Integer
        compRetCode = 0

        Dim tmp As UInt32
        tmp = 0
        Dim iExpirationDate As Integer = 0
        ' The structure is prepared with its own Initialize and ZeroMemory before the native call
        ' fills it.
        Dim li As ampLICENSEINFO = New ampLICENSEINFO
        li.Initialize()
        li.ZeroMemory()

        Try
            If Is64Bit Then
                compRetCode = ampGetLicenseInfo64_DLL(iExpirationDate, li)
            Else
                compRetCode = ampGetLicenseInfo32_DLL(iExpirationDate, li)
            End If
        Catch ex As Exception
            compRetCode = AMPLIB_WRAPPER_EXCEPTION
        End Try

        ' ExpDate and licdata are set even after a caught exception; ExpDate is then 0 if the call
        ' threw before writing it.
        ExpDate = iExpirationDate
        tmp = 0
        Dim val As UInt32
        val = 1
        ' Bit i of the mask is set when LicData(i) is positive, for i from 0 up to the value of
        ' ampERR_TIFFOPEN, because val doubles each pass and so equals 2^i; for example
        ' LicData(0)=1, LicData(1)=0, LicData(2)=5 gives 1 + 4 = 5.
        For i As Integer = 0 To ampERR_TIFFOPEN
            If li.LicData(i) > 0 Then
                tmp += val
            End If
            ' Doubling stops at the last index, where val is set to 0 instead, since no later bit
            ' is read.
            If i < ampERR_TIFFOPEN Then
                val = CUInt(val * 2)
            Else
                val = 0
            End If
        Next

        ' The unsigned mask is converted to Integer for the caller.
        licdata = CInt(tmp)

        Return compRetCode

    End Function

    ''' <summary>
    ''' Passes a trace state and string to the native trace export, turning interop exceptions into
    ''' AMPLIB_WRAPPER_EXCEPTION.
    ''' </summary>
    Public Shared Function ampTraceEnable(ByRef state As Integer, ByRef mStr As String) As Integer

        Dim compRetCode As Integer = 0

        Try
            If Is64Bit Then
                compRetCode = ampTraceEnable64_DLL(state, mStr)
            Else
                compRetCode = ampTraceEnable32_DLL(state, mStr)
            End If
        Catch ex As Exception
            compRetCode = AMPLIB_WRAPPER_EXCEPTION
        End Try
        Return compRetCode

    End Function
    ''' <summary>
    ''' Sends a message string to the native trace export; unlike ampTraceEnable it has no Try, so
    ''' interop exceptions reach the caller.
    ''' </summary>
    Public Shared Sub ampTraceVB(ByRef mStr As String)

        If Is64Bit Then
            ampTraceVB64_DLL(mStr)
        Else
            ampTraceVB32_DLL(mStr)
        End If

    End Sub

    'image load and store
    Public Shared Function ampCreateWorkImage(ByRef pWorkImage As IntPtr, ByRef MaxWidth As Integer, ByRef MaxHeight As Integer) As Integer
        ' Creates a work image handle in pWorkImage with the given maximum width and height
        ' through the native export, and passes its code back unchanged.
        Dim compRetcode As Integer
        If Is64Bit Then
            compRetcode = ampCreateWorkImage64_DLL(pWorkImage, MaxWidth, MaxHeight)
        Else
            compRetcode = ampCreateWorkImage32_DLL(pWorkImage, MaxWidth, MaxHeight)
        End If
        Return compRetcode
    End Function
    ''' <summary>
    ''' Gray counterpart of ampCreateWorkImage with the same arguments and the same pass-through of
    ''' the return code.
    ''' </summary>
    Public Shared Function ampCreateGrayWorkImage(ByRef pWorkImage As IntPtr, ByRef MaxWidth As Integer, ByRef MaxHeight As Integer) As Integer
        Dim compRetcode As Integer
        If Is64Bit Then
            compRetcode = ampCreateGrayWorkImage64_DLL(pWorkImage, MaxWidth, MaxHeight)
        Else
            compRetcode = ampCreateGrayWorkImage32_DLL(pWorkImage, MaxWidth, MaxHeight)
        End If
        Return compRetcode
    End Function
    ''' <summary>
    ''' Loads a file into the work image, passing file name, option string, type string and image
    ''' number straight through with no checks here.
    ''' </summary>
    Public Shared Function ampLoadImage(ByRef pWorkImage As IntPtr, ByRef FileName As String, ByRef szOpts As String, ByRef szCtype As String, ByRef imgnum As Integer) As Integer
        Dim compRetcode As Integer
        If Is64Bit Then
            compRetcode = ampLoadImage64_DLL(pWorkImage, FileName, szOpts, szCtype, imgnum)
        Else
            compRetcode = ampLoadImage32_DLL(pWorkImage, FileName, szOpts, szCtype, imgnum)
        End If
        Return compRetcode
    End Function

    'Image from buffer
    Public Shared Function ampLoadImageBuffer(ByRef pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal nIndex As Integer, ByRef pbyBuffer As IntPtr, ByVal nBufferSize As Integer) As Integer

        ' Loads from an unmanaged buffer the caller owns; only the pointer and nBufferSize reach
        ' the native side, so the size must describe the bytes at pbyBuffer.
        Dim cret As Integer
        If Is64Bit Then
            cret = ampLoadImageBuffer64_DLL(pWorkImage, szOpts, szCtype, nIndex, pbyBuffer, nBufferSize)
        Else
            cret = ampLoadImageBuffer32_DLL(pWorkImage, szOpts, szCtype, nIndex, pbyBuffer, nBufferSize)
        End If

        Return cret

    End Function
    ''' <summary>
    ''' Managed-array variant that also passes a license byte array; both arrays go to the native
    ''' export as they are, and nBufferSize is passed separately without being checked here, so the
    ''' caller keeps it within buffer.Length.
    ''' </summary>
    Public Shared Function ampLoadImageBufferExXip(ByRef pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal nIndex As Integer, ByVal buffer() As Byte, ByVal nBufferSize As Integer, license() As Byte) As Integer

        Dim cret As Integer
        If Is64Bit Then
            cret = ampLoadImageBufferExXip64_DLL(pWorkImage, szOpts, szCtype, nIndex, buffer, nBufferSize, license)
        Else
            cret = ampLoadImageBufferExXip32_DLL(pWorkImage, szOpts, szCtype, nIndex, buffer, nBufferSize, license)
        End If

        Return cret

    End Function

End Class
