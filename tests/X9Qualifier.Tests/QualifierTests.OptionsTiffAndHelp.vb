Imports BitMiracle.LibTiff.Classic

''' <summary>
''' The INI's encoding and byte order, the conversion's log, the selected tests, the TIFF tab, Correct
''' All on grey images and the Help menu's Diagnostics and License Agreement.
''' </summary>
Partial Public Class QualifierTests

    <Fact>
    Public Sub CommandLineCorrectFileWritesTheIniEncodingAndCopiesItsLog()
        ' The INI turns off the bad-character test and asks for ASCII records with Motorola
        ' (big-endian) length words.
        File.WriteAllText(ini, "OpBadChars=No" & vbLf & "Encoding=ASCII" & vbLf & "ByteOrder=Motorola" & vbLf)
        Dim good = X9Maker.Write(Path.Combine(dir, "good.x9"), False)
        Dim dest = Path.Combine(dir, "out.x9")
        ' Item1 of Run is the exit code, and 0 means the correction succeeded.
        Assert.Equal(0, Run("X9Qualifier.exe CorrectFile """ & good & """ """ & dest & """" & Switches()).Item1)
        ' ASCII records after big-endian (Motorola) length words
        Assert.Equal(New Byte() {0, 0, 0, 80, AscW("0"c), AscW("1"c)}, File.ReadAllBytes(dest).Take(6).ToArray())
        ' The run's log is copied into the results folder under the source name plus ".log".
        Assert.True(File.Exists(Path.Combine(dir, "results", "good.x9.log")))
        Assert.DoesNotContain("problem copying the log file", QLog())
    End Sub

    <Fact>
    Public Sub CommandLineTestFileRunsOnlyTheSelectedTests()
        ' The file type test alone: the bad character (a record format finding) is not looked for.
        File.WriteAllText(ini, "OpBadChars=No" & vbLf & "OpX937Format=No" & vbLf & "OpMissingImage=No" & vbLf & "OpType=Yes" & vbLf & "OpTypeEncoding=EBCDIC" & vbLf)
        ' With only the type test on and EBCDIC expected, the run ends with code 161 and the
        ' wrong-type failure.
        Assert.Equal(161, Run("X9Qualifier.exe TestFile """ & bad & """" & Switches()).Item1)
        Assert.Contains("Fail - File is wrong type.", QLog())
    End Sub

    <Fact>
    Public Sub CommandLineCorrectMicrRunsTheMicrMatchTest()
        ' MICR match reads the MICR line from the images: the imaging licence's, refused here.
        Dim dest = Path.Combine(dir, "micr.x9")
        ' The run ends with code 26 and writes no destination file.
        Assert.Equal(26, Run("X9Qualifier.exe CorrectMICR """ & bad & """ """ & dest & """" & Switches()).Item1)
        Assert.False(File.Exists(dest))
    End Sub

    <Fact>
    Public Sub TiffTabCorrectsAGreyTiff()
        Dim grey = Path.Combine(dir, "grey.tif")
        File.WriteAllBytes(grey, X9Maker.GreyTiff())
        Dim dest = Path.Combine(dir, "fixed.tif")
        ' The test assembly runs as the harness program with the "tiffcorrect" job. Item2 is its
        ' console output, where the status box appears after "status=".
        Dim output = Run("X9Qualifier.Tests.dll", "tiffcorrect", grey, dest).Item2
        Assert.Contains("status=Conversion was successful.", output)
        Using t = Tiff.Open(dest, "r")
            ' The file is reopened with LibTiff to confirm the output is CCITT Group 4.
            Assert.Equal(CInt(Compression.CCITTFAX4), t.GetField(TiffTag.COMPRESSION)(0).ToInt())
        End Using
    End Sub

    <Fact>
    Public Sub CommandLineTiffCorrectWritesIntoTheResultsFolder()
        ' Without a destination the corrected file takes the source's name in the results folder (-r).
        Dim grey = Path.Combine(dir, "grey.tif")
        File.WriteAllBytes(grey, X9Maker.GreyTiff())
        For Each func In {"TIFFCorrect", "TIFFImageCorrect"}
            Assert.Equal(0, Run("X9Qualifier.exe " & func & " """ & grey & """" & Switches()).Item1)
            Assert.True(File.Exists(Path.Combine(dir, "results", "grey.tif")), func)
            ' The file is deleted after each pass so the next function's existence check cannot
            ' pass on the earlier output.
            File.Delete(Path.Combine(dir, "results", "grey.tif"))
        Next
    End Sub

    <Fact>
    Public Sub TiffTabFolderRunReportsAFailedFile()
        Dim src = Directory.CreateDirectory(Path.Combine(dir, "in")).FullName
        ' b.tif holds an X9 file, not a TIFF, so one file in the folder fails among three grey
        ' TIFFs.
        X9Maker.Write(Path.Combine(src, "b.tif"), False)
        For Each name In {"a.tif", "c.tif", "d.tif"}
            File.WriteAllBytes(Path.Combine(src, name), X9Maker.GreyTiff())
        Next
        ' A "*.*" source selects the whole folder. The destination ends with a separator so it
        ' names a folder.
        Dim output = Run("X9Qualifier.Tests.dll", "tiffcorrect", Path.Combine(src, "*.*"), Path.Combine(dir, "out") & Path.DirectorySeparatorChar).Item2
        Assert.Contains("status=Conversion failed with an error of: ImageFailsX9ConformanceRule (30)", output)
    End Sub

    <Fact>
    Public Sub CorrectAllLeavesTheFormReadyAfterAnError()
        Dim grey = X9Maker.Write(Path.Combine(dir, "grey.x9"), False, X9Maker.GreyTiff())
        ' This job also puts 99999999999 into the repair threshold. idle=True requires no active
        ' operation and both Go buttons enabled again.
        Dim output = Run("X9Qualifier.Tests.dll", "correctall-overflow", grey, Path.Combine(dir, "corrected.x9")).Item2
        Assert.Contains("MessageBoxForm:X9.37 Correct All", output)
        Assert.Contains("idle=True", output)
    End Sub

    <Fact>
    Public Sub TiffTabReportsAnX9FileAsAnError()
        ' Given an X9 file, the TIFF tab reports conformance error 30 in its status.
        Dim output = Run("X9Qualifier.Tests.dll", "tiffcorrect", bad, Path.Combine(dir, "fixed.tif")).Item2
        Assert.Contains("status=Conversion failed with an error of: ImageFailsX9ConformanceRule (30)", output)
    End Sub

    <Fact>
    Public Sub HelpDiagnosticsListsTheModulesWithTheirPaths()
        Dim output = Run("X9Qualifier.Tests.dll", "diagnostics").Item2
        Assert.Contains("RtfForm:Diagnostics", output)
        ' The output must carry the native library's full path beside the test assembly.
        Assert.Contains(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "libAx9Lib64.so"), output)
    End Sub

    <Fact>
    Public Sub HelpLicenseAgreementOpensTheShippedFile()
        Assert.Contains("RtfForm:X9 Qualifier License", Run("X9Qualifier.Tests.dll", "license").Item2)
    End Sub
End Class
