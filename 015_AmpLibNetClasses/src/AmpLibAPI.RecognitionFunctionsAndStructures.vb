' Wraps native check-recognition, image and licensing entry points as shared functions of
' AmpLibAPI, and declares the structures those entry points exchange. Each wrapper tests Is64Bit,
' calls the matching 64-bit or 32-bit entry point with its arguments unchanged, and returns that
' call's result. Two wrappers do extra marshalling: coupon detection goes through two 200-byte
' unmanaged buffers and copies a clamped length into caller arrays, and image quality copies its
' structure into unmanaged memory and back. The two security wrappers pick a five-argument or a
' seven-argument entry point depending on whether primaryFolder is supplied. Structures with array
' fields get their arrays from Initialize, which must run before ZeroMemory or any marshalling.
Imports System.Runtime.InteropServices

Partial Public Class AmpLibAPI

    ''' <summary>
    ''' Passes the source and destination image pointers by value and the three ampMICRINFO records
    ''' by reference, so whatever the entry point leaves in those records reaches the caller's
    ''' variables.
    ''' </summary>
    Public Shared Function ampVoteIrdRepair(ByVal pwSource As IntPtr, ByVal pwDest As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO) As Integer
        Dim ret As Integer
        ' Every wrapper in this class uses the same dispatch: the 64-bit-named entry point when
        ' Is64Bit is true, the 32-bit-named one otherwise, with the result returned unchanged.
        If Is64Bit Then
            ret = ampVoteIrdRepair64_DLL(pwSource, pwDest, pMicrPInfo, pMicrPHInfo, pMicrPRInfo)
        Else
            ret = ampVoteIrdRepair32_DLL(pwSource, pwDest, pMicrPInfo, pMicrPHInfo, pMicrPRInfo)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Takes the same arguments in the same order as ampVoteIrdRepair, so callers can switch
    ''' between the two without rearranging arguments; only the entry point differs.
    ''' </summary>
    Public Shared Function ampVoteIrdRetry(ByVal pwSource As IntPtr, ByVal pwDest As IntPtr, ByRef pMicrPInfo As ampMICRINFO, ByRef pMicrPHInfo As ampMICRINFO, ByRef pMicrPRInfo As ampMICRINFO) As Integer
        Dim ret As Integer
        If Is64Bit Then
            ret = ampVoteIrdRetry64_DLL(pwSource, pwDest, pMicrPInfo, pMicrPHInfo, pMicrPRInfo)
        Else
            ret = ampVoteIrdRetry32_DLL(pwSource, pwDest, pMicrPInfo, pMicrPHInfo, pMicrPRInfo)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The four region integers are ByRef, so values written into them by the entry point reach the
    ''' caller's variables; pampMI and pCarInfo are forwarded by reference in the same way.
    ''' </summary>
    Public Shared Function ampReadMicrRemit(ByVal pWorkImage As IntPtr, ByRef pampMI As ampMICRINFO, ByRef pCarInfo As ampCARINFO, ByRef pXRoi As Integer, ByRef pYRoi As Integer, ByRef pDXRoi As Integer, ByRef pDYRoi As Integer) As Integer
        Dim ret As Integer
        If Is64Bit Then
            ret = ampReadMicrRemit64_DLL(pWorkImage, pampMI, pCarInfo, pXRoi, pYRoi, pDXRoi, pDYRoi)
        Else
            ret = ampReadMicrRemit32_DLL(pWorkImage, pampMI, pCarInfo, pXRoi, pYRoi, pDXRoi, pDYRoi)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same as ampReadMicrRemit with nRetry added by value between pCarInfo and the region
    ''' integers; argument order matters because it is forwarded positionally.
    ''' </summary>
    Public Shared Function ampReadMicrRemitEx(ByVal pWorkImage As IntPtr, ByRef pampMI As ampMICRINFO, ByRef pCarInfo As ampCARINFO, ByVal nRetry As Integer, ByRef pXRoi As Integer, ByRef pYRoi As Integer, ByRef pDXRoi As Integer, ByRef pDYRoi As Integer) As Integer
        Dim ret As Integer
        If Is64Bit Then
            ret = ampReadMicrRemitEx64_DLL(pWorkImage, pampMI, pCarInfo, nRetry, pXRoi, pYRoi, pDXRoi, pDYRoi)
        Else
            ret = ampReadMicrRemitEx32_DLL(pWorkImage, pampMI, pCarInfo, nRetry, pXRoi, pYRoi, pDXRoi, pDYRoi)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' nStyle goes in by value; pRedactInfo and nRedactCount are ByRef, so the caller sees whatever
    ''' the entry point leaves in them.
    ''' </summary>
    Public Shared Function ampReadMicrAutoRedact(ByVal pWorkImage As IntPtr, ByRef pampMI As ampMICRINFO, ByRef pRedactInfo As ampREDACTINFO, ByVal nStyle As Integer, ByRef nRedactCount As Integer) As Integer
        Dim ret As Integer
        If Is64Bit Then
            ret = ampReadMicrAutoRedact64_DLL(pWorkImage, pampMI, pRedactInfo, nStyle, nRedactCount)
        Else
            ret = ampReadMicrAutoRedact32_DLL(pWorkImage, pampMI, pRedactInfo, nStyle, nRedactCount)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Takes only the work image pointer and returns the entry point's integer result without
    ''' checking it.
    ''' </summary>
    Public Shared Function ampForceToChangePoint(ByVal pWorkImage As IntPtr) As Integer
        Dim ret As Integer
        If Is64Bit Then
            ret = ampForceToChangePoint64_DLL(pWorkImage)
        Else
            ret = ampForceToChangePoint32_DLL(pWorkImage)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Both folder strings are forwarded as given, with no null or empty check, and the entry
    ''' point's result is returned as is.
    ''' </summary>
    Public Shared Function ampRefreshLicense(ByVal primaryFolder As String, ByVal secondaryFolder As String)
        Dim ret
        If Is64Bit Then
            ret = ampRefreshLicense64_DLL(primaryFolder, secondaryFolder)
        Else
            ret = ampRefreshLicense32_DLL(primaryFolder, secondaryFolder)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The optional folders default to empty strings, so a call that passes only the first five
    ''' arguments takes the five-argument branch.
    ''' </summary>
    Public Shared Function ampSecurityEnableAppsFile(ByVal fileName As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInt32, ByVal dwP2 As UInt32, Optional ByVal primaryFolder As String = "", Optional ByVal secondaryFolder As String = "") As Integer
        Dim ret As Integer = Nothing
        ' The choice depends only on primaryFolder. For example, primaryFolder "" or Nothing
        ' selects the five-argument call and drops secondaryFolder, while a non-empty
        ' primaryFolder selects the seven-argument call even when secondaryFolder is empty.
        If System.String.IsNullOrEmpty(primaryFolder) Then
            ' Old legacy function.
            If Is64Bit Then
                ret = ampSecurityEnableAppsFile64_DLL(fileName, ProdNum, UserDefName, dwP1, dwP2)
            Else
                ret = ampSecurityEnableAppsFile32_DLL(fileName, ProdNum, UserDefName, dwP1, dwP2)
            End If
        Else
            ' Takes the same first five arguments plus both folders, in that order, matching the
            ' parameter order of this wrapper.
            If Is64Bit Then
                ret = ampSecurityEnableAppsFile202064_DLL(fileName, ProdNum, UserDefName, dwP1, dwP2, primaryFolder, secondaryFolder)
            Else
                ret = ampSecurityEnableAppsFile202032_DLL(fileName, ProdNum, UserDefName, dwP1, dwP2, primaryFolder, secondaryFolder)
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same branching as ampSecurityEnableAppsFile, except the first argument is a folder name
    ''' rather than a file name and the entry points are the Wc ones.
    ''' </summary>
    Public Shared Function ampSecurityEnableAppsFileWc(ByVal foldername As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal dwP1 As UInt32, ByVal dwP2 As UInt32, Optional ByVal primaryFolder As String = "", Optional ByVal secondaryFolder As String = "") As Integer
        Dim ret As Integer = Nothing
        ' An empty or Nothing primaryFolder selects the five-argument entry point; any other value
        ' selects the seven-argument one.
        If System.String.IsNullOrEmpty(primaryFolder) Then
            ' Old legacy function.
            If Is64Bit Then
                ret = ampSecurityEnableAppsFileWc64_DLL(foldername, ProdNum, UserDefName, dwP1, dwP2)
            Else
                ret = ampSecurityEnableAppsFileWc32_DLL(foldername, ProdNum, UserDefName, dwP1, dwP2)
            End If
        Else
            If Is64Bit Then
                ret = ampSecurityEnableAppsFileWc202064_DLL(foldername, ProdNum, UserDefName, dwP1, dwP2, primaryFolder, secondaryFolder)
            Else
                ret = ampSecurityEnableAppsFileWc202032_DLL(foldername, ProdNum, UserDefName, dwP1, dwP2, primaryFolder, secondaryFolder)
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' All six arguments go by value, so this wrapper returns nothing except the entry point's
    ''' integer result; the width and height are Doubles, so fractional inch sizes reach the entry
    ''' point unchanged.
    ''' </summary>
    Public Shared Function ampThresholdImage(ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal nDestRes As Integer, ByVal dblInchesWidth As Double, ByVal dblInchesHeight As Double, ByVal nType As Integer) As Integer
        Dim ret As Integer
        If Is64Bit Then
            ret = ampThresholdImage64_DLL(pWorkImage, pDestImage, nDestRes, dblInchesWidth, dblInchesHeight, nType)
        Else
            ret = ampThresholdImage32_DLL(pWorkImage, pDestImage, nDestRes, dblInchesWidth, dblInchesHeight, nType)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Both records are ByRef, so pInput and pOutput can be the caller's own variables; the wrapper
    ''' does not copy or inspect either one.
    ''' </summary>
    Public Shared Function ampParseMicr(ByRef pInput As ampMICRINFO, ByRef pOutput As ampMICRINFO) As Integer
        Dim ret As Integer
        If Is64Bit Then
            ret = ampParseMicr64_DLL(pInput, pOutput)
        Else
            ret = ampParseMicr32_DLL(pInput, pOutput)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Takes no arguments; only the integer result of the selected entry point comes back.
    ''' </summary>
    Public Shared Function ampCheckDLLThreadAttach() As Integer
        Dim ret As Integer
        If Is64Bit Then
            ret = ampCheckDLLThreadAttach64_DLL()
        Else
            ret = ampCheckDLLThreadAttach32_DLL()
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Unlike the plain wrappers, the two field-result arrays are not handed to the entry point
    ''' directly. It writes into two unmanaged buffers, and up to pnLengthField1 and pnLengthField2
    ''' bytes are then copied into pbyFieldResults1 and pbyFieldResults2, starting at index 0.
    ''' </summary>
    Public Shared Function ampDetectCoupon(ByVal pFrontImage As IntPtr, ByVal pBackImage As IntPtr, ByVal nForceResolution As Integer, ByVal nFieldsCount As Integer, ByRef pnDetected As Integer, ByRef pnRotated180 As Integer, ByRef pnSide As Integer, ByVal nFieldType1 As Integer, ByVal dwSymbologyMask1 As Integer, ByVal bChecksum1 As Integer, ByVal nMinLength1 As Integer, ByVal nMaxLength1 As Integer, ByVal nFieldType2 As Integer, ByVal dwSymbologyMask2 As Integer, ByVal bCheckSum2 As Integer, ByVal nMinLength2 As Integer, ByVal nMaxLength2 As Integer, ByRef pnLengthField1 As Integer, ByRef pnLengthField2 As Integer, ByRef pbyFieldResults1() As Byte, ByRef pbyFieldResults2() As Byte, ByRef pnDx1 As Integer, ByRef pnDy1 As Integer, ByRef pnX1 As Integer, ByRef pnY1 As Integer, ByRef pnDx2 As Integer, ByRef pnDy2 As Integer, ByRef pnX2 As Integer, ByRef pnY2 As Integer) As Integer

        Dim ret As Integer = 0
        Dim allocatedByteCount As Integer = 0
        Dim copyLength As Integer = 0
        ' Both buffers are allocated before the call whatever nFieldsCount is, so a one-field call
        ' still receives a second buffer to write into.
        Dim pbyFieldResults1ptr As IntPtr = Marshal.AllocHGlobal(200)
        Dim pbyFieldResults2ptr As IntPtr = Marshal.AllocHGlobal(200)

        ' The unmanaged buffer pointers stand in for the two result arrays; every other argument
        ' goes through in the caller's order, and the ByRef integers come back through the
        ' caller's variables.
        If Is64Bit Then
            ret = ampDetectCoupon64_DLL(pFrontImage, pBackImage, nForceResolution, nFieldsCount, pnDetected, pnRotated180, pnSide, nFieldType1, dwSymbologyMask1, bChecksum1, nMinLength1, nMaxLength1, nFieldType2, dwSymbologyMask2, bCheckSum2, nMinLength2, nMaxLength2, pnLengthField1, pnLengthField2, pbyFieldResults1ptr, pbyFieldResults2ptr, pnDx1, pnDy1, pnX1, pnY1, pnDx2, pnDy2, pnX2, pnY2)
        Else
            ret = ampDetectCoupon32_DLL(pFrontImage, pBackImage, nForceResolution, nFieldsCount, pnDetected, pnRotated180, pnSide, nFieldType1, dwSymbologyMask1, bChecksum1, nMinLength1, nMaxLength1, nFieldType2, dwSymbologyMask2, bCheckSum2, nMinLength2, nMaxLength2, pnLengthField1, pnLengthField2, pbyFieldResults1ptr, pbyFieldResults2ptr, pnDx1, pnDy1, pnX1, pnY1, pnDx2, pnDy2, pnX2, pnY2)
        End If

        ' Must stay equal to the size passed to AllocHGlobal above, since it is the only cap on
        ' how many bytes are read back from each buffer.
        allocatedByteCount = 200 ' Allocated byte count.
        copyLength = pnLengthField1
        ' The reported length is capped at the buffer size. For example, pnLengthField1 = 250
        ' copies 200 bytes, while pnLengthField1 = 12 copies 12.
        If copyLength > allocatedByteCount Then copyLength = allocatedByteCount
        ' Marshal.Copy throws if the caller's array is shorter than copyLength, or if the length
        ' is negative, so callers should pass arrays of at least 200 bytes.
        Marshal.Copy(pbyFieldResults1ptr, pbyFieldResults1, 0, copyLength)
        copyLength = pnLengthField2
        If copyLength > allocatedByteCount Then copyLength = allocatedByteCount
        Marshal.Copy(pbyFieldResults2ptr, pbyFieldResults2, 0, copyLength)

        ' The buffers are released only after both copies, and the copied arrays do not refer to
        ' them, so freeing here leaves the caller's data intact.
        Marshal.FreeHGlobal(pbyFieldResults1ptr)
        Marshal.FreeHGlobal(pbyFieldResults2ptr)

        Return ret
    End Function

    ''' <summary>
    ''' pW is declared ByRef here, while the image pointers in the other wrappers are ByVal. It and
    ''' params are forwarded by reference, so changes the entry point makes to either reach the
    ''' caller.
    ''' </summary>
    Public Shared Function ampGetRunsInfo(ByRef pW As IntPtr, ByRef params As ampRUNSINFO) As Integer
        Dim ret As Integer
        If Is64Bit Then
            ret = ampGetRunsInfo64_DLL(pW, params)
        Else
            ret = ampGetRunsInfo32_DLL(pW, params)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The structure is not passed directly. It is copied into a block of unmanaged memory, the
    ''' entry point receives that block's address, and the block is read back into pQInfo
    ''' afterwards, so the caller sees the entry point's writes.
    ''' </summary>
    Public Shared Function ampCheckImageQuality(ByVal pWorkImage As IntPtr, ByRef pQInfo As ampQUALITYINFO) As Integer
        Dim ret As Integer
        Dim pInfo As IntPtr
        ' Marshal.SizeOf gives the unmanaged size of the structure, so the block is large enough
        ' for StructureToPtr to write the whole layout.
        pInfo = Marshal.AllocHGlobal(Marshal.SizeOf(pQInfo))
        ' fDeleteOld is False because the block is freshly allocated and holds no earlier
        ' structure whose contents would need releasing.
        Marshal.StructureToPtr(pQInfo, pInfo, False)
        If Is64Bit Then
            ret = ampCheckImageQuality64_DLL(pWorkImage, pInfo)
        Else
            ret = ampCheckImageQuality32_DLL(pWorkImage, pInfo)
        End If

        ' Read back before freeing, since the structure values exist only in that block until this
        ' copy.
        pQInfo = Marshal.PtrToStructure(pInfo, GetType(ampQUALITYINFO))
        ' Freed on the success path once the copy-back is done; clearing pInfo afterwards only
        ' resets the local variable.
        Marshal.FreeHGlobal(pInfo)
        pInfo = Nothing
        Return ret
    End Function

