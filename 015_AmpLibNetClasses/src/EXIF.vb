' Wraps a native EXIF record taken from a work image handle and exposes its fields as read-only
' .NET properties. The constructor asks the native library for the record once and keeps the
' returned handle in obj. Every property getter then passes that handle to a native accessor and
' converts the result. Each call picks the 64-bit or 32-bit accessor from the shared Is64Bit flag,
' which is set from the pointer size of the running process. Scalars come back directly, text
' arrives as pointers to ANSI strings that are copied into managed strings, and multi-valued
' fields arrive as a count plus pointer that is unpacked into a list or array.
Imports System.Runtime.InteropServices

''' <summary>
''' Holds one native EXIF handle per instance. The handle is set only in the constructor, so an
''' instance never switches to another record, and no value is cached: each property read calls into
''' the native library again.
''' </summary>
Public Class EXIF
    ''' <summary>
    ''' Native EXIF handle from the constructor's lookup. It stays IntPtr.Zero when a zero image
    ''' pointer was given or when the native lookup itself returned zero.
    ''' </summary>
    Private obj As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' True when IntPtr.Size is 8, so a 64-bit process uses the ...64 accessors and a 32-bit
    ''' process, where IntPtr.Size is 4, uses the ...32 ones. Being shared, it is set once for the
    ''' type and read by every getter of every instance.
    ''' </summary>
    Public Shared Is64Bit As Boolean = System.IntPtr.Size = 8

    ''' <summary>
    ''' Looks up the EXIF record of the given work image through the native call that matches the
    ''' process bitness. A zero pointer skips the native call entirely, leaving obj at IntPtr.Zero.
    ''' </summary>
    Public Sub New(pWorkImage As IntPtr)
        If pWorkImage <> IntPtr.Zero Then
            If Is64Bit = True Then
                obj = ampGetExif64(pWorkImage)
            Else
                obj = ampGetExif32(pWorkImage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' True only when the constructor obtained a nonzero handle. This separates an image that has
    ''' an EXIF record from one built with a zero pointer or for which the native lookup returned
    ''' zero.
    ''' </summary>
    Public ReadOnly Property HasData As Boolean
        Get
            Return obj <> IntPtr.Zero
        End Get
    End Property

#Region "Properties from Exif Section"
    ''' <summary>
    ''' Scalar getters such as this one follow one pattern: the native accessor's return value is
    ''' handed back directly, converted to the declared property type, here the EXIF_ORIENTATION
    ''' enumeration.
    ''' </summary>
    Public ReadOnly Property Orientation As EXIF_ORIENTATION
        Get
            If Is64Bit = True Then Return ampGetExif_Orientation64(obj)
            Return ampGetExif_Orientation32(obj)
        End Get
    End Property

    ''' <summary>
    ''' Returned as a Double straight from the native accessor. No scaling happens on the managed
    ''' side, and the unit that goes with it is read separately through ResolutionUnit.
    ''' </summary>
    Public ReadOnly Property XResolution As Double
        Get
            If Is64Bit = True Then Return ampGetExif_XResolution64(obj)
            Return ampGetExif_XResolution32(obj)
        End Get
    End Property

    Public ReadOnly Property YResolution As Double
        Get
            If Is64Bit = True Then Return ampGetExif_YResolution64(obj)
            Return ampGetExif_YResolution32(obj)
        End Get
    End Property

    ''' <summary>
    ''' The unit is returned as a plain Integer code, not mapped to an enumeration, so callers
    ''' interpret the code themselves.
    ''' </summary>
    Public ReadOnly Property ResolutionUnit As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_ResolutionUnit64(obj)
            Return ampGetExif_ResolutionUnit32(obj)
        End Get
    End Property

    ''' <summary>
    ''' Text getters receive a pointer to a null-terminated ANSI string and copy it into a managed
    ''' String with Marshal.PtrToStringAnsi. If the native accessor returns IntPtr.Zero,
    ''' PtrToStringAnsi yields Nothing rather than an empty string, so callers must allow for
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property DateTime As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_DateTime64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_DateTime32(obj))
        End Get
    End Property

    Public ReadOnly Property ImageDescription As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_ImageDescription64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_ImageDescription32(obj))
        End Get
    End Property

    Public ReadOnly Property Make As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_Make64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_Make32(obj))
        End Get
    End Property

    Public ReadOnly Property Model As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_Model64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_Model32(obj))
        End Get
    End Property

    Public ReadOnly Property Software As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_Software64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_Software32(obj))
        End Get
    End Property

    Public ReadOnly Property Artist As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_Artist64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_Artist32(obj))
        End Get
    End Property

    ''' <summary>
    ''' Unpacks a STRING_VALUES result that the native accessor fills in through its second
    ''' argument. The count ct selects the layout: with one entry the string pointer sits in value,
    ''' and with more entries values points to an array of ct string pointers. A count of zero or
    ''' less returns an empty list, never Nothing.
    ''' </summary>
    Public ReadOnly Property Copyright As List(Of String)
        Get
            Dim sv As New STRING_VALUES
            Dim l As New List(Of String)

            If Is64Bit = True Then
                Call ampGetExif_Copyright64(obj, sv)
            Else
                Call ampGetExif_Copyright32(obj, sv)
            End If

            ' Single-value case: value holds the only string pointer and values is not read.
            If sv.ct = 1 Then
                l.Add(Marshal.PtrToStringAnsi(sv.value))
                Return l
            End If

            If sv.ct > 1 Then
                ' VB array bounds are upper bounds, so ct - 1 sizes the array to exactly ct
                ' pointers; for example ct = 3 gives pValues(0) to pValues(2).
                Dim pValues(sv.ct - 1) As IntPtr
                ' Copies the ct pointer-sized entries out of native memory first. Each pointer is
                ' then decoded to a string in index order, so the list keeps the order of the
                ' native array.
                Marshal.Copy(sv.values, pValues, 0, sv.ct)
                For i = 0 To sv.ct - 1
                    l.Add(Marshal.PtrToStringAnsi(pValues(i)))
                Next
                Return l
            End If
            Return l
        End Get
    End Property

    ''' <summary>
    ''' Version tags come back as text exactly as the native side returns them, with no parsing into
    ''' numbers.
    ''' </summary>
    Public ReadOnly Property ExifVersion As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_ExifVersion64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_ExifVersion32(obj))
        End Get
    End Property

    Public ReadOnly Property FlashPixVersion As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_FlashPixVersion64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_FlashPixVersion32(obj))
        End Get
    End Property

    Public ReadOnly Property PixelXDimension As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_PixelXDimension64(obj)
            Return ampGetExif_PixelXDimension32(obj)
        End Get
    End Property

    Public ReadOnly Property PixelYDimension As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_PixelYDimension64(obj)
            Return ampGetExif_PixelYDimension32(obj)
        End Get
    End Property

    Public ReadOnly Property ComponentsConfiguration As Byte()
        Get
            Dim lv As New BYTE_VALUES
            If Is64Bit = True Then
                Call ampGetExif_ComponentsConfiguration64(obj, lv)
            Else
                Call ampGetExif_ComponentsConfiguration32(obj, lv)
            End If

            Dim b(lv.ct - 1) As Byte
            If lv.ct = 1 Then
                ' With one entry the byte is carried inline in value, not behind the values
                ' pointer.
                b(0) = lv.value
            End If

            If lv.ct > 1 Then
                ' Copies ct bytes from native memory at values into b; for example ct = 4 fills
                ' b(0) to b(3), matching the array sized above.
                Marshal.Copy(lv.values, b, 0, lv.ct)
            End If
            Return b
        End Get
    End Property

    Public ReadOnly Property CompressedBitsPerPixel As Double
        Get
            If Is64Bit = True Then Return ampGetExif_CompressedBitsPerPixel64(obj)
            Return ampGetExif_CompressedBitsPerPixel32(obj)
        End Get
    End Property

    Public ReadOnly Property RelatedSoundFile As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_RelatedSoundFile64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_RelatedSoundFile32(obj))
        End Get
    End Property

    ''' <summary>
    ''' Date and time fields are returned as raw strings with no conversion to a Date, so checking
    ''' their format is left to the caller.
    ''' </summary>
    Public ReadOnly Property DateTimeOriginal As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_DateTimeOriginal64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_DateTimeOriginal32(obj))
        End Get
    End Property

    Public ReadOnly Property DateTimeDigitized As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_DateTimeDigitized64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_DateTimeDigitized32(obj))
        End Get
    End Property

    Public ReadOnly Property SubSecTime As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_SubSecTime64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_SubSecTime32(obj))
        End Get
    End Property

    Public ReadOnly Property SubSecTimeOriginal As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_SubSecTimeOriginal64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_SubSecTimeOriginal32(obj))
        End Get
    End Property

    Public ReadOnly Property SubSecTimeDigitized As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_SubSecTimeDigitized64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_SubSecTimeDigitized32(obj))
        End Get
    End Property

    ''' <summary>
    ''' Returned as a Double from the native accessor; the managed side does no division of
    ''' numerator by denominator and adds no unit conversion.
    ''' </summary>
    Public ReadOnly Property ExposureTime As Double
        Get
            If Is64Bit = True Then Return ampGetExif_ExposureTime64(obj)
            Return ampGetExif_ExposureTime32(obj)
        End Get
    End Property

    Public ReadOnly Property FNumber As Double
        Get
            If Is64Bit = True Then Return ampGetExif_FNumber64(obj)
            Return ampGetExif_FNumber32(obj)
        End Get
    End Property

    ''' <summary>
    ''' Enumeration-typed getters convert the native result to the declared enumeration without
    ''' checking that the value is one of its defined members.
    ''' </summary>
    Public ReadOnly Property ExposureProgram As EXPOSURE_PROGRAM
        Get
            If Is64Bit = True Then Return ampGetExif_ExposureProgram64(obj)
            Return ampGetExif_ExposureProgram32(obj)
        End Get
    End Property

    Public ReadOnly Property SpectralSensitivity As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_SpectralSensitivity64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_SpectralSensitivity32(obj))
        End Get
    End Property

    ''' <summary>
    ''' Unpacks a NUMBER_VALUES result into an Integer array using the same count rules as
    ''' ComponentsConfiguration. The single value goes through CInt, so it must fit in an Integer.
    ''' The multi-value path instead copies ct integers directly from the values pointer.
    ''' </summary>
    Public ReadOnly Property PhotographicSensitivity As Integer()
        Get
            Dim nv As New NUMBER_VALUES
            If Is64Bit = True Then
                Call ampGetExif_PhotographicSensitivity64(obj, nv)
            Else
                Call ampGetExif_PhotographicSensitivity32(obj, nv)
            End If

            ' Sized from ct as an upper bound: ct = 2 gives i(0) and i(1), and ct = 0 gives an
            ' empty array.
            Dim i(nv.ct - 1) As Integer
            If nv.ct = 1 Then
                i(0) = CInt(nv.value)
            End If

            If nv.ct > 1 Then
                ' Marshal.Copy into an Integer array reads 4 bytes per element, so values must
                ' point at ct consecutive 32-bit integers.
                Marshal.Copy(nv.values, i, 0, nv.ct)
            End If
            Return i
        End Get
    End Property

    Public ReadOnly Property SensitivityType As SENSITIVITY_TYPE
        Get
            If Is64Bit = True Then Return ampGetExif_SensitivityType64(obj)
            Return ampGetExif_SensitivityType32(obj)
        End Get
    End Property

    Public ReadOnly Property StandardOutputSensitivity As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_StandardOutputSensitivity64(obj)
            Return ampGetExif_StandardOutputSensitivity32(obj)
        End Get
    End Property

    Public ReadOnly Property RecommendedExposureIndex As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_RecommendedExposureIndex64(obj)
            Return ampGetExif_RecommendedExposureIndex32(obj)
        End Get
    End Property

    Public ReadOnly Property ISOSpeed As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_ISOSpeed64(obj)
            Return ampGetExif_ISOSpeed32(obj)
        End Get
    End Property

    ''' <summary>
    ''' The yyy and xxx latitude values are separate native fields, each read on its own. Nothing
    ''' here checks them against each other or against SensitivityType.
    ''' </summary>
    Public ReadOnly Property ISOSpeedLatitudeyyy As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_ISOSpeedLatitudeyyy64(obj)
            Return ampGetExif_ISOSpeedLatitudeyyy32(obj)
        End Get
    End Property

    Public ReadOnly Property ISOSpeedLatitudexxx As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_ISOSpeedLatitudexxx64(obj)
            Return ampGetExif_ISOSpeedLatitudexxx32(obj)
        End Get
    End Property

    ''' <summary>
    ''' Values such as this one are returned exactly as the native accessor reports them. They are
    ''' not turned into seconds or f-numbers here.
    ''' </summary>
    Public ReadOnly Property ShutterSpeedValue As Double
        Get
            If Is64Bit = True Then Return ampGetExif_ShutterSpeedValue64(obj)
            Return ampGetExif_ShutterSpeedValue32(obj)
        End Get
    End Property

    Public ReadOnly Property ApertureValue As Double
        Get
            If Is64Bit = True Then Return ampGetExif_ApertureValue64(obj)
            Return ampGetExif_ApertureValue32(obj)
        End Get
    End Property

    Public ReadOnly Property BrightnessValue As Double
        Get
            If Is64Bit = True Then Return ampGetExif_BrightnessValue64(obj)
            Return ampGetExif_BrightnessValue32(obj)
        End Get
    End Property

    Public ReadOnly Property ExposureBiasValue As Double
        Get
            If Is64Bit = True Then Return ampGetExif_ExposureBiasValue64(obj)
            Return ampGetExif_ExposureBiasValue32(obj)
        End Get
    End Property

    Public ReadOnly Property MaxApertureValue As Double
        Get
            If Is64Bit = True Then Return ampGetExif_MaxApertureValue64(obj)
            Return ampGetExif_MaxApertureValue32(obj)
        End Get
    End Property

    Public ReadOnly Property SubjectDistance As Double
        Get
            If Is64Bit = True Then Return ampGetExif_SubjectDistance64(obj)
            Return ampGetExif_SubjectDistance32(obj)
        End Get
    End Property

    Public ReadOnly Property MeteringMode As METERING_MODE
        Get
            If Is64Bit = True Then Return ampGetExif_MeteringMode64(obj)
            Return ampGetExif_MeteringMode32(obj)
        End Get
    End Property

    Public ReadOnly Property LightSource As LIGHT_SOURCE
        Get
            If Is64Bit = True Then Return ampGetExif_LightSource64(obj)
            Return ampGetExif_LightSource32(obj)
        End Get
    End Property

    ''' <summary>
    ''' Returned as a raw Integer code. It is not split into separate flags on the managed side.
    ''' </summary>
    Public ReadOnly Property Flash As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_Flash64(obj)
            Return ampGetExif_Flash32(obj)
        End Get
    End Property

    ''' <summary>
    ''' Uses the same NUMBER_VALUES unpacking as PhotographicSensitivity. The length of the result
    ''' follows ct, so callers must check the array length rather than assume a fixed number of
    ''' coordinates.
    ''' </summary>
    Public ReadOnly Property SubjectArea As Integer()
        Get
            Dim nv As New NUMBER_VALUES
            If Is64Bit = True Then
                Call ampGetExif_SubjectArea64(obj, nv)
            Else
                Call ampGetExif_SubjectArea32(obj, nv)
            End If

            Dim i(nv.ct - 1) As Integer
            If nv.ct = 1 Then
                i(0) = CInt(nv.value)
            End If

            If nv.ct > 1 Then
                Marshal.Copy(nv.values, i, 0, nv.ct)
            End If
            Return i
        End Get
    End Property

    Public ReadOnly Property FocalLength As Double
        Get
            If Is64Bit = True Then Return ampGetExif_FocalLength64(obj)
            Return ampGetExif_FocalLength32(obj)
        End Get
    End Property

    Public ReadOnly Property FlashEnergy As Double
        Get
            If Is64Bit = True Then Return ampGetExif_FlashEnergy64(obj)
            Return ampGetExif_FlashEnergy32(obj)
        End Get
    End Property

    Public ReadOnly Property FocalPlaneXResolution As Double
        Get
            If Is64Bit = True Then Return ampGetExif_FocalPlaneXResolution64(obj)
            Return ampGetExif_FocalPlaneXResolution32(obj)
        End Get
    End Property

    Public ReadOnly Property FocalPlaneYResolution As Double
        Get
            If Is64Bit = True Then Return ampGetExif_FocalPlaneYResolution64(obj)
            Return ampGetExif_FocalPlaneYResolution32(obj)
        End Get
    End Property

    Public ReadOnly Property FocalPlaneResolutionUnit As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_FocalPlaneResolutionUnit64(obj)
            Return ampGetExif_FocalPlaneResolutionUnit32(obj)
        End Get
    End Property

    ''' <summary>
    ''' Same unpacking as SubjectArea; a value reported with ct = 0 gives a zero-length array, and
    ''' ct = 2 gives two entries taken from the values pointer.
    ''' </summary>
    Public ReadOnly Property SubjectLocation As Integer()
        Get
            Dim nv As New NUMBER_VALUES
            If Is64Bit = True Then
                Call ampGetExif_SubjectLocation64(obj, nv)
            Else
                Call ampGetExif_SubjectLocation32(obj, nv)
            End If

            Dim i(nv.ct - 1) As Integer
            If nv.ct = 1 Then
                i(0) = CInt(nv.value)
            End If

            If nv.ct > 1 Then
                Marshal.Copy(nv.values, i, 0, nv.ct)
            End If
            Return i
        End Get
    End Property

    Public ReadOnly Property ExposureIndex As Double
        Get
            If Is64Bit = True Then Return ampGetExif_ExposureIndex64(obj)
            Return ampGetExif_ExposureIndex32(obj)
        End Get
    End Property

    Public ReadOnly Property SensingMethod As SENSING_METHOD
        Get
            If Is64Bit = True Then Return ampGetExif_SensingMethod64(obj)
            Return ampGetExif_SensingMethod32(obj)
        End Get
    End Property

    Public ReadOnly Property FileSource As FILE_SOURCE
        Get
            If Is64Bit = True Then Return ampGetExif_FileSource64(obj)
            Return ampGetExif_FileSource32(obj)
        End Get
    End Property

    Public ReadOnly Property SceneType As SCENE_TYPE
        Get
            If Is64Bit = True Then Return ampGetExif_SceneType64(obj)
            Return ampGetExif_SceneType32(obj)
        End Get
    End Property

    ''' <summary>
    ''' The native result is returned as a Boolean. If the accessor yields a number, VB converts any
    ''' nonzero value to True and only zero to False, so different nonzero codes look the same here.
    ''' </summary>
    Public ReadOnly Property CustomRendered As Boolean
        Get
            If Is64Bit = True Then Return ampGetExif_CustomRendered64(obj)
            Return ampGetExif_CustomRendered32(obj)
        End Get
    End Property

    Public ReadOnly Property ExposureMode As EXPOSURE_MODE
        Get
            If Is64Bit = True Then Return ampGetExif_ExposureMode64(obj)
            Return ampGetExif_ExposureMode32(obj)
        End Get
    End Property

    ''' <summary>
    ''' Read as a Boolean like CustomRendered, so it reports only whether the native value is
    ''' nonzero, not which mode was used.
    ''' </summary>
    Public ReadOnly Property WhiteBalance As Boolean
        Get
            If Is64Bit = True Then Return ampGetExif_WhiteBalance64(obj)
            Return ampGetExif_WhiteBalance32(obj)
        End Get
    End Property

    Public ReadOnly Property DigitalZoomRatio As Double
        Get
            If Is64Bit = True Then Return ampGetExif_DigitalZoomRatio64(obj)
            Return ampGetExif_DigitalZoomRatio32(obj)
        End Get
    End Property

    Public ReadOnly Property FocalLengthIn35mmFilm As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_FocalLengthIn35mmFilm64(obj)
            Return ampGetExif_FocalLengthIn35mmFilm32(obj)
        End Get
    End Property

    Public ReadOnly Property SceneCaptureType As SCENE_CAPTURE_TYPE
        Get
            If Is64Bit = True Then Return ampGetExif_SceneCaptureType64(obj)
            Return ampGetExif_SceneCaptureType32(obj)
        End Get
    End Property

    ''' <summary>
    ''' GainControl, Contrast, Saturation, Sharpness and SubjectDistanceRange are all returned as
    ''' raw Integer codes with no enumeration mapping.
    ''' </summary>
    Public ReadOnly Property GainControl As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_GainControl64(obj)
            Return ampGetExif_GainControl32(obj)
        End Get
    End Property

    Public ReadOnly Property Contrast As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_Contrast64(obj)
            Return ampGetExif_Contrast32(obj)
        End Get
    End Property

    Public ReadOnly Property Saturation As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_Saturation64(obj)
            Return ampGetExif_Saturation32(obj)
        End Get
    End Property

    Public ReadOnly Property Sharpness As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_Sharpness64(obj)
            Return ampGetExif_Sharpness32(obj)
        End Get
    End Property

    Public ReadOnly Property SubjectDistanceRange As Integer
        Get
            If Is64Bit = True Then Return ampGetExif_SubjectDistanceRange64(obj)
            Return ampGetExif_SubjectDistanceRange32(obj)
        End Get
    End Property

    ''' <summary>
    ''' Identifier and owner fields use the same ANSI string pattern as the other text getters, and
    ''' Nothing comes back when the native pointer is zero.
    ''' </summary>
    Public ReadOnly Property ImageUniqueID As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_ImageUniqueID64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_ImageUniqueID32(obj))
        End Get
    End Property

    Public ReadOnly Property CameraOwnerName As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_CameraOwnerName64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_CameraOwnerName32(obj))
        End Get
    End Property

    Public ReadOnly Property BodySerialNumber As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_BodySerialNumber64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_BodySerialNumber32(obj))
        End Get
    End Property

    ''' <summary>
    ''' Unpacks a DECIMAL_VALUES result into a Double array with the same ct rules as the other
    ''' multi-value getters. On the multi-value path Marshal.Copy reads 8 bytes per element, so
    ''' values must point at doubles; for example ct = 4 fills d(0) to d(3).
    ''' </summary>
    Public ReadOnly Property LensSpecification As Double()
        Get
            Dim dv As New DECIMAL_VALUES
            If Is64Bit = True Then
                Call ampGetExif_LensSpecification64(obj, dv)
            Else
                Call ampGetExif_LensSpecification32(obj, dv)
            End If

            Dim d(dv.ct - 1) As Double
            If dv.ct = 1 Then
                d(0) = dv.value
            End If

            If dv.ct > 1 Then
                Marshal.Copy(dv.values, d, 0, dv.ct)
            End If
            Return d
        End Get
    End Property

    ''' <summary>
    ''' Lens text fields follow the same ANSI string pattern as Make and Model, picking the accessor
    ''' by Is64Bit on each read.
    ''' </summary>
    Public ReadOnly Property LensMake As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_LensMake64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_LensMake32(obj))
        End Get
    End Property

    Public ReadOnly Property LensModel As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_LensModel64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_LensModel32(obj))
        End Get
    End Property

    Public ReadOnly Property LensSerialNumber As String
        Get
            If Is64Bit = True Then Return Marshal.PtrToStringAnsi(ampGetExif_LensSerialNumber64(obj))
            Return Marshal.PtrToStringAnsi(ampGetExif_LensSerialNumber32(obj))
        End Get
    End Property
#End Region

End Class
