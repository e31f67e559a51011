' Declares the structures that carry geometry, value lists, image-quality statistics and barcode
' settings and results between managed code and a native imaging library. Each structure is laid
' out sequentially, so the marshaler copies its fields in declaration order, and field order, type
' and width must match the native side exactly. The IntPtr fields point at unmanaged memory that
' none of these structures allocates or frees. ampQUALITYINFO is the only one that needs a call
' order: Initialize must run before ZeroMemory or before the structure is marshaled.
Imports System.Runtime.InteropServices
Imports System.Security

Partial Public Class AmpLibAPI

#Region "General"

    ''' <summary>
    ''' Sequential layout keeps the four integers at offsets 0, 4, 8 and 12, 16 bytes in all, so
    ''' reordering the fields would shift the coordinates the native side reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampRECT
        Public iLeft As Integer
        Public iTop As Integer
        Public iRight As Integer
        Public iBottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampQUAD
        Public ulcX As Integer
        Public ulcY As Integer
        Public urcX As Integer
        Public urcY As Integer
        Public llcX As Integer
        Public llcY As Integer
        Public lrcX As Integer
        Public lrcY As Integer
    End Structure

    ''' <summary>
    ''' Structures default to sequential layout, so leaving out the attribute still keeps
    ''' declaration order. This structure and the three after it pair one value with a pointer and a
    ''' count, and whatever reads through the pointer must use ct to bound the read.
    ''' </summary>
    Public Structure BYTE_VALUES
        Public value As Byte
        Public values As IntPtr
        Public ct As Integer
    End Structure

    Public Structure NUMBER_VALUES
        Public value As UInt32
        Public values As IntPtr
        Public ct As Integer
    End Structure

    Public Structure DECIMAL_VALUES
        Public value As Double
        Public values As IntPtr
        Public ct As Integer
    End Structure

    Public Structure STRING_VALUES
        ''' <summary>
        ''' The single value is a pointer rather than a String, so any text behind it has to be read
        ''' with a Marshal pointer-to-string call by the code that uses it.
        ''' </summary>
        Public value As IntPtr
        Public values As IntPtr
        Public ct As Integer
    End Structure

    Public Structure ampLINEOBJECT
        ''' <summary>
        ''' Two end points and a width, all 32-bit integers, 20 bytes.
        ''' </summary>
        Public x1 As Integer
        Public y1 As Integer
        Public x2 As Integer
        Public y2 As Integer
        Public width As Integer
    End Structure

    Public Structure ampDELINEINFO
        Public MinLineWidth As Integer
        Public MaxLineWidth As Integer
        Public MinLineHeight As Integer
        Public MaxLineHeight As Integer
        Public LineGap As Integer
        Public MaxExports As Integer
        ''' <summary>
        ''' A Boolean field marshals as a 4-byte Win32 BOOL by default, so DetectOnly and EdgeClean
        ''' each take four bytes in the native layout, not one.
        ''' </summary>
        Public DetectOnly As Boolean
        Public EdgeClean As Boolean
        Public SmearGap As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampFIELDCONFIDENCE
        Public route As Integer
        Public amount As Integer
        Public account As Integer
        Public check As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampQUALITYINFO
        ' corner sampling width and height
        Public nCornerSampleXSize As Integer
        Public nCornerSampleYSize As Integer

        ' black borders detected if true
        Public nBlackBorders As Integer

        ' streak density at that center of the document, 0=none, 1=low, 2=med, 3=high
        Public nStreakDensity As Integer

        ' pixel size
        Public nXPixelSize As Integer
        Public nYPixelSize As Integer

        ' image resolution
        Public nXRes As Integer
        Public nYRes As Integer


        ' total length of G4 codes, only set by CMX ImageEngine 
        Public dwTotalG4Length As UInt32

        ' speckle information
        Public dwSpeckleCount As UInt32

        ' blob information
        Public dwBlobSites As UInt32

        ' streak information
        Public dwStreakCount As UInt32

        ''' <summary>
        ''' ByValArray inlines exactly 32 integers into the structure. The managed array must
        ''' already hold that many elements, which Initialize provides, or marshaling to native
        ''' fails.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public blobloc() As Integer

        ''' <summary>
        ''' SizeConst evaluates to 40, so 40 integers (160 bytes) are inlined here.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20 * 2)>
        Public streakloc() As Integer

        ' peak runlength values for origin specific runlengths
        Public dwULPeakRun As UInt32
        Public dwURPeakRun As UInt32
        Public dwLLPeakRun As UInt32
        Public dwLRPeakRun As UInt32

        ' overall peak value for all origins
        Public dwPeakRunLength As UInt32

        ' only collected over G4 line and will be replaced by general and corner
        Public dwRunOneCount As UInt32
        Public dwRunTwoCount As UInt32
        Public dwSpare1 As UInt32

        ' adaptive statistics average run length 	
        Public dblAvgRunLength As Double
        Public dblBlackDensity As Double

        ' total detected document to mis-orientation
        Public dblTotalSkew As Double

        ' a2 statistics for each origin
        Public dblULAvgRun As Double
        Public dblULBlack As Double
        Public dblURAvgRun As Double
        Public dblURBlack As Double
        Public dblLLAvgRun As Double
        Public dblLLBlack As Double
        Public dblLRAvgRun As Double
        Public dblLRBlack As Double

        ' initialize memory
        Public Sub Initialize()
            ' An upper bound of 31 gives 32 elements, matching the SizeConst on blobloc.
            ReDim blobloc(31)
            ' The upper bound is 20 * 2 - 1, so the array holds 40 elements.
            ' That count must equal the SizeConst of 40 on streakloc for marshaling to succeed.
            ReDim streakloc(20 * 2 - 1)
        End Sub

        ' clear memory 
        Public Sub ZeroMemory()
            ' Array.Clear throws on a Nothing array, so Initialize must have run first. Fields
            ' this method does not assign, such as the pixel sizes, resolutions and the G4,
            ' speckle, blob and streak totals, keep their values.
            nCornerSampleXSize = 0
            nCornerSampleYSize = 0
            nBlackBorders = 0
            nStreakDensity = 0

            ' Clear zeroes the elements but keeps the array lengths, so both arrays still match
            ' their SizeConst values.
            Array.Clear(blobloc, 0, blobloc.Length)
            Array.Clear(streakloc, 0, streakloc.Length)

            dwULPeakRun = 0
            dwURPeakRun = 0
            dwLLPeakRun = 0
            dwLRPeakRun = 0
            dwPeakRunLength = 0

            dwRunOneCount = 0
            dwRunTwoCount = 0
            dwSpare1 = 0

            dblAvgRunLength = 0
            dblBlackDensity = 0
            dblTotalSkew = 0

            ' these are reset on corner basis before statistics
            dblULAvgRun = 0
            dblULBlack = 0
            dblURAvgRun = 0
            dblURBlack = 0
            dblLLAvgRun = 0
            dblLLBlack = 0
            dblLRAvgRun = 0
            dblLRBlack = 0
        End Sub

    End Structure
#End Region


#Region "Bar Decoding"
    ' barcode 
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure blobdata
        ''' <summary>
        ''' Four 32-bit integers: a position plus dx and dy, 16 bytes.
        ''' </summary>
        Public x As Integer
        Public y As Integer
        Public dx As Integer
        Public dy As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampBarCodeInfo
        Public TextLen As Integer
        Public Symbology As Integer
        Public Reversed As Integer
        Public rotated As Integer
        Public ConfValue As Integer
        Public Check1 As Integer
        Public Check2 As Integer
        Public dx As Integer
        Public dy As Integer
        Public X As Integer
        Public Y As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampBarInfo
        'this is just the text.
        Public szText As IntPtr
        Public TextLen As Integer
        Public Symbology As Integer
        Public Reversed As Integer
        Public rotated As Integer
        Public ConfValue As Integer
        Public Check1 As Integer
        Public Check2 As Integer
        Public dx As Integer
        Public dy As Integer
        Public X As Integer
        Public Y As Integer
        Public ErrCount As Integer
        Public CharCount As Integer
        Public OverFlow As Integer
        Public ParityTotal As Integer
        Public ParityErrors As Integer
        Public ParityVariance As Integer
        Public ParityCodeErrors As Integer
        Public AlgorithmRelBin As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampBarArgs
        ''' <summary>
        ''' Two 8-byte doubles come first, then 17 integers: 16 + 68 = 84 bytes, padded to 88 for
        ''' double alignment. The native side must use the same order.
        ''' </summary>
        Public Width As Double
        Public height As Double
        Public SymbologyMask As Integer
        Public Orientation As Integer
        Public Quality As Integer
        Public DoChecksum As Integer
        Public iFilter As Integer
        Public PrLarge As Integer
        Public PrMedium As Integer
        Public PrSmall As Integer
        Public Number As Integer
        Public Length As Integer
        Public Fixed As Integer
        Public iPartial As Integer
        ' true or false
        Public MaxBars As Integer
        'int max
        Public MaxAscii As Integer
        'int max
        Public ForceResolution As Integer
        ' true or false
        Public MaxTime As Integer
        'int
        Public StartTime As Integer
        'int
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampBarPageInfo
        ''' <summary>
        ''' Three integer counters, 12 bytes.
        ''' </summary>
        Public BarsRead As Integer
        Public PartialsRead As Integer
        Public TestedBarComponents As Integer
    End Structure
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure ampBarOut
        ''' <summary>
        ''' There are 19 two-byte Short fields, 38 bytes, so szAscii is aligned to offset 40 in both
        ''' 32-bit and 64-bit processes. The whole structure is 44 bytes in a 32-bit process and 48
        ''' in a 64-bit one. Changing any Short to Integer would move szAscii.
        ''' </summary>
        Public Code As Short
        Public Sideup As Short
        Public Confidence As Short
        Public Check1 As Short
        Public Check2 As Short
        Public ix As Short
        Public iy As Short
        Public idx As Short
        Public idy As Short
        Public Errors As Short
        Public Charct As Short
        Public Orientation As Short
        Public Checkok As Short
        Public OverFlow As Short
        Public ParityTotal As Short
        Public ParityErrors As Short
        Public ParityVariance As Short
        Public ParityCodeErrors As Short
        Public RelBin As Short
        Public szAscii As IntPtr
    End Structure
#End Region
End Class
