Imports System.IO

Friend Class XMLtoPDF

    Dim VBG As vbax9globals

    ''' <summary>
    ''' Both paths are read by TranslateXMLtoPDF, so the caller sets them before calling it.
    ''' </summary>
    Public x_InputXMLFilename As String = ""
    Public x_InputFormatFilename As String = ""

    ''' <summary>
    ''' Holds the 10-bit keystream register, kept in 0..1023; copyWithEncryption resets it to 1
    ''' through initRegister at the start of each copy.
    ''' </summary>
    Private nRegister As Int16 = 0

    Public Sub New(ByRef ax9globals As vbax9globals)
        VBG = ax9globals
    End Sub

    Public Function EnableXmlPdfLicense() As Integer
        Dim licenseKey = "YOUR-IBEX-RUNTIME-KEY"
        ibex4.licensing.Generator.GetVersion()
        ibex4.licensing.Generator.setRuntimeKey(licenseKey)

    End Function

    ''' <summary>
    ''' The data and format files are opened for reading, and the destination is created or
    ''' truncated before generation starts, so a failed generation leaves that file behind. Errors
    ''' while opening the files are not caught here; they propagate after the Finally block disposes
    ''' whatever was opened.
    ''' </summary>
    Public Function TranslateXMLtoPDF(DestPDFFilename As String) As Integer

        Dim InputDataFilename As String = x_InputXMLFilename
        Dim InputFormatFilename As String = x_InputFormatFilename
        Dim OutputPdfFilename As String = DestPDFFilename
        Dim dataStream As FileStream = Nothing
        Dim formatStream As FileStream = Nothing
        Dim pdfStream As FileStream = Nothing
        Try
        dataStream = New FileStream(InputDataFilename, FileMode.Open, FileAccess.Read)
        formatStream = New FileStream(InputFormatFilename, FileMode.Open, FileAccess.Read)
        pdfStream = New FileStream(OutputPdfFilename, FileMode.Create, FileAccess.Write)

        Try
            Dim engine = New ibex4.FODocument()
            engine.generate(dataStream, formatStream, pdfStream)
            dataStream.Close()
            formatStream.Close()
            pdfStream.Close()

        Catch e As Exception
            ' Only errors raised during generation or closing reach this handler, which reports
            ' them to the user instead of rethrowing.
            MessageBox.Show("There was a problem creating the output PDF file: " + OutputPdfFilename, "Create PDF Report")
        End Try

        Finally
        If dataStream IsNot Nothing Then dataStream.Dispose()
        If formatStream IsNot Nothing Then formatStream.Dispose()
        If pdfStream IsNot Nothing Then pdfStream.Dispose()
        End Try
    End Function

    Private Sub initRegister()
        nRegister = 1
    End Sub


    'A 10 bit rotating register is easy to use as a simple PRNG

    Private Function getNextState() As Byte
        ' The low 8 bits are the output; then the register shifts left and bit 0 takes bit 9 XOR
        ' bit 6. From 1 the outputs run 1, 2, 4, ..., 64. At 64 bit 6 is set, so the register
        ' becomes 128 + 1 = 129.
        Dim output As Byte
        Dim inputBit As Boolean
        output = nRegister Mod 256
        inputBit = (((nRegister And 512) <> 0) Xor ((nRegister And 64) <> 0))
        nRegister <<= 1
        nRegister = nRegister And 1023
        If inputBit = True Then
            nRegister += 1
        End If
        Return output
    End Function

    ''' <summary>
    ''' Each source byte is XORed with the next keystream byte. The stream restarts from 1 on every
    ''' call, so running the output through again restores the original bytes. An empty source gives
    ''' an empty destination.
    ''' </summary>
    Public Sub copyWithEncryption(ByVal src As String, ByVal dst As String)
        Dim src_encrypted As FileStream = File.OpenRead(src)
        Dim dst_unencrypted As FileStream = Nothing
        Try
        dst_unencrypted = File.Create(dst)
        Dim nextInt As Integer
        Dim nextInput, nextXor As Byte
        nextInt = 0

        nextInput = 0

        nextXor = 0

        initRegister()
        nextInt = src_encrypted.ReadByte
        ' ReadByte returns -1 at end of stream and 0..255 otherwise.
        Do While (nextInt <> -1)
            nextInput = nextInt Mod 256

            nextXor = getNextState

            nextInput = nextInput Xor nextXor

            dst_unencrypted.WriteByte(nextInput)

            nextInt = src_encrypted.ReadByte
        Loop
        Finally
        src_encrypted.Close()
        If dst_unencrypted IsNot Nothing Then dst_unencrypted.Close()
        End Try

    End Sub


End Class
