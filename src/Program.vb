''' <summary>
''' The start: opens the device, prints what it is, loads the configuration file given as the first
''' argument, reads one frame of each domain and prints what it holds.
''' </summary>
Module Program
    ''' <summary>
    ''' Main returns 1 at the first call that reports an error and 0 only after every call succeeds.
    ''' Failed has already closed the device by the time 1 is returned, so nothing after the failing
    ''' call runs.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' The same major, minor and build variables serve all three version queries. Each result
        ' is printed before the next query overwrites them.
        Dim major, minor, build, count, rate, timeBlock, frequencyBlock, timeRead, frequencyRead, memoryUsed As UInteger
        Dim text As New StringBuilder(256)
        Dim status As Short
        Dim valid As Integer

        If Failed("CcmOpen", CcmOpen()) Then Return 1
        If Failed("CcmGetDllVersion", CcmGetDllVersion(major, minor, build)) Then Return 1
        Console.WriteLine($"DLL version: {major}.{minor}.{build}")
        If Failed("CcmGetServiceVersion", CcmGetServiceVersion(major, minor, build)) Then Return 1
        Console.WriteLine($"Service version: {major}.{minor}.{build}")
        If Failed("CcmGetFirmwareVersion", CcmGetFirmwareVersion(major, minor, build)) Then Return 1
        Console.WriteLine($"Firmware version: {major}.{minor}.{build}")
        ' One 256-character builder serves the description, model and serial-number queries, and
        ' its Capacity is passed as the length the call may fill.
        If Failed("CcmGetDescription", CcmGetDescription(text, text.Capacity)) Then Return 1
        Console.WriteLine($"Description: {text}")
        If Failed("CcmGetModel", CcmGetModel(text, text.Capacity)) Then Return 1
        Console.WriteLine($"Model: {text}")
        If Failed("CcmGetSerialNumber", CcmGetSerialNumber(text, text.Capacity)) Then Return 1
        Console.WriteLine($"Serial number: {text}")
        If Failed("CcmGetMicrophoneCount", CcmGetMicrophoneCount(count)) Then Return 1
        Console.WriteLine($"Microphones: {count}")

        ' AndAlso skips the load when no argument is given, so the rate and block sizes below are
        ' read as the device holds them. Only a named file that fails to load ends the run with 1.
        If args.Length > 0 AndAlso Failed("CcmLoadConfiguration", CcmLoadConfiguration(New StringBuilder(args(0)))) Then Return 1

        If Failed("CcmGetSampleRate", CcmGetSampleRate(rate)) Then Return 1
        If Failed("CcmGetTimeDomainBlockSize", CcmGetTimeDomainBlockSize(timeBlock)) Then Return 1
        If Failed("CcmGetFrequencyDomainBlockSize", CcmGetFrequencyDomainBlockSize(frequencyBlock)) Then Return 1
        Console.WriteLine($"Sample rate: {rate} Hz, time-domain block: {timeBlock}, frequency-domain block: {frequencyBlock}")

        ' One frame of each domain: the time-domain one sample after sample, the frequency-domain
        ' one microphone after microphone.
        Dim timeFrame(CInt(timeBlock * count) - 1) As UInteger
        ' The time frame holds timeBlock samples for each microphone, and the frequency frame
        ' holds half of frequencyBlock. With blocks of 1024 and 8 microphones that is 8192 and
        ' 1024*8\2 = 4096 values.
        Dim frequencyFrame(CInt(frequencyBlock * count \ 2) - 1) As UInteger
        If Failed("CcmStartInput", CcmStartInput()) Then Return 1
        If Failed("CcmReadFrames", CcmReadFrames(timeFrame, frequencyFrame, timeFrame.Length, frequencyFrame.Length,
                                                 timeRead, frequencyRead, CCM_NO_TRANSPOSE, CCM_WAIT)) Then Return 1
        Console.WriteLine($"Frames read: {timeRead} time-domain, {frequencyRead} frequency-domain")

        ' BlockCopy moves raw bytes, four per element, so each unsigned word is reinterpreted as a
        ' signed sample. The word &HFFFFFFFF becomes -1, not 4294967295.
        Dim samples(timeFrame.Length - 1) As Integer
        Buffer.BlockCopy(timeFrame, 0, samples, 0, samples.Length * 4)
        Dim largest = Integer.MinValue
        ' In the untransposed layout microphone 0's sample i sits at i*count, e.g. sample 3 of 8
        ' microphones is index 24. Starting from Integer.MinValue lets any sample replace it.
        For i = 0 To CInt(timeBlock) - 1
            largest = Math.Max(largest, samples(i * CInt(count)))
        Next
        Console.WriteLine($"Microphone 0 largest sample: {largest}")

        Dim strongest = 0
        ' Microphone 0's bins are the first frequencyBlock/2 values. Bin 0 is the first guess, and
        ' the strict > keeps the lowest bin on ties.
        For bin = 1 To CInt(frequencyBlock \ 2) - 1
            If frequencyFrame(bin) > frequencyFrame(strongest) Then strongest = bin
        Next
        ' Bin b stands for b*rate/frequencyBlock Hz, and / gives a Double. At 25000 Hz with a
        ' block of 512, bin 20 prints 976.6.
        Console.WriteLine($"Microphone 0 strongest frequency: {strongest * rate / frequencyBlock:F1} Hz")

        If Failed("CcmGetStatus", CcmGetStatus(status, valid)) Then Return 1
        If Failed("CcmGetMemoryPercentUsed", CcmGetMemoryPercentUsed(memoryUsed)) Then Return 1
        ' X4 shows the 16-bit status in two's complement, so a status of -1 prints FFFF.
        Console.WriteLine($"Status: &H{status:X4}, memory used: {memoryUsed}%")
        If Failed("CcmStopInput", CcmStopInput()) Then Return 1
        If Failed("CcmClose", CcmClose()) Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' True when code is an error: then it prints the call's name, the code and its text, and closes
    ''' the device.
    ''' </summary>
    Private Function Failed(name As String, code As UInteger) As Boolean
        ' Only CCM_ERR_NONE counts as success; any other code is a failure.
        If code = CCM_ERR_NONE Then Return False
        Dim text As New StringBuilder(256)
        ' The error text is fetched before CcmClose, so no other call comes between the failure
        ' and its description. The results of this call and of CcmClose are not checked.
        CcmGetLastErrorString(text, text.Capacity)
        Console.WriteLine($"{name} failed: &H{code:X8} {text}")
        CcmClose()
        Return True
    End Function
End Module