#Region "structures"

    ''' <summary>
    ''' An opaque block of Int32 values marshalled inline; this code reads none of its elements, and
    ''' Initialize only allocates the hiddenprivate array.
    ''' </summary>
    Public Structure WORKIMAGE
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=304)>
        Public hiddenprivate() As Int32
        Public Sub Initialize()
            ReDim hiddenprivate(304)
        End Sub
    End Structure

    ' Low level MICR info structure.
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampMICRINFO

        ' These fields are output.
        Public lastchar As Integer

        ''' <summary>
        ''' Each array field's length in the native layout comes from its SizeConst, so changing a
        ''' SizeConst or reordering fields shifts every later field offset. Initialize must create
        ''' each array with that many elements.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)>
        Public resultchar() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)>
        Public bestchar() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)>
        Public percent() As Integer

        ' These fields are input.
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public infile() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public outfile() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public translator() As Byte

        ''' <summary>
        ''' The Do flags come before the Done flags in sequence, and sequential layout means this
        ''' order fixes the offsets of all later fields.
        ''' </summary>
        Public Dorepair As Integer
        Public Do180 As Integer

        Public DoneRepair As Integer
        Public Done180 As Integer

        Public iFilter As Integer
        Public Resolution As Integer

        Public Code As Integer
        Public NoBlanks As Integer

        ' Translation parameters.
        Public UseTranslator As Integer
        Public NoRules As Integer

        Public Rules As Integer
        Public MinCon As Integer
        ''' <summary>
        ''' Holds 100 Integers inline, the same count as resultchar, bestchar and percent.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)>
        Public char_x() As Integer

        ' Output fields.
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public route() As Byte

        ''' <summary>
        ''' account is 21 bytes while route, check, amount and epc are 20 each, so these five arrays
        ''' take 101 bytes. Under sequential layout, padding follows before the Integer
        ''' DoImageRepair.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=21)>
        Public account() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public check() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public amount() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public epc() As Byte

        ' Input fields
        Public DoImageRepair As Integer
        Public MaxTime As Integer

        Public StartTime As Integer
        Public Spare1 As Integer
        ''' <summary>
        ''' The only Double in this structure, and its last field; the structure's default packing
        ''' decides the padding placed before it.
        ''' </summary>
        Public Skew As Double

        ''' <summary>
        ''' ReDim n makes n + 1 elements, so ReDim resultchar(99) gives the 100 elements the
        ''' SizeConst declares, and ReDim account(20) gives 21.
        ''' </summary>
        Public Sub Initialize()
            ReDim resultchar(99)
            ReDim bestchar(99)
            ReDim percent(99)
            ReDim infile(255)
            ReDim outfile(255)
            ReDim translator(255)
            ReDim char_x(99)
            ReDim route(19)
            ReDim account(20)
            ReDim check(19)
            ReDim amount(19)
            ReDim epc(19)
        End Sub
        ''' <summary>
        ''' Clears every field in place and keeps the arrays, so Initialize must run first, because
        ''' Array.Clear throws ArgumentNullException on an array that is still Nothing.
        ''' </summary>
        Public Sub ZeroMemory()
            lastchar = 0
            Array.Clear(resultchar, 0, resultchar.Length)
            Array.Clear(bestchar, 0, bestchar.Length)
            Array.Clear(percent, 0, percent.Length)
            Array.Clear(infile, 0, infile.Length)
            Array.Clear(outfile, 0, outfile.Length)
            Array.Clear(translator, 0, translator.Length)
            Dorepair = 0
            Do180 = 0
            DoneRepair = 0
            Done180 = 0
            iFilter = 0
            Resolution = 0
            Code = 0
            NoBlanks = 0
            UseTranslator = 0
            NoRules = 0
            Rules = 0
            MinCon = 0
            Array.Clear(char_x, 0, char_x.Length)
            Array.Clear(route, 0, route.Length)
            Array.Clear(account, 0, account.Length)
            Array.Clear(check, 0, check.Length)
            Array.Clear(amount, 0, amount.Length)
            Array.Clear(epc, 0, epc.Length)
            DoImageRepair = 0
            MaxTime = 0
            StartTime = 0
            Spare1 = 0
            Skew = 0
        End Sub
    End Structure

    ' OCR info structure.
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto, Pack:=4)>
    Public Structure ampOCRINFO

        ' These fields are output.
        Public lastchar As Integer

        ''' <summary>
        ''' This structure declares Pack:=4, unlike the others here, and widens the result arrays to
        ''' 256 entries, so it cannot be used in place of ampMICRINFO.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public resultchar() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public bestchar() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public percent() As Integer

        ' These fields are input.
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public translator() As Byte

        ''' <summary>
        ''' These two Integers are placed ahead of the Dorepair flags, so the offsets of the shared
        ''' fields differ from those in ampMICRINFO.
        ''' </summary>
        Public Singleline As Integer
        Public PassCount As Integer

        Public Dorepair As Integer
        Public Do180 As Integer

        Public DoneRepair As Integer
        Public Done180 As Integer

        Public iFilter As Integer
        Public Resolution As Integer

        Public Code As Integer
        Public NoBlanks As Integer

        ' Translation parameters.
        Public UseTranslator As Integer
        Public NoRules As Integer

        Public Rules As Integer
        Public MinCon As Integer

        ''' <summary>
        ''' Four parallel 256-entry arrays; entry i of char_x, char_y, char_dx and char_dy belong
        ''' together.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public char_x() As Integer

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public char_y() As Integer

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public char_dx() As Integer

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public char_dy() As Integer

        ' Output fields.
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public route() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=21)>
        Public account() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public check() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public amount() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public epc() As Byte

        ' Input fields
        Public MaxTime As Integer
        Public StartTime As Integer
        ''' <summary>
        ''' Roi is followed by two offsets and an X, Y, DX, DY rectangle, all plain Integers
        ''' marshalled in this order.
        ''' </summary>
        Public Roi As Integer
        Public RoiTopOffset As Integer
        Public RoiLeftOffset As Integer
        Public RoiX As Integer
        Public RoiY As Integer
        Public RoiDX As Integer
        Public RoiDY As Integer

        ''' <summary>
        ''' Sizes each array with ReDim n, giving n + 1 elements. This structure has no ZeroMemory,
        ''' so resetting it means calling Initialize again or clearing the fields by hand.
        ''' </summary>
        Public Sub Initialize()
            ReDim resultchar(255)
            ReDim bestchar(255)
            ReDim percent(255)
            ReDim translator(255)
            ReDim char_x(255)
            ReDim char_y(255)
            ReDim char_dx(255)
            ReDim char_dy(255)
            ReDim route(19)
            ReDim account(220)
            ReDim check(19)
            ReDim amount(19)
            ReDim epc(19)
        End Sub
    End Structure

    ''' <summary>
    ''' Has no array fields, so it needs no Initialize; SkewDetected is a Single, unlike the Double
    ''' Skew in ampMICRINFO.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampPrepInfo
        Public BlackEdges As Integer
        Public SkewDetected As Single
        Public Rotate As Integer
        Public Resolution As Integer

        Public Sub ZeroMemory()
            BlackEdges = 0
            SkewDetected = 0
            Rotate = 0
            Resolution = 0
        End Sub
    End Structure

    ''' <summary>
    ''' szFront and szBack are fixed 256-byte inline buffers; Initialize gives them the matching 256
    ''' elements.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampScanCheckInfo
        Public nScanParam As Integer
        Public dwPSTimeOut As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public szFront() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
        Public szBack() As Byte

        Public dwMICRTimeOut As Integer
        ''' <summary>
        ''' An IntPtr is 4 bytes in a 32-bit process and 8 in a 64-bit one, so this structure's
        ''' unmanaged size depends on the process bitness.
        ''' </summary>
        Public hWndFront As IntPtr
        Public Sub Initialize()
            ReDim szFront(255)
            ReDim szBack(255)
        End Sub
    End Structure

    ''' <summary>
    ''' Starts with two Integers and three byte arrays of 20, 20 and 25 bytes, followed by status
    ''' Integers and the origin and size of the check image.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampCameraRes

        Public MICROK As Integer
        Public MICRCONF As Integer

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public AUXONUS() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public ROUTE() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=25)>
        Public ONUS() As Byte

        Public IMAGESOK As Integer
        Public IMG2DARK As Integer
        Public IMG2LIGHT As Integer
        Public IMGNOTSIZE As Integer
        Public IMGTOOLOWRESOLUTION As Integer
        Public REARMISSING As Integer
        Public FRONTMISSING As Integer
        Public ORIGINX As Integer
        Public ORIGINY As Integer
        Public CHECKWIDTH As Integer
        Public CHECKHEIGHT As Integer

        ''' <summary>
        ''' ReDim 19 and 24 give 20 and 25 elements, matching the SizeConst values; ZeroMemory below
        ''' needs these arrays to exist.
        ''' </summary>
        Public Sub Initialize()
            ReDim AUXONUS(19)
            ReDim ROUTE(19)
            ReDim ONUS(24)
        End Sub
        Public Sub ZeroMemory()
            MICROK = 0
            MICRCONF = 0
            Array.Clear(AUXONUS, 0, AUXONUS.Length)
            Array.Clear(ROUTE, 0, ROUTE.Length)
            Array.Clear(ONUS, 0, ONUS.Length)
            IMAGESOK = 0
            IMG2DARK = 0
            IMG2LIGHT = 0
            IMGNOTSIZE = 0
            IMGTOOLOWRESOLUTION = 0
            REARMISSING = 0
            FRONTMISSING = 0
            ORIGINX = 0
            ORIGINY = 0
            CHECKWIDTH = 0
            CHECKHEIGHT = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Repeats every field of ampCameraRes in the same order and then appends orientation, two
    ''' resolutions and five spare Integers, so its size differs and the two are not
    ''' interchangeable.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampCameraRes2

        Public MICROK As Integer
        Public MICRCONF As Integer

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public AUXONUS() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public ROUTE() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=25)>
        Public ONUS() As Byte

        Public IMAGESOK As Integer
        Public IMG2DARK As Integer
        Public IMG2LIGHT As Integer
        Public IMGNOTSIZE As Integer
        Public IMGTOOLOWRESOLUTION As Integer
        Public REARMISSING As Integer
        Public FRONTMISSING As Integer
        Public ORIGINX As Integer
        Public ORIGINY As Integer
        Public CHECKWIDTH As Integer
        Public CHECKHEIGHT As Integer
        ''' <summary>
        ''' The appended Integers all follow CHECKHEIGHT, so the offsets of the shared fields match
        ''' ampCameraRes.
        ''' </summary>
        Public ORIENTATION As Integer
        Public nResX As Integer
        Public nResY As Integer
        Public nSpare4 As Integer
        Public nSpare5 As Integer
        Public nSpare6 As Integer
        Public nSpare7 As Integer
        Public nSpare8 As Integer

        Public Sub Initialize()
            ReDim AUXONUS(19)
            ReDim ROUTE(19)
            ReDim ONUS(24)
        End Sub
        Public Sub ZeroMemory()
            MICROK = 0
            MICRCONF = 0
            Array.Clear(AUXONUS, 0, AUXONUS.Length)
            Array.Clear(ROUTE, 0, ROUTE.Length)
            Array.Clear(ONUS, 0, ONUS.Length)
            IMAGESOK = 0
            IMG2DARK = 0
            IMG2LIGHT = 0
            IMGNOTSIZE = 0
            IMGTOOLOWRESOLUTION = 0
            REARMISSING = 0
            FRONTMISSING = 0
            ORIGINX = 0
            ORIGINY = 0
            CHECKWIDTH = 0
            CHECKHEIGHT = 0
            ORIENTATION = 0
            nResX = 0
            nResY = 0
            nSpare4 = 0
            nSpare5 = 0
            nSpare6 = 0
            nSpare7 = 0
            nSpare8 = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Holds the estimated DPI and four rectangles, each given as X, Y, DX, DY, for the MICR,
    ''' amount, date and check-number regions; all but the MICR region also carry a confidence
    ''' value.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampCARINFO
        Public nRegionVersion As Integer

        Public nSearchOrder As Integer

        Public nEstDPI As Integer

        Public nMicrXRoi As Integer
        Public nMicrYRoi As Integer
        Public nMicrDXRoi As Integer
        Public nMicrDYRoi As Integer

        Public nCarXRoi As Integer
        Public nCarYRoi As Integer
        Public nCarDXRoi As Integer
        Public nCarDYRoi As Integer
        Public nCarConfidence As Integer

        Public nDateXRoi As Integer
        Public nDateYRoi As Integer
        Public nDateDXRoi As Integer
        Public nDateDYRoi As Integer
        Public nDateConfidence As Integer

        Public nCheckNoXRoi As Integer
        Public nCheckNoYRoi As Integer
        Public nCheckNoDXRoi As Integer
        Public nCheckNoDYRoi As Integer
        Public nCheckNoConfidence As Integer

        ''' <summary>
        ''' Six 64-byte text buffers come in primary and alternate pairs, followed by a 128-byte
        ''' spare area, all inline in the structure.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public szAmount() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public szAltAmount() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public szDate() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public szAltDate() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public szCheckNumber() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public szAltCheckNumber() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=128)>
        Public szSpare() As Byte
        ''' <summary>
        ''' ReDim 63 and 127 give the 64 and 128 elements declared by SizeConst.
        ''' </summary>
        Public Sub Initialize()
            ReDim szAmount(63)
            ReDim szAltAmount(63)
            ReDim szDate(63)
            ReDim szAltDate(63)
            ReDim szCheckNumber(63)
            ReDim szAltCheckNumber(63)
            ReDim szSpare(127)
        End Sub
        Public Sub ZeroMemory()
            nRegionVersion = 0
            nSearchOrder = 0
            nEstDPI = 0
            nMicrXRoi = 0
            nMicrYRoi = 0
            nMicrDXRoi = 0
            nMicrDYRoi = 0
            nCarXRoi = 0
            nCarYRoi = 0
            nCarDXRoi = 0
            nCarDYRoi = 0
            nCarConfidence = 0
            nDateXRoi = 0
            nDateYRoi = 0
            nDateDXRoi = 0
            nDateDYRoi = 0
            nDateConfidence = 0
            nCheckNoXRoi = 0
            nCheckNoYRoi = 0
            nCheckNoDXRoi = 0
            nCheckNoDYRoi = 0
            nCheckNoConfidence = 0
            Array.Clear(szAmount, 0, szAmount.Length)
            Array.Clear(szAltAmount, 0, szAltAmount.Length)
            Array.Clear(szDate, 0, szDate.Length)
            Array.Clear(szAltDate, 0, szAltDate.Length)
            Array.Clear(szCheckNumber, 0, szCheckNumber.Length)
            Array.Clear(szAltCheckNumber, 0, szAltCheckNumber.Length)
            Array.Clear(szSpare, 0, szSpare.Length)
        End Sub
    End Structure

    ''' <summary>
    ''' Contains only Integers, so it needs no Initialize and ZeroMemory works on a freshly declared
    ''' value. The payer, payee and signature regions each follow the X, Y, DX, DY plus confidence
    ''' pattern of ampCARINFO.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampREDACTINFO
        Public nEngineVersion As Integer

        Public nInputStyle As Integer
        Public nCheckStyle As Integer
        Public nEstDPI As Integer
        Public nPayerRegionCount As Integer
        Public nPayeeRegionCount As Integer
        Public nMicrXRoi As Integer
        Public nMicrYRoi As Integer
        Public nMicrDXRoi As Integer
        Public nMicrDYRoi As Integer
        Public nPayerXRoi As Integer
        Public nPayerYRoi As Integer
        Public nPayerDXRoi As Integer
        Public nPayerDYRoi As Integer
        Public nPayerConfidence As Integer
        Public nPayeeXRoi As Integer
        Public nPayeeYRoi As Integer
        Public nPayeeDXRoi As Integer
        Public nPayeeDYRoi As Integer
        Public nPayeeConfidence As Integer
        Public nSignatureXRoi As Integer
        Public nSignatureYRoi As Integer
        Public nSignatureDXRoi As Integer
        Public nSignatureDYRoi As Integer
        Public nSignatureConfidence As Integer

        Public Sub ZeroMemory()
            nEngineVersion = 0
            nInputStyle = 0
            nCheckStyle = 0
            nEstDPI = 0
            nPayerRegionCount = 0
            nPayeeRegionCount = 0
            nMicrXRoi = 0
            nMicrYRoi = 0
            nMicrDXRoi = 0
            nMicrDYRoi = 0
            nPayerXRoi = 0
            nPayerYRoi = 0
            nPayerDXRoi = 0
            nPayerDYRoi = 0
            nPayerConfidence = 0
            nPayeeXRoi = 0
            nPayeeYRoi = 0
            nPayeeDXRoi = 0
            nPayeeDYRoi = 0
            nPayeeConfidence = 0
            nSignatureXRoi = 0
            nSignatureYRoi = 0
            nSignatureDXRoi = 0
            nSignatureDYRoi = 0
            nSignatureConfidence = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Thirty-two Integers, 128 bytes, held inline; Initialize must run before ZeroMemory or any
    ''' marshalling of this structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampLICENSEINFO
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public LicData() As Integer
        Public Sub Initialize()
            ReDim LicData(31)
        End Sub
        Public Sub ZeroMemory()
            Array.Clear(LicData, 0, LicData.Length)
        End Sub
    End Structure

    ''' <summary>
    ''' Four Integers with no arrays, so a declared value can be passed to ampGetRunsInfo without
    ''' Initialize; ZeroMemory resets all four.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampRUNSINFO
        Public nMinWidth As Integer
        Public nMaxWidth As Integer
        Public nTotalBlackPixels As Integer
        Public nTotalBlackRuns As Integer
        Public Sub ZeroMemory()
            nMinWidth = 0
            nMaxWidth = 0
            nTotalBlackPixels = 0
            nTotalBlackRuns = 0
        End Sub
    End Structure

#End Region ' Structures

End Class
