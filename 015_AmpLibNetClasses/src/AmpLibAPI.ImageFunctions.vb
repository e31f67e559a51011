Imports System.Runtime.InteropServices

Partial Public Class AmpLibAPI

  ' DIB Image Functions

  ' ****************************************************************************
  '
  ' FUNCTION:   ampLoadDIBSectionHandle
  '
  ' PURPOSE:    given a memory address of a bitmap move the bitmap into the work
  '               image in ampLib.
  '
  ' PARAMS:     pWorkImage  -   IN/OUT address of work image
  '             HBitmap     -   IN address of bitmap to load from
  '             nStyle      -   IN/OUT image style
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampLoadDIBSectionHandle(ByRef pWorkImage As IntPtr, ByRef HBitmap As IntPtr, nStyle As Integer, nThreshold As Integer) As Integer

    ' Every wrapper picks the export that matches the bitness of the process. A process cannot
    ' load a native DLL of the other bitness, so only one of the two branches can ever run in a
    ' given process.
    If Is64Bit Then
      Return (ampLoadDIBSectionHandle64_DLL(pWorkImage, HBitmap, nStyle, nThreshold))
    Else
      Return (ampLoadDIBSectionHandle32_DLL(pWorkImage, HBitmap, nStyle, nThreshold))
    End If

  End Function


  ' File I/O Functions

  ' ****************************************************************************
  '
  ' FUNCTION:   ampCountImages
  '
  ' PURPOSE:    Returns a count of images found in a file.
  '             Files may be TIFF or PDF and may contain multiple images.
  '
  ' PARAMS:     FileName     -   IN image FileName for count
  '             szOpts       -   IN implicit io mode options (Read the external doc)
  '             szCtype      -   IN image format name (Read the external doc)
  '             nImageCount  -   OUT reference to place image count in
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampCountImages(ByRef FileName As String, ByRef szOpts As String, ByRef szCtype As String, ByRef nImageCount As Integer) As Integer


    If Is64Bit Then
      Return (ampCountImages64_DLL(FileName, szOpts, szCtype, nImageCount))
    Else
      Return (ampCountImages32_DLL(FileName, szOpts, szCtype, nImageCount))
    End If


  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:   ampFreeAllImages
  '
  ' PURPOSE:    Releases all internal images and resets these AmpLib functions.
  '
  ' PARAMS:     none.
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampFreeAllImages() As Integer

    If Is64Bit Then
      Return (ampFreeAllImages64_DLL())
    Else
      Return (ampFreeAllImages32_DLL())
    End If

  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:   ampSaveImage
  '
  ' PURPOSE:    Save the work image using the options (szOpts) specified
  '
  ' PARAMS:     pWorkImage        -   IN address of work image
  '             szFileName        -   IN output file name
  '             szOpts            -   IN implicit io mode options (see legend
  '                                    in applib.h near ampSetOptions)
  '             szCtype           -   IN image format name
  '             KDY               -   IN dithering index for xitol
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampSaveImage(ByRef pWorkImage As IntPtr, ByRef szFileName As String, ByRef szOpts As String, ByRef szCtype As String, ByRef KDY As Integer) As Integer

    If Is64Bit Then
      Return (ampSaveImage64_DLL(pWorkImage, szFileName, szOpts, szCtype, KDY))
    Else
      Return (ampSaveImage32_DLL(pWorkImage, szFileName, szOpts, szCtype, KDY))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampSaveImageEx
  '
  ' PURPOSE:    Extended capability to save the work image using the options (szOpts) specified
  '
  ' PARAMS:      pWorkImage IN address of work image
  '              szFileName IN output file name
  '              szOpts     IN implicit io mode options (see legend
  '             szCtype     IN image format name
  '             KDY         IN dithering index for xitol
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampSaveImageEx(ByRef pWorkImage As IntPtr, ByVal szFileName As String, ByVal szOpts As String, ByVal szCtype As String, ByVal KDY As Integer, ByVal nNoAscii As Integer) As Integer


    If Is64Bit Then
      Return (ampSaveImageEx64_DLL(pWorkImage, szFileName, szOpts, szCtype, KDY, nNoAscii))
    Else
      Return (ampSaveImageEx32_DLL(pWorkImage, szFileName, szOpts, szCtype, KDY, nNoAscii))
    End If


  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:   ampSaveImageBuffer
  '
  ' PURPOSE:    Save the work image using the options (szOpts) specified. This
  '             function is similar to ampSaveImage except that the output goes
  '             to a memory buffer instead of to a file.  Use ampGetOption with
  '             the string "ALLOCBUFSIZE" in order to determine the needed size
  '             of the output buffer parameter (pbyBuffer).
  '
  ' PARAMS:     pWorkImage         -   IN address of work image
  '             szOpts                 -   IN implicit io mode options (Read the external doc)
  '             szCtype                -   IN image format name (Read the external doc)
  '             KDY                    -   IN dithering index for xitol
  '             pByBuffer          -   IN output buffer for saved image file
  '             nBufferSize        -   IN output buffer size
  '             nBufferUsed        -   IN number of output buffer bytes used
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampSaveImageBuffer(ByRef pWorkImage As IntPtr, ByVal szOpts As String, ByVal szCtype As String, ByVal KDY As Integer, ByVal pbyBuffer As IntPtr, ByVal nBufferSize As Integer, ByRef nBufferUsed As Integer) As Integer

    ' The caller owns pbyBuffer. The wrapper neither allocates nor frees it, and the memory must
    ' span at least nBufferSize bytes. nBufferUsed carries back the byte count the native call
    ' reports.
    If Is64Bit Then
      Return (ampSaveImageBuffer64_DLL(pWorkImage, szOpts, szCtype, KDY, pbyBuffer, nBufferSize, nBufferUsed))
    Else
      Return (ampSaveImageBuffer32_DLL(pWorkImage, szOpts, szCtype, KDY, pbyBuffer, nBufferSize, nBufferUsed))
    End If

  End Function



  ' Barcode Access Functions *****************************
  ' internal functions called by ampReadBarCode
  '   ampReadBar
  '   ampGetBarCodeData

  ' ****************************************************************************
  '
  ' FUNCTION:   ampReadBar
  '
  ' PURPOSE:    Read a Barcode Object in the specified page of the work image
  '             into a download space. Information in this structure must be
  '             decoded via the data in BarcodeInfo structure information.
  '
  ' PARAMS:     pWorkImage     -   IN address of work image
  '             pBarArgs       -   IN pointer to ampBarArgs structure
  '             BarOutAddress  -   IN output buffer for barcode objects
  '             BufferAddress  -   IN download buffer for decoded barcode data
  '             pPage          -   IN pointer to ampBarPageInfo structure contains
  '                                barcod object information
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampReadBar(ByRef pWorkImage As IntPtr, ByRef pBarArgs As ampBarArgs, ByRef BarOutAddress As IntPtr, ByRef BufferAddress As IntPtr, ByRef pPage As ampBarPageInfo) As Integer

    If Is64Bit Then
      Return (ampReadBar64_DLL(pWorkImage, pBarArgs, BarOutAddress, BufferAddress, pPage))
    Else
      Return (ampReadBar32_DLL(pWorkImage, pBarArgs, BarOutAddress, BufferAddress, pPage))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampGetBarCodeData
  '
  ' PURPOSE:    Decode, and read a BarcodeObject in the specified page of the 
  '             work image into the the provided text buffer and put the results
  '             in the BarcodeInfo structure
  '
  ' PARAMS:     BarOutAddress   -   IN pointer to page of BarcodeObjects
  '             pPage           -   IN pointer to Page containing BarcodeObject 
  '             Number          -   IN index indicating which barcode 
  '                                     to read from Page
  '             state           -   reserved set to zero
  '             szAscii         -   OUT barcode value (the text buffer is
  '                                     4096 bytes)
  '             pBarCodeInfo    -   IN pointer to BarcodeInfo structure
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGetBarCodeData(ByRef BarOutAddress As IntPtr, ByRef pPage As ampBarPageInfo, ByRef Number As Integer, ByRef state As Integer, ByRef szAscii As String, ByRef pBarCodeInfo As ampBarCodeInfo) As Integer

    ' The native call writes a zero-terminated ANSI string into this block, so the decoded text
    ' plus its terminator must fit in 4096 bytes.
    Dim StrItemAddr As IntPtr = Marshal.AllocHGlobal(4096)
    Dim ret As Integer

    Try
      If Is64Bit Then
        ret = (ampGetBarCodeData64_DLL(BarOutAddress, pPage, Number, state, StrItemAddr, pBarCodeInfo))
      Else
        ret = (ampGetBarCodeData32_DLL(BarOutAddress, pPage, Number, state, StrItemAddr, pBarCodeInfo))
      End If
    Catch ex As Exception
      ret = AMPLIB_WRAPPER_EXCEPTION
      Marshal.WriteByte(StrItemAddr, 0)
    End Try

    ' The text is copied out before the block is freed, and it ends at the first zero byte. The
    ' free always runs, so the block never outlives this call.
    szAscii = Marshal.PtrToStringAnsi(StrItemAddr)
    Marshal.FreeHGlobal(StrItemAddr)

    Return ret

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampReadBarCode
  '
  ' PURPOSE:    Reads all barcodes in the work image to get their
  '             information and values.
  '
  ' PARAMS:     IN pWorkImage   pointer to working image
  '             IN pBarArgs     pointer to barcode specifications
  '             IN pBarPageInfo count of barcodes read
  '             IN pBarCodeInfo pointer to information about the barcodes
  '             IN pnReturnCodes pointer to return codes for each read
  '             IN pstrBarValues   pointer to the strings that represent the result of the barcodes
  '             
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampReadBarCode(ByRef pWorkImage As IntPtr,
                                        ByRef pBarArgs As ampBarArgs,
                                        ByRef pBarPageInfo As ampBarPageInfo,
                                        ByRef pBarCodeInfo As ampBarCodeInfo,
                                        ByRef pnReturnCodes() As Integer,
                                        ByRef pstrBarValues() As String) As Integer

    Dim stro As String = ""               ' holds the returned barcode data
    ' barops only sizes the allocation below through Marshal.SizeOf of one ampBarOut; its contents
    ' are never read or passed to the native library.
    Dim barops(1) As ampBarOut            ' used as "LP" in the reference
    Dim hBarOuts As IntPtr
    Dim bar_OutAddress As IntPtr
    Dim hBarLoc As IntPtr
    Dim lcpBarLoc As IntPtr
    Dim ret As Integer
    Dim i As Integer
    ' hglobal is never assigned, so both GlobalAlloc calls below pass flags 0 (GMEM_FIXED). For
    ' fixed memory the handle is already the block address, and GlobalLock returns that same
    ' address.
    Dim hglobal As Integer

    'Allocate buffer to hold the return from the read
    '   which may be up to 200 barcodes
    hBarOuts = GlobalAlloc(hglobal, (200 * Marshal.SizeOf(barops(1))))
    ' GlobalAlloc returns a zero handle on failure. The wrapper reports both allocation failures
    ' as 1, before any native barcode call is made.
    If (hBarOuts = 0) Then
      Return (1)
    End If

    'Allocate memory for the barcode data
    hBarLoc = GlobalAlloc(hglobal, 4096)
    ' Only hBarOuts exists at this point, so it is the only block released before returning.
    If (hBarLoc = 0) Then
      'Error occurred so free previous buffer before exiting
      GlobalUnlock(hBarOuts)
      GlobalFree(hBarOuts)
      Return (1)
    End If

    ' Lock the handles to get the address for the c functions
    lcpBarLoc = GlobalLock(hBarLoc)
    ' Both blocks stay locked for the whole read and decode loop. The native calls write through
    ' these addresses, so every exit path below unlocks each block before freeing it.
    bar_OutAddress = GlobalLock(hBarOuts)

    ' This calls ampReadBar
    ret = (ampReadBar(pWorkImage, pBarArgs, bar_OutAddress, lcpBarLoc, pBarPageInfo))
    ' A nonzero Integer is True here. The native error code is returned unchanged, and
    ' pstrBarValues and pnReturnCodes are left as the caller passed them.
    If (ret) Then
      GlobalUnlock(hBarLoc)
      GlobalUnlock(hBarOuts)
      GlobalFree(hBarLoc)
      GlobalFree(hBarOuts)
      Return (ret)
    End If

    ' Process the results and return the data
    Dim totalbarsread As Integer
    ' ampReadBar fills pBarPageInfo through its ByRef argument. BarsRead is the only count used to
    ' size and walk the results, and the caller sees the updated page info.
    totalbarsread = pBarPageInfo.BarsRead

    ' Check for no bars
    If (totalbarsread = 0) Then
      GlobalUnlock(hBarLoc)
      GlobalUnlock(hBarOuts)
      GlobalFree(hBarLoc)
      GlobalFree(hBarOuts)
      Return (0)
    End If

    ' Dim up the returned data information
    ReDim pstrBarValues(totalbarsread - 1)
    ReDim pnReturnCodes(totalbarsread - 1)

    ' Loop through all of the bars and put the values in  the return code and values
    For i = 0 To CInt(totalbarsread - 1)
      ' The native index is passed as i + 1, so barcode numbers on the native side run from 1 to
      ' BarsRead while the result arrays start at 0. pBarCodeInfo is overwritten on each pass, so
      ' after the loop it describes only the last barcode.
      ret = ampGetBarCodeData(bar_OutAddress, pBarPageInfo, i + 1, 0, stro, pBarCodeInfo)
      pnReturnCodes(i) = ret
      ' A failed decode still gets a slot: an empty string plus its own error code, so the arrays
      ' stay aligned with the native barcode order.
      If (ret) Then
        pstrBarValues(i) = ""
      Else
        ' Left keeps the first TextLen characters of the decoded text. If TextLen is longer than
        ' the string, the whole string is kept, and a negative TextLen throws.
        pstrBarValues(i) = Left(stro, pBarCodeInfo.TextLen)
      End If

    Next

    GlobalUnlock(hBarLoc)
    GlobalUnlock(hBarOuts)
    GlobalFree(hBarLoc)
    GlobalFree(hBarOuts)
    ' ret here is the code from the last barcode decoded, not an overall result. Failures of
    ' earlier barcodes show up only in pnReturnCodes.
    Return (ret)

  End Function

  ' Filter Functions

  ' ****************************************************************************
  '
  ' FUNCTION:   ampFilterImage
  '
  ' PURPOSE:    executes the registered filter function specified, with the specified
  '             subcode and threshold parameters passed from Winapps.exe.
  '             Filters can be private or may have an interface to winapps.exe
  '             buttons, menu entries, etc.to allow access to functions in the tool
  '             box or other filter library.
  '
  '             This function is provided override the filter name and subcode
  '             passed internally.  Filters may change the filter name and
  '             subcode for recursive calls to ampFilterImage.
  ' PARAMS:      pWorkImage  -   IN address of work image
  '             pDestImage  -   IN/OUT address of resulting image
  '             FilterName  -   IN filtername string. If NULL pointer (or len 0) uses
  '                                internally set filtername.
  '             szSubcode   -   IN subcode char *
  '             threshold   -   IN subcode parameter integer
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:      see applib16.c functions  ampFilterImage() and ampFilterFuncList()
  '
  ' ****************************************************************************
  Public Shared Function ampFilterImage(ByRef pWorkImage As IntPtr, ByRef pDestImage As IntPtr, ByRef szFilterName As String, ByRef szSubcode As String, ByRef threshold As Integer) As Integer

    If Is64Bit Then
      Return (ampFilterImage64_DLL(pWorkImage, pDestImage, szFilterName, szSubcode, threshold))
    Else
      Return (ampFilterImage32_DLL(pWorkImage, pDestImage, szFilterName, szSubcode, threshold))
    End If

  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:   ampConvertImage
  '
  ' PURPOSE:      Convert the image to:
  '                 1)frominterlaced to interlaced g4 grp4fax or g31d-hermite(mr)
  '                 2)byte grey to binary (1 bpp) using nmode =  1-atkinson
  '                                                              2-simple threshold
  '                                                              3-ordered dither(cell)
  '             The interlaced code is more central here than before. frag. is
  '             only for hermite binary.
  '
  ' PARAMS:     pSrcImage   -   IN address of the original (source) image
  '             pDestImage  -   IN address of the resulting (destination) image
  '             nStyle      -   IN destination image style
  '             nMode       -   IN processing mode for conversion with threshold
  '                                 1)atkinson   2)simple threshold 3)cell dither
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampConvertImage(ByRef pSrcImage As IntPtr, ByRef pDestImage As IntPtr, ByRef nStyle As Integer, ByRef nMode As Integer) As Integer

    If Is64Bit Then
      Return (ampConvertImage64_DLL(pSrcImage, pDestImage, nStyle, nMode))
    Else
      Return (ampConvertImage32_DLL(pSrcImage, pDestImage, nStyle, nMode))
    End If


  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampDynamicThreshold
  '
  ' PURPOSE:    to create a more robust algorithm in order to get the most
  '             accuracy and the least error in conversion.
  '
  ' PARAMS:     IN pSrcImage Source Image
  '             IN pDestImage Destination Image
  '             IN dblPCS PCS value of 1.00-2.00
  '             IN nAbsBlackThresh Absolute Black Threshold to insure background
  '                        is at least this threshold for all areas of the image
  '             IN nHisto Defines if you want a histo normally pass a 1
  '             IN nLowPass Defines if you want to do a lowpass normally 1 (true)
  '
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampDynamicThreshold(ByVal pSrcImage As IntPtr,
                                             ByVal pDestImage As IntPtr,
                                             dblPCS As Double,
                                             nAbsBlackThresh As Integer,
                                             nHisto As Integer,
                                             nLowPass As Integer) As Integer

    ' pSrcImage and pDestImage are passed by value here, unlike most wrappers in this class, so
    ' the native call cannot replace the caller's destination pointer.
    If Is64Bit Then
      Return (ampDynamicThreshold64_DLL(pSrcImage, pDestImage, dblPCS, nAbsBlackThresh, nHisto, nLowPass))
    Else
      Return (ampDynamicThreshold32_DLL(pSrcImage, pDestImage, dblPCS, nAbsBlackThresh, nHisto, nLowPass))
    End If

  End Function

  ' Image Display Functions

  ' ****************************************************************************
  '
  ' FUNCTION:     ampCopyImage
  '
  ' PURPOSE:      Create a new image of the same type and contents as an old one
  '
  ' PARAMS:       IN pWorkImage Pointer to Source Image
  '               IN/OUT pDestImage Pointer to Destination Image
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampCopyImage(ByRef pWorkImage As IntPtr, ByRef pDestImage As IntPtr) As Integer

    If Is64Bit Then
      Return (ampCopyImage64_DLL(pWorkImage, pDestImage))
    Else
      Return (ampCopyImage32_DLL(pWorkImage, pDestImage))
    End If


  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampCreateImageAlias
  '
  ' PURPOSE:    given an image allocates a structure and points to the same image
  '             data thus an alias image, and return it for access through win api
  '             (win16.dll)
  '
  ' PARAMS:     pWorkImage  -   IN address of work image
  '             pDestImage  -   IN/OUT address of a pointer to a imageSTRUCT
  '                               in the master (win16 real) address space.
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampCreateImageAlias(ByRef pWorkImage As IntPtr, ByRef pDestImage As IntPtr) As Integer

    If Is64Bit Then
      Return (ampCreateImageAlias64_DLL(pWorkImage, pDestImage))
    Else
      Return (ampCreateImageAlias32_DLL(pWorkImage, pDestImage))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampSetImageMetrics
  '
  ' PURPOSE:    Reset the metrics of the image to their original values if the
  '             image is a scaled DIB
  '
  ' PARAMS:     pWorkImage  -   IN address of work image
  '             dx          -   IN horizontal pixel resolution
  '             dy          -   IN vertical pixel resolution
  '             ix          -   IN horizontal pixel cycle factor (reserved - set to 1)
  '             iy          -   IN vertical pixel cycle factor (reserved - set to 1)
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampSetImageMetrics(ByRef pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer) As Integer
    If Is64Bit Then
      Return (ampSetImageMetrics64_DLL(pWorkImage, dx, dy, ix, iy))
    Else
      Return (ampSetImageMetrics32_DLL(pWorkImage, dx, dy, ix, iy))
    End If

  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:     ampAnnotateImage
  '
  ' PURPOSE:      to call the annotate filter with the proper filename and subcode
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               pszData     -   IN data to be annotated. (may be multiline).
  '               pszFont     -   IN font options (size-point size float,
  '                                   style-b-bold only or console/courier font).
  '               pszOPts     -   IN border and alignment options for annotated
  '                                   data (see image.c)
  '               annotateROI -   IN max ROI to be annotated starting from upper
  '                                   left corner and annotating down (right and
  '                                   up justified)
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampAnnotateImage(ByRef pWorkImage As IntPtr,
                                          ByRef pszData As String,
                                          ByRef pszFont As String,
                                          ByRef pszOpts As String,
                                          ByRef annotateROI As ampRECT) As Integer

    If Is64Bit Then
      Return (ampAnnotateImage64_DLL(pWorkImage, pszData, pszFont, pszOpts, annotateROI))
    Else
      Return (ampAnnotateImage32_DLL(pWorkImage, pszData, pszFont, pszOpts, annotateROI))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampSaveClipboard
  '
  ' PURPOSE:      Put the work image in the windows clipboard.
  '
  ' PARAMS:       pWorkImage      -   IN address of work image
  '               hwnd            -   IN window handle
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampSaveClipboard(ByRef pWorkImage As IntPtr, ByRef hwnd As IntPtr) As Integer

    If Is64Bit Then
      Return (ampSaveClipboard64_DLL(pWorkImage, hwnd))
    Else
      Return (ampSaveClipboard32_DLL(pWorkImage, hwnd))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampLoadClipboard
  '
  ' PURPOSE:      Get the bitmap work image from the windows clipboard.
  '
  ' PARAMS:       IN/OUT pWorkImage      -   IN/OUT address of work image
  '               IN hwnd                -   IN window handle
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampLoadClipboard(ByRef pWorkImage As IntPtr, ByRef hwnd As IntPtr) As Integer

    If Is64Bit Then
      Return (ampLoadClipboard64_DLL(pWorkImage, hwnd))
    Else
      Return (ampLoadClipboard32_DLL(pWorkImage, hwnd))
    End If

  End Function

  ' Image Access Functions

  ' ****************************************************************************
  '
  ' FUNCTION:     ampGetImageBlock
  '
  ' PURPOSE:      get a (header backed up) block of raw image data; valid only
  '               for 1bpp final storage style images
  '
  ' PARAMS:       IN pWorkImage   - pointer to the source pWorkImage:
  '               IN dx           - pitch (dword multiple) of width
  '               IN dy           - height of region
  '               IN x            - left real pixel coord. of block
  '               IN y            - top real pixel coord. of block
  '               IN idata        - pointer to the raw data
  '               RETURN CODE     - nonzero means done or error
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGetImageBlock(ByRef pW As IntPtr,
                                          ByVal dx As Integer,
                                          ByVal dy As Integer,
                                          ByVal x As Integer,
                                          ByVal y As Integer,
                                          ByVal idata As IntPtr) As Object

    ' The native integer result is returned boxed in an Object, so callers convert it before
    ' testing it. idata is caller-owned memory; the wrapper neither allocates it nor checks its
    ' size against dx and dy.
    If Is64Bit Then
      Return (ampGetImageBlock64_DLL(pW, dx, dy, x, y, idata))
    Else
      Return (ampGetImageBlock32_DLL(pW, dx, dy, x, y, idata))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampPutImageBlock
  '
  ' PURPOSE:      put a (header backed up) block of raw image data; valid only
  '               for 1bpp final storage style images
  '
  ' PARAMS:       IN pWorkImage   - pointer to the source pWorkImage:
  '               IN dx           - pitch (dword multiple) of width
  '               IN dy           - height of region
  '               IN x            - left real pixel coord. of block
  '               IN y            - top real pixel coord. of block
  '               IN idata        - pointer to the raw data
  '               RETURN CODE     - nonzero means done or error
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampPutImageBlock(ByRef pW As IntPtr,
                                          ByVal dx As Integer,
                                          ByVal dy As Integer,
                                          ByVal x As Integer,
                                          ByVal y As Integer,
                                          ByVal idata As Byte()) As Object

    ' The result comes back boxed in an Object, as in ampGetImageBlock. The block data is passed
    ' as a managed byte array, not as a raw pointer.
    If Is64Bit Then
      Return (ampPutImageBlock64_DLL(pW, dx, dy, x, y, idata))
    Else
      Return (ampPutImageBlock32_DLL(pW, dx, dy, x, y, idata))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampGrayGetImageBlock
  '
  ' PURPOSE:      get a (header backed up) block of raw mULTILEVEL image data;
  '               valid only for 1bpp, 4bpp, or 8bpp gray or color images
  '
  ' PARAMS:       IN pWorkImage   - pointer to the source pWorkImage:
  '               IN dx           - pitch (dword multiple) of width
  '               IN dy           - height of region
  '               IN x            - left real pixel coord. of block
  '               IN y            - top real pixel coord. of block
  '               IN idata        - pointer to the raw data
  '               RETURN CODE     - nonzero means done or error
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGrayGetImageBlock(ByRef pW As IntPtr,
                                          ByVal dx As Integer,
                                          ByVal dy As Integer,
                                          ByVal x As Integer,
                                          ByVal y As Integer,
                                          ByVal idata As IntPtr) As Object

    ' The result comes back boxed in an Object, and idata is caller-owned memory, as in
    ' ampGetImageBlock.
    If Is64Bit Then
      Return (ampGrayGetImageBlock64_DLL(pW, dx, dy, x, y, idata))
    Else
      Return (ampGrayGetImageBlock32_DLL(pW, dx, dy, x, y, idata))
    End If


  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:     ampGetImageMetrics
  '
  ' PURPOSE:      to obtain the data in the work image's ampWorkinfo header
  '               or, if necessary the work header
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               dx          -   OUT horizontal pixel count
  '               dy          -   OUT vertical pixel count
  '               ix          -   OUT horizontal pixel cycle factor (reserved)
  '               iy          -   OUT vertical pixel cycle factor (reserved)
  '               pitch       -   OUT number of image bytes per scan line
  '               height      -   OUT number of scan lines in image
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGetImageMetrics(ByRef pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer, ByRef pitch As Integer, ByRef height As Integer) As Integer

    If Is64Bit Then
      Return (ampGetImageMetrics64_DLL(pWorkImage, dx, dy, ix, iy, pitch, height))
    Else
      Return (ampGetImageMetrics32_DLL(pWorkImage, dx, dy, ix, iy, pitch, height))
    End If

  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:     ampGetImageMetricsEx
  '
  ' PURPOSE:      to obtain the data in the work image's ampWorkinfo header 
  '               or, if necessary the work header
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               dx          -   OUT horizontal pixel count
  '               dy          -   OUT vertical pixel count
  '               ix          -   OUT horizontal pixel cycle factor (reserved)
  '               iy          -   OUT vertical pixel cycle factor (reserved)
  '               pitch       -   OUT number of image bytes per scan line
  '               height      -   OUT number of scan lines in image
  '               gdx gdy         OUT grey image byte dimensions
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGetImageMetricsEx(ByRef pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer, ByRef pitch As Integer, ByRef height As Integer, ByRef gdx As Integer, ByRef gdy As Integer) As Integer

    If Is64Bit Then
      Return (ampGetImageMetricsEx64_DLL(pWorkImage, dx, dy, ix, iy, pitch, height, gdx, gdy))
    Else
      Return (ampGetImageMetricsEx32_DLL(pWorkImage, dx, dy, ix, iy, pitch, height, gdx, gdy))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampGetGrayImageMetrics
  '
  ' PURPOSE:      to obtain the data in the work image's ampWorkinfo header 
  '               or, if necessary, the work image header
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               dx          -   OUT horizontal pixel count
  '               dy          -   OUT vertical pixel count
  '               ix          -   OUT horizontal pixel cycle factor (reserved)
  '               iy          -   OUT vertical pixel cycle factor (reserved)
  '               pitch       -   OUT number of image bytes per scan line
  '               height      -   OUT number of scan lines in image
  '               bpp         -   OUT bits per pixel
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGetGrayImageMetrics(ByRef pWorkImage As IntPtr, ByRef dx As Integer, ByRef dy As Integer, ByRef ix As Integer, ByRef iy As Integer, ByRef pitch As Integer, ByRef height As Integer, ByRef bpp As Integer) As Integer

    If Is64Bit Then
      Return (ampGetGrayImageMetrics64_DLL(pWorkImage, dx, dy, ix, iy, pitch, height, bpp))
    Else
      Return (ampGetGrayImageMetrics32_DLL(pWorkImage, dx, dy, ix, iy, pitch, height, bpp))
    End If


  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampGetXYImageAddress
  '
  ' PURPOSE:      to obtain the address of the raw image data for a given point
  '               image or, if necessary the work header
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               pdwAddr     -   OUT pointer to the address of raw data
  '               X           -   IN left real pixel coord. of block
  '               Y           -   IN top real pixel coord. of block
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGetXYImageAddress(ByRef pWorkImage As IntPtr, ByRef pdwAddr As IntPtr, ByRef X As Integer, ByRef Y As Integer) As Integer

    If Is64Bit Then
      Return (ampGetXYImageAddress64_DLL(pWorkImage, pdwAddr, X, Y))
    Else
      Return (ampGetXYImageAddress32_DLL(pWorkImage, pdwAddr, X, Y))
    End If


  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampGetImageResolution
  '
  ' PURPOSE:      to obtain the resolution of the work image
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               Xres        -   OUT x or horizontal constant pixels per inch
  '               Yres        -   OUT y or vertical constant pixels per inch
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGetImageResolution(ByRef pWorkImage As IntPtr, ByRef Xres As Integer, ByRef Yres As Integer) As Integer

    If Is64Bit Then
      Return (ampGetImageResolution64_DLL(pWorkImage, Xres, Yres))
    Else
      Return (ampGetImageResolution32_DLL(pWorkImage, Xres, Yres))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampSetImageResolution
  '
  ' PURPOSE:      to set the resolution of the work image
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               Xres        -   IN x or horizontal constant pixels per inch
  '               Yres        -   IN y or vertical constant pixels per inch
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampSetImageResolution(ByRef pWorkImage As IntPtr, ByRef Xres As Integer, ByRef Yres As Integer) As Integer

    If Is64Bit Then
      Return (ampSetImageResolution64_DLL(pWorkImage, Xres, Yres))
    Else
      Return (ampSetImageResolution32_DLL(pWorkImage, Xres, Yres))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampGetMessageText
  '
  ' PURPOSE:    return the error message text corresponding to the error code
  '
  ' PARAMS:     n           -   IN error code
  '             szMsg       -   OUT error message text
  '
  ' RETURNS:    0 if success, else AMPLIB_WRAPPER_EXCEPTION
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGetMessageText(n As Integer, ByRef szMsg As String) As Object

    ' The message is read from a fixed 304-byte block, so the text plus its terminator must fit in
    ' 304 bytes.
    Dim StrItemAddr As IntPtr = Marshal.AllocHGlobal(304)
    Dim ret As Integer = 0

    Try
      If Is64Bit Then
        ' The native return value is discarded. The result of this function depends only on
        ' whether the call raised an exception.
        ampGetMessageText64_DLL(n, StrItemAddr)
      Else
        ampGetMessageText32_DLL(n, StrItemAddr)
      End If
    Catch ex As Exception
      ' An exception from the native call is turned into AMPLIB_WRAPPER_EXCEPTION instead of being
      ' passed on, and the block below is still read and freed.
      ret = AMPLIB_WRAPPER_EXCEPTION
      Marshal.WriteByte(StrItemAddr, 0)
    End Try

    szMsg = Marshal.PtrToStringAnsi(StrItemAddr)
    Marshal.FreeHGlobal(StrItemAddr)

    ' The result is an Integer boxed in an Object, so callers must convert it before comparing it
    ' with 0.
    Return ret

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampGrayProcesses
  '
  ' PURPOSE:    to process a grey image into the selected greyprocess
  '             Enhance/smoothing and threshold to a 1bpp Image
  '
  ' PARAMS:     pWorkImage     -   IN address of work image
  '             grayprocess    -   IN 1=threshold & smooth, 0=just threshold
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGrayProcesses(ByRef pWorkImage As IntPtr, ByRef grayprocess As Integer) As Integer

    If Is64Bit Then
      Return (ampGrayProcesses64_DLL(pWorkImage, grayprocess))
    Else
      Return (ampGrayProcesses32_DLL(pWorkImage, grayprocess))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampGreyImageProcess
  '
  ' PURPOSE:      loads the requested grey adapative process into the workimage's
  '               pointer to fsterror enhanceDetail fnc (fn pionter).
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               nStyle      -   IN output image style ID
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGreyImageProcess(ByRef pWorkImage As IntPtr, ByRef nStyle As Integer) As Integer

    If Is64Bit Then
      Return (ampGreyImageProcess64_DLL(pWorkImage, nStyle))
    Else
      Return (ampGreyImageProcess32_DLL(pWorkImage, nStyle))
    End If


  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampClearImage
  '
  ' PURPOSE:    CLEAR IMAGE DIB or to zero
  '             Grey image data should be done with a contrast call
  '             common closing subroutine for page and gray image clear calls
  ' PARAMS:     pWorkImage  -   IN address of work image
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampClearImage(ByRef pWorkImage As IntPtr) As Integer

    If Is64Bit Then
      Return (ampClearImage64_DLL(pWorkImage))
    Else
      Return (ampClearImage32_DLL(pWorkImage))
    End If


  End Function


  ' Scaling Functions

  ' ****************************************************************************
  '
  ' FUNCTION:     ampGrayAdaptiveThreshold
  '
  ' PURPOSE:      to call the windows adaptive antialiased thresholding
  '               function and filtering to produce 0-smooth 1-sharp thresholding
  '               on a gray workimage and store it in the work image or if
  '               necessary a gray pageimage (replacing it). The gray image
  '               is not damaged but becomes part of the accumulation buffers.
  '               (for windows vgaguidraw, quickscalegrayimage, and convertimage
  '                  after grayinterpolate and quickscale respectively)
  '
  ' PARAMS:       pWorkImage      -   IN address of work image
  '               nEnhanceDetail  -   IN integer filter dithering index
  '                                       0-smooth, 1-sharp
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGrayAdaptiveThreshold(ByRef pWorkImage As IntPtr, ByRef nEnhanceDetail As Integer) As Integer

    If Is64Bit Then
      Return (ampGrayAdaptiveThreshold64_DLL(pWorkImage, nEnhanceDetail))
    Else
      Return (ampGrayAdaptiveThreshold32_DLL(pWorkImage, nEnhanceDetail))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:      ampGrayInterpolate
  '
  ' PURPOSE:      to call the windows stretchblt function to expand a gray workimage
  '               and store it in a an expanded work image or if necessary a gray
  '               pageimage (replacing it). The gray image is not damaged but
  '               becomes part of the accumulation buffers.
  '               (for windows quickGraySCALEIMAGE orConvertImage())
  '               by a factor of two in both the x and y direction
  '
  ' PARAMS:      pWorkImage  -   IN address of work image
  '              pDestImage  -   IN/OUT pointer to the address of the memory alloc for gray dest.
  '
  ' RETURNS:     0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGrayInterpolate(ByRef pWorkImage As IntPtr, ByRef pDestImage As IntPtr) As Integer

    If Is64Bit Then
      Return (ampGrayInterpolate64_DLL(pWorkImage, pDestImage))
    Else
      Return (ampGrayInterpolate32_DLL(pWorkImage, pDestImage))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:      ampCreateScaledDIB
  '
  ' PURPOSE:       to create bitmap of workimage and scale to fit in rect window.
  '                linked to WSC of WINSCALEDIB in win32api.dll->herainfoflagmacro.c
  ' PARAMS:       IN pWorkImage workImage to make DIB from
  '               IN OUT pHandle Address of int to receive ptr to DIB into owners space
  '               IN Rectangle rectangle defining upper left dx,dy coords, nwidth and height
  '
  ' RETURNS:     0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampCreateScaledDIB(ByRef pWorkImage As IntPtr, ByRef pHandle As IntPtr, ByRef Rectangle As ampRECT) As Integer


    If Is64Bit Then
      Return (ampCreateScaledDIB64_DLL(pWorkImage, pHandle, Rectangle))
    Else
      Return (ampCreateScaledDIB32_DLL(pWorkImage, pHandle, Rectangle))
    End If


  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampScaleImage
  '
  ' PURPOSE:    Reduces or enlarges a binary image and performs an
  '             ampConvertImage from woutputstyle to fs to the destination
  '             pageimage using simple fractions as scale factors and the
  '             basic linear interpolation algorithm.
  '
  ' PARAMS:     pWorkImage  -   IN address of work image
  '             pDestImage  -   IN pointer to the destination pageimage
  '             threshold   -   IN threshold value 0 - 255
  '             x_in        -   IN original pxl multiple for scale factor
  '             x_out       -   IN resulting pxl multiple for scale factor
  '             y_in        -   IN original line multiple for scale factor
  '             y_out       -   IN resulting line multiple for scale factor
  '
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampScaleImage(ByRef pWorkImage As IntPtr, ByRef pDestImage As IntPtr, ByRef threshold As Integer, ByRef x_in As Integer, ByRef x_out As Integer, ByRef y_in As Integer, ByRef y_out As Integer) As Integer

    If Is64Bit Then
      Return (ampScaleImage64_DLL(pWorkImage, pDestImage, threshold, x_in, x_out, y_in, y_out))
    Else
      Return (ampScaleImage32_DLL(pWorkImage, pDestImage, threshold, x_in, x_out, y_in, y_out))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:   ampScaleWidthResolution
  '
  ' PURPOSE:    scales a grey image to a given width and resolution and
  '             dynamically thresholds to a binary image
  '
  ' PARAMS:     IN pSourceWorkImage   - Pointer to the source workImage
  '             IN pDestImage         - Pointer to theDestination Page image
  '             IN nXResolution       - x resolution of destination page
  '             IN nYResolution       - y resolution of destination page
  '             IN dblWidth           - Width of destionation in inches
  '
  ' RETURNS:    0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampScaleWidthResolution(ByRef pSourceWorkImage As IntPtr, ByRef pDestImage As IntPtr, ByVal nXResolution As Integer, ByVal nYResolution As Integer, ByVal dblWidth As Double) As Integer

    If Is64Bit Then
      Return (ampScaleWidthResolution64_DLL(pSourceWorkImage, pDestImage, nXResolution, nYResolution, dblWidth))
    Else
      Return (ampScaleWidthResolution32_DLL(pSourceWorkImage, pDestImage, nXResolution, nYResolution, dblWidth))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:      ampGrayMirrorImage
  '
  ' PURPOSE:      to create a mirror image (5 = left->right, 6 = top->bottom)
  '               of the grey workimage
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               axis        -   IN mirror axis
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGrayMirrorImage(ByRef pWorkImage As IntPtr, ByVal axis As Byte) As Integer
    If Is64Bit Then
      ' axis is passed as a single Byte, so only values 0 to 255 can reach the native call.
      Return (ampGrayMirrorImage64_DLL(pWorkImage, axis))
    Else
      Return (ampGrayMirrorImage32_DLL(pWorkImage, axis))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:      ampInvertImage
  '
  ' PURPOSE:      perform a negate/subtraction of the image (grey or page)
  '               conversion linear to MAX-CV, NOT and one's complement, grey
  '               inverse for now it is linear to MAX - CV or linear to 255 - cv
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampInvertImage(ByRef pWorkImage As IntPtr) As Integer

    If Is64Bit Then
      Return (ampInvertImage64_DLL(pWorkImage))
    Else
      Return (ampInvertImage32_DLL(pWorkImage))
    End If


  End Function

  'ampLib Wrapper Unique Functions (wampLib) -- Functions not native to ampLib

  ' ****************************************************************************
  '
  ' FUNCTION:     ampCreateColorWorkImage
  ' PURPOSE:      Given a work image, Check the metrics of the work
  '               image. If less than DTI1000, destroy it and re-create it.
  '               we also assume the- associated picture must have been lost--
  '               and appropriate following the work image with a picture w and
  '               return w/ nstyle(task specific form in calling module).
  '               2 restart options for minimal startup for a newly allocated
  '               image buffer are access a valid cachestore friendly cache
  '               file or do a scannerspecific function.
  ' PARAMS:       pWorkImage  -   IN/OUT pointer to address of workimage from geniilib
  '               MaxWidth    -   IN maximum column width (dx)of the image
  '               MaxHeight   -   IN maximum row height (dy) of the image
  '               NewParam    -   IN style parm of a working page of the image
  '
  ' RETURNS:      0 if success, else amplib error code or winxerror code
  '
  ' NOTES: Result is zero (successful) if the image returned has the desired
  '              scan style and/or enough in size.
  '
  '
  ' *******************************************************************************
  Public Shared Function ampCreateColorWorkImage(ByRef pWorkImage As IntPtr,
                                                 ByRef MaxWidth As Integer,
                                                 ByRef MaxHeight As Integer,
                                                 ByRef NewParam As Integer) As Integer

    If Is64Bit Then
      Return (ampCreateColorWorkImage64_DLL(pWorkImage, MaxWidth, MaxHeight, NewParam))
    Else
      Return (ampCreateColorWorkImage32_DLL(pWorkImage, MaxWidth, MaxHeight, NewParam))
    End If


  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampGetImageAddress
  '
  ' PURPOSE:     to obtain the address of the raw image data
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               pdwAddr     -   IN/OUT pointer to the address of raw data
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGetImageAddress(ByRef pWorkImage As IntPtr, ByRef pdwAddr As IntPtr) As Integer

    If Is64Bit Then
      Return (ampGetImageAddress64_DLL(pWorkImage, pdwAddr))
    Else
      Return (ampGetImageAddress32_DLL(pWorkImage, pdwAddr))
    End If


  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:     ampGrayQuickScaleImage
  '
  ' PURPOSE:      to call the windows stretchblt function to expand an image
  '               and store it in a duplicate (selectalloced) imagestruct or if
  '               necessary a page image (replacing it). Destination must have
  '               a pandgraphicscale
  '               by a factor of two in both the x and y direction
  '
  ' PARAMS:       pSrcImage            -   IN address of source image
  '               pDestImage           -   IN/OUT pointer to the address of a imagestruct in the masterspace
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGrayQuickScaleImage(ByRef pSrcImage As IntPtr, ByRef pDestImage As IntPtr) As Integer

    If Is64Bit Then
      Return (ampGrayQuickScaleImage64_DLL(pSrcImage, pDestImage))
    Else
      Return (ampGrayQuickScaleImage32_DLL(pSrcImage, pDestImage))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampLoadDIBHandle
  '
  ' PURPOSE:      given a global win32 address of a dib move the bitmap into the 
  '               work image in ampLib.IE move contiguous XOR and AND bits +header
  '               from global space handle and rearrange the header for 
  '               conformance with the work image. Free the DIB 
  '               export from win32api.dll.
  '
  ' PARAMS:       pWorkImage              -   IN/OUT pointer to work image
  '               HDIB                    -   IN/OUT pointer to the global address 
  '                                               of bitmap to load from
  '               lStyle                  -   IN/OUT image style
  '               lThreshold              -   IN dithering Threshold server array index
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampLoadDIBHandle(ByRef pWorkImage As IntPtr,
                                          ByRef HDIB As IntPtr,
                                          ByRef lStyle As Integer,
                                          ByRef lThreshold As Integer) As Integer

    If Is64Bit Then
      Return (ampLoadDIBHandle64_DLL(pWorkImage, HDIB, lStyle, lThreshold))
    Else
      Return (ampLoadDIBHandle32_DLL(pWorkImage, HDIB, lStyle, lThreshold))
    End If


  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:     ampFreeDIBHandle
  '
  ' PURPOSE:      free the global space of the DIB 
  '
  ' PARAMS:       HDIB                    -   IN/OUT pointer to the global address 
  '                                           of bitmap to load from
  ' RETURNS:      Nothing
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Sub ampFreeDIBHandle(ByRef HDIB As IntPtr)

    'calls WIN16 and WIN32api GlobalFree dll call
    'need to go out of DLL access space to return to the 
    'winapps system in the wagadget toolbox
    GlobalFree(HDIB)
    ' The sub does not clear HDIB after GlobalFree, so the variable still holds the freed handle.
    ' The caller must not free it again or pass it to any load call.
    Return

  End Sub


  ' ****************************************************************************
  '
  ' FUNCTION:     ampDeBackEx
  '
  ' PURPOSE:      patch the 4 striper corner wrapper function
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               pDestImage  -   IN/OUT address of resultant image
  '               threshold   -   IN threshold cut off value of cumhisto for calc
  '               subcode     -   IN subcode for method used in ampDeBackMethodEx
  '               pnRemoved   -   IN/OUT number of Corners removed
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:        may need to change the data type
  '               of the count depending on usage.
  '
  ' ****************************************************************************
  Public Shared Function ampDeBackEx(ByVal pWorkImage As IntPtr,
                                     ByVal pDestImage As IntPtr,
                                     ByVal threshold As Integer,
                                     ByVal subcode As Integer,
                                     ByRef pnRemoved As Integer) As Integer


    If Is64Bit Then
      ' pWorkImage and pDestImage are passed by value, so only pnRemoved can carry a value back to
      ' the caller.
      Return (ampDeBackEx64_DLL(pWorkImage, pDestImage, threshold, subcode, pnRemoved))
    Else
      Return (ampDeBackEx32_DLL(pWorkImage, pDestImage, threshold, subcode, pnRemoved))
    End If

  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:     ampGrayImageFrameEx
  '
  ' PURPOSE:     extended form of ampGrayImageFrame adds criteria of minimum size
  '              a structure for defining for calls to this function
  '              dx and dy, or the minimum dimension of the frame that can
  '              be considered an image border if it both exceeds the AminFrame
  '              size and the minimum dimensions.
  '
  ' PARAMS:       pWorkImage  -   IN address of work image
  '               pDestImage  -   IN address of destination (copied) image
  '                                   (if null, return the rectangle but don't alter
  '               minDx       -   IN minimum vertical dimension of frame
  '               minDy       -   IN minimum horizmntal dimension of frame
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampGrayImageFrameEx(ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal minDx As Integer, ByVal minDy As Integer) As Integer

    If Is64Bit Then
      ' Both image pointers are passed by value, so this wrapper cannot hand a new image pointer
      ' back to the caller.
      Return (ampGrayImageFrameEx64_DLL(pWorkImage, pDestImage, minDx, minDy))
    Else
      Return (ampGrayImageFrameEx32_DLL(pWorkImage, pDestImage, minDx, minDy))
    End If

  End Function


  ' MICR Functions

  ' ****************************************************************************
  '
  ' FUNCTION:     ampAssembleMICR  (CHOSE32 and 16)
  '
  ' PURPOSE:      given the various fields, insert a field separator character
  '               between them to build a reconstituted combined field by asm
  '
  ' PARAMS:       szAuxOnUs   -   IN char contains auxonus
  '               szEPC       -   IN char contains epc
  '               szRoute     -   IN char contains route
  '               szOnUS      -   IN char contains onus
  '               szAmount    -   IN char contains amount
  '               szTranslation -   IN char contains the defined translation string
  '               szOutputMICR    -   IN char receives the concatenated string
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampAssembleMICR(szAuxOnUs As String,
                                         szEPC As String,
                                         szRoute As String,
                                         szOnUs As String,
                                         szAmount As String,
                                         szTranslation As String,
                                         ByRef szOutputMICR As String) As Integer


    ' The assembled code line comes back as a zero-terminated ANSI string, so it must fit in 303
    ' characters plus the terminator.
    Dim strAddr As IntPtr = Marshal.AllocHGlobal(304)
    Dim result As Integer = 0

    If (Is64Bit) Then
        result = ampAssembleMICR64_DLL(szAuxOnUs,
                                       szEPC,
                                       szRoute,
                                       szOnUs,
                                       szAmount,
                                       szTranslation,
                                       strAddr)
    Else
        result = ampAssembleMICR32_DLL(szAuxOnUs,
                                       szEPC,
                                       szRoute,
                                       szOnUs,
                                       szAmount,
                                       szTranslation,
                                       strAddr)
    End If


    ' The block is freed right after the copy, so this is the only point where the native output
    ' can be read.
    szOutputMICR = Marshal.PtrToStringAnsi(strAddr)
    Marshal.FreeHGlobal(strAddr)

    Return result

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampFormatMICRFields
  '
  ' PURPOSE:      given a string, parse and setup the fields as set in global
  '               MICR info structures for assign followon processing
  '
  ' PARAMS:       szSource    -   IN char string from a ocr or capture
  '               nFilter High nibble contains index to formatting string to
  '                       describe output.
  '               LOW nibble defined below
  '                       0 = none
  '                       1 = simple copy of contiguous in field to the out field
  '                               with field separation char inserted between fields.
  '               Szoutput    -   IN/OUT char contains the concatenated string
  '               szAuxOnUS   -   IN/OUT pointer to auxonus global data
  '               szEPC       -   IN/OUT pointer to epc data
  '               szRoute     -   IN/OUT pointer to route data
  '               szOnUs      -   IN/OUT pointer to onus data
  '               szAmount    -   IN/OUT pointer to amount data
  '               szTranslate -   IN/OUT char contains the defined translation string
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampFormatMICRFields(szSource As String,
                                             nFilter As Integer,
                                             szTranslate As String,
                                             ByRef szOutput As String,
                                             ByRef szAuxOnUs As String,
                                             ByRef szEPC As String,
                                             ByRef szRoute As String,
                                             ByRef szOnUs As String,
                                             ByRef szAmount As String) As Integer

    Dim result As Integer
    ' Each output field gets its own 304-byte block. A field the native code writes must fit in
    ' 303 characters plus the zero terminator.
    Dim outputAddr As IntPtr = Marshal.AllocHGlobal(304)
    Dim auxOnUsAddr As IntPtr = Marshal.AllocHGlobal(304)
    Dim epcAddr As IntPtr = Marshal.AllocHGlobal(304)
    Dim routeAddr As IntPtr = Marshal.AllocHGlobal(304)
    Dim OnUsAddr As IntPtr = Marshal.AllocHGlobal(304)
    Dim AmountAddr As IntPtr = Marshal.AllocHGlobal(304)
    ' CType(0, IntPtr) is a null pointer. It reaches the native side only through the Alt entry
    ' points below.
    Dim pTranslateAddr As IntPtr = CType(0, IntPtr)

    ' szTranslate must not be Nothing, because .Length is read directly. An empty string selects
    ' the Alt entry points, which receive a zero pointer for the translation instead of a string.
    If szTranslate.Length = 0 Then
      If (Is64Bit) Then
        result = ampFormatMICRFieldsAlt64_DLL(szSource,
                                              nFilter,
                                              pTranslateAddr,
                                              outputAddr,
                                              auxOnUsAddr,
                                              epcAddr,
                                              routeAddr,
                                              OnUsAddr,
                                              AmountAddr)
      Else
        result = ampFormatMICRFieldsAlt32_DLL(szSource,
                                              nFilter,
                                              pTranslateAddr,
                                              outputAddr,
                                              auxOnUsAddr,
                                              epcAddr,
                                              routeAddr,
                                              OnUsAddr,
                                              AmountAddr)
      End If
    Else
        If (Is64Bit) Then
        result = ampFormatMICRFields64_DLL(szSource,
                                           nFilter,
                                           szTranslate,
                                           outputAddr,
                                           auxOnUsAddr,
                                           epcAddr,
                                           routeAddr,
                                           OnUsAddr,
                                           AmountAddr)
      Else
        result = ampFormatMICRFields32_DLL(szSource,
                                           nFilter,
                                           szTranslate,
                                           outputAddr,
                                           auxOnUsAddr,
                                           epcAddr,
                                           routeAddr,
                                           OnUsAddr,
                                           AmountAddr)
      End If
    End If

    ' All six strings are copied out before any block is freed. Each string stops at its first
    ' zero byte.
    szOutput = Marshal.PtrToStringAnsi(outputAddr)
    szAuxOnUs = Marshal.PtrToStringAnsi(auxOnUsAddr)
    szEPC = Marshal.PtrToStringAnsi(epcAddr)
    szRoute = Marshal.PtrToStringAnsi(routeAddr)
    szOnUs = Marshal.PtrToStringAnsi(OnUsAddr)
    szAmount = Marshal.PtrToStringAnsi(AmountAddr)
    ' The six blocks are freed only here, after the copies above, whatever result the native call
    ' returned.
    Marshal.FreeHGlobal(outputAddr)
    Marshal.FreeHGlobal(auxOnUsAddr)
    Marshal.FreeHGlobal(epcAddr)
    Marshal.FreeHGlobal(routeAddr)
    Marshal.FreeHGlobal(OnUsAddr)
    Marshal.FreeHGlobal(AmountAddr)

    Return result

  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:     ampRotateImage
  '
  ' PURPOSE:      given a 1bpp image rotate in ( 25 degrees or less)
  '               default a)90 degree multiples (cardinal)
  '               Note: will be exactly same as ampMakeRemoveSkew Angle if joins...
  '               Remove skew Angle does all of skewimages job and more.
  '               Remove skew angle which may remove some info if not done in a way
  '               consistent with the printfield called rotationangleboundingrect--
  '               first we remove coarse angled image. The resulting image may need
  '               a flag and approximate angle which can be taken care of both as a
  '               part of makeremoveskewangle and in a following rotate image at
  '               specified arbitrary angle which is usually intended to bring the
  '               proper achored box into exact same alighnment
  ' PARAMS:       pWorkImage      -   IN address of work image
  '               pDestImage      -   IN address of destination (copied) image
  '               Angle       -   IN angle to process 0 to 360
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '
  ' ****************************************************************************
  Public Shared Function ampRotateImage(ByVal pWorkImage As IntPtr, ByVal pDestImage As IntPtr, ByVal Angle As Integer) As Integer

    If Is64Bit Then
      ' Both image pointers are passed by value, so the destination must already exist before the
      ' call.
      Return (ampRotateImage64_DLL(pWorkImage, pDestImage, Angle))
    Else
      Return (ampRotateImage32_DLL(pWorkImage, pDestImage, Angle))
    End If

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampFieldVerify (wampFieldVerify) Always uses IRD Costs
  '
  ' PURPOSE:      compare a processed image which has had fields located by
  '               character segmenters with a sdk parser ( in this case sdk
  '               microc ) by performing slight adjustments to the costs so
  '               locations are consistent with a iminterface driven pre-
  '               processing and our interplexers;
  '               note for consistency with other info, in wampParse and wampfrep
  '               the use of an inputparm of 2 in the imagrp fcn is  treated at 4
  '               in the internal lib, so to more closely model that output.
  '               Note wampAutoCaptureField will use both lib and the same 
  '               translation definitions though not remnant sdk parsing.
  ' PARAMS:       IN pWorkImage
  '               IN pMicrPInfo
  '               IN pMicrPHInfo
  '               IN pMicrPRInfo
  '               IN/OUT  pConfidenceMinInput
  '               IN/OUT  pConfidenceminOutput
  '               IN engineLevel
  '               IN/OUT minTotalConfidence
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '    inputs are an image and parsing structures, outputs are confidence
  '    values
  '
  ' ****************************************************************************
  Public Shared Function ampFieldVerify(pWorkImage As IntPtr,
                                        ByRef pMicrPInfo As ampMICRINFO,
                                        ByRef pMicrPHInfo As ampMICRINFO,
                                        ByRef pMicrPRInfo As ampMICRINFO,
                                        ByRef pConfidenceMinInput As ampFIELDCONFIDENCE,
                                        ByRef pConfidenceMinOutput As ampFIELDCONFIDENCE,
                                        ByRef engineLevel As Integer,
                                        ByRef minTotalConfidence As Integer) As Integer


    Dim result As Integer
    Dim confidenceSize As Integer
    Dim confidenceAddr As IntPtr
    Dim confidenceMinOutput() As Byte ' ampFIELDCONFIDENCE

    ' Marshal.SizeOf on the structure instance gives its unmanaged size, which sets the byte count
    ' of the buffer handed to the native call.
    confidenceSize = Marshal.SizeOf(pConfidenceMinOutput)
    confidenceAddr = Marshal.AllocHGlobal(confidenceSize)
    ' The upper bound is confidenceSize - 1, so the array holds exactly confidenceSize bytes. For
    ' example, a 24-byte structure gives indices 0 to 23.
    ReDim confidenceMinOutput(confidenceSize - 1)
    Marshal.StructureToPtr(pConfidenceMinOutput, confidenceAddr, False)
    Marshal.Copy(confidenceAddr, confidenceMinOutput, 0, confidenceSize)
    ' The unmanaged block is released before the native call; only the managed byte array goes to
    ' the native side as the output area.
    Marshal.FreeHGlobal(confidenceAddr)

    If (Is64Bit) Then
      result = (ampFieldVerify64_DLL(pWorkImage,
                                     pMicrPInfo,
                                     pMicrPHInfo,
                                     pMicrPRInfo,
                                     pConfidenceMinInput,
                                     confidenceMinOutput,
                                     engineLevel,
                                     minTotalConfidence))
    Else
      result = (ampFieldVerify32_DLL(pWorkImage,
                                     pMicrPInfo,
                                     pMicrPHInfo,
                                     pMicrPRInfo,
                                     pConfidenceMinInput,
                                     confidenceMinOutput,
                                     engineLevel,
                                     minTotalConfidence))
    End If

    Dim handle As GCHandle
    ' The array is pinned so that its address stays fixed while PtrToStructure reads it back into
    ' an ampFIELDCONFIDENCE.
    handle = GCHandle.Alloc(confidenceMinOutput, GCHandleType.Pinned)
    pConfidenceMinOutput = CType(Marshal.PtrToStructure(handle.AddrOfPinnedObject(),
                                                         GetType(ampFIELDCONFIDENCE)),
                                                         ampFIELDCONFIDENCE)
    ' The pin is released as soon as the structure is copied out, because a pinned array stops the
    ' garbage collector from moving it.
    handle.Free()

    Return result
  End Function


  ' ****************************************************************************
  '
  ' FUNCTION:     ampFieldVerifyIrd 
  '
  ' PURPOSE:      compare a processed image which has had fields located by
  '               character segmenters with a sdk parser ( in this case sdk
  '               microc ) by performing slight adjustments to the costs so
  '               locations are consistent with a iminterface driven pre-
  '               processing and our interplexers;
  '               note for consistency with other info, in wampParse and wampfrep
  '               the use of an inputparm of 2 in the imagrp fcn is  treated at 4
  '               in the internal lib, so to more closely model that output.
  '               Note wampAutoCaptureField will use both lib and the same 
  '               translation definitions though not remnant sdk parsing.
  ' PARAMS:       IN pWorkImage
  '               IN pMicrPInfo
  '               IN pMicrPHInfo
  '               IN pMicrPRInfo
  '               IN/OUT  pConfidenceMinInput
  '               IN/OUT  pConfidenceminOutput
  '               IN engineLevel
  '               IN/OUT minTotalConfidence
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:
  '    inputs are an image and a parsing structures, outputs are confidence
  '    values
  '
  ' ****************************************************************************
  Public Shared Function ampFieldVerifyIrd(pWorkImage As IntPtr,
                                           ByRef pMicrPInfo As ampMICRINFO,
                                           ByRef pMicrPHInfo As ampMICRINFO,
                                           ByRef pMicrPRInfo As ampMICRINFO,
                                           ByRef pConfidenceMinInput As ampFIELDCONFIDENCE,
                                           ByRef pConfidenceMinOutput As ampFIELDCONFIDENCE,
                                           ByRef engineLevel As Integer,
                                           ByRef minTotalConfidence As Integer) As Integer


    Dim result As Integer
    Dim confidenceSize As Integer
    Dim confidenceAddr As IntPtr
    Dim confidenceMinOutput() As Byte ' ampFIELDCONFIDENCE

    ' This is the same byte-array round trip as in ampFieldVerify: size the array to the
    ' structure, let the native call fill it, then convert it back.
    confidenceSize = Marshal.SizeOf(pConfidenceMinOutput)
    confidenceAddr = Marshal.AllocHGlobal(confidenceSize)
    ReDim confidenceMinOutput(confidenceSize - 1)
    Marshal.StructureToPtr(pConfidenceMinOutput, confidenceAddr, False)
    Marshal.Copy(confidenceAddr, confidenceMinOutput, 0, confidenceSize)
    Marshal.FreeHGlobal(confidenceAddr)

    If (Is64Bit) Then
      result = (ampFieldVerifyIrd64_DLL(pWorkImage,
                                        pMicrPInfo,
                                        pMicrPHInfo,
                                        pMicrPRInfo,
                                        pConfidenceMinInput,
                                        confidenceMinOutput,
                                        engineLevel,
                                        minTotalConfidence))
    Else
      result = (ampFieldVerifyIrd32_DLL(pWorkImage,
                                        pMicrPInfo,
                                        pMicrPHInfo,
                                        pMicrPRInfo,
                                        pConfidenceMinInput,
                                        confidenceMinOutput,
                                        engineLevel,
                                        minTotalConfidence))
    End If


    ' Pinning here keeps the array address fixed only while the structure is copied out.
    Dim handle As GCHandle
    handle = GCHandle.Alloc(confidenceMinOutput, GCHandleType.Pinned)
    pConfidenceMinOutput = CType(Marshal.PtrToStructure(handle.AddrOfPinnedObject(),
                                                        GetType(ampFIELDCONFIDENCE)),
                                                        ampFIELDCONFIDENCE)
    handle.Free()

    Return result


  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampVoteMICRRepair (VOTEMICRREPAYERINFO)
  '
  ' PURPOSE:      voting across sub services repair printfield in the addressee
  '               using a polling function.
  '               This form retains the culture that vote of multiple modules
  '               is a resultant of repair through on printfields.
  ' PARAMS:       IN pwSource     global source api memory parameter block
  '               IN pwDest       global dest api memory parameter block
  '               IN pMicrPInfo       pointer to global source micr info block
  '               IN pMicrPHInfo      pointer to global micr handled info block
  '               IN pMicrPRinfo  pointer to global asm repaired micr
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:   voting repair returns take available optional source char values
  '          and optionally prefilled repaired values  with only one level
  '          of vote validity checking and cut off. Second vote is to use the
  '          first or an optional dual level the kind of level two checking
  '          used to integrate segmented fields and complex images module
  '          parser interpreters.
  '          This function is used for validation repair iterations between
  '          Maker and Acceptor modules and Iterative camera validation.
  ' ******************************************************************************
  Public Shared Function ampVoteMICRRepair(pwSource As IntPtr,
                                           pwDest As IntPtr,
                                           ByRef pMicrPInfo As ampMICRINFO,
                                           ByRef pMicrPHInfo As ampMICRINFO,
                                           ByRef pMicrPRInfo As ampMICRINFO) As Integer

    ' The 64-bit call returns early. The 32-bit call below runs only when Is64Bit is False.
    If (Is64Bit) Then
      Return (ampVoteMicrRepair64_DLL(pwSource, pwDest, pMicrPInfo, pMicrPHInfo, pMicrPRInfo))
    End If

    Return (ampVoteMicrRepair32_DLL(pwSource, pwDest, pMicrPInfo, pMicrPHInfo, pMicrPRInfo))

  End Function

  ' ****************************************************************************
  '
  ' FUNCTION:     ampVoteMICRRetry
  '
  ' PURPOSE:       copy the picrinfo structure item by item from the global
  '               source printinfo structure to the global destination
  '               printinfo structure(s) in the netmodule library space
  '               after eqivalent source addressee info to be processed,
  '               specially targeted to retrying addressee fields (and/or
  '               possibly stop metrics.
  ' PARAMS:        pwsource              -   IN address of source micr block
  '               pwdest              -   IN address of destination micr block
  '               pMicrPInfo          -   IN pointer to current micr info block
  '               pMicrPHInfo         -   IN pointer to current micr handled
  '                                       info
  '               pMicrPRInfo      -   IN/OUT pointer to retried output info
  '
  ' RETURNS:      0 if success, else ampLib error code
  '
  ' NOTES:        there may be a need to call  netmodule Retry Add-ons (at least
  '               interpreter checks postiocr) using current assign source
  '               field picr structure.
  '******************************************************************************
  Public Shared Function ampVoteMICRRetry(pwSource As IntPtr,
                                          pwDest As IntPtr,
                                          ByRef pMicrPInfo As ampMICRINFO,
                                          ByRef pMicrPHInfo As ampMICRINFO,
                                          ByRef pMicrPRInfo As ampMICRINFO) As Integer

    ' The 64-bit call returns early. The 32-bit call below runs only when Is64Bit is False.
    If (Is64Bit) Then
      Return (ampVoteMicrRetry64_DLL(pwSource, pwDest, pMicrPInfo, pMicrPHInfo, pMicrPRInfo))
    End If

    Return (ampVoteMicrRetry32_DLL(pwSource, pwDest, pMicrPInfo, pMicrPHInfo, pMicrPRInfo))

  End Function

End Class  ' AmpLibAPI
