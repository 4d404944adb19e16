' The stand-in is one device per process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The device's jobs through the Declares of src/CcmApi.vb. Each test opens the device and closes it again.
''' </summary>
Public Class DeviceTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with an open device and ends
    ''' in Dispose.
    ''' </summary>
    Public Sub New()
        Assert.Equal(CCM_ERR_NONE, CcmOpen())
    End Sub

    ''' <summary>
    ''' The close result is not asserted, so a test that already closed the device, as Connection
    ''' does, still ends cleanly.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CcmClose()
    End Sub

    ''' <summary>
    ''' Starts input, reads with CCM_WAIT into both buffers and stops input.
    ''' </summary>
    Private Shared Sub ReadOnce(timeFrame As UInteger(), frequencyFrame As UInteger(), Optional transpose As UInteger = CCM_NO_TRANSPOSE)
        Dim timeRead, frequencyRead As UInteger
        Assert.Equal(CCM_ERR_NONE, CcmStartInput())
        ' Every step is asserted, so a failure inside stops the test. The counts of frames read
        ' are discarded.
        Assert.Equal(CCM_ERR_NONE, CcmReadFrames(timeFrame, frequencyFrame, timeFrame.Length, frequencyFrame.Length,
                                                 timeRead, frequencyRead, transpose, CCM_WAIT))
        Assert.Equal(CCM_ERR_NONE, CcmStopInput())
    End Sub

    <Fact>
    Public Sub Connection()
        Dim count As UInteger
        ' A second open while the device is open is refused. After a close, every call tested here
        ' reports CCM_ERR_NOT_OPENED.
        Assert.Equal(CCM_ERR_DEVICE_IN_USE, CcmOpen())
        Assert.Equal(CCM_ERR_NONE, CcmClose())
        Assert.Equal(CCM_ERR_NOT_OPENED, CcmGetMicrophoneCount(count))
    End Sub

    <Fact>
    Public Sub IdentityAndVersions()
        Dim major, minor, build, count As UInteger
        Dim text As New StringBuilder(256)
        Assert.Equal(CCM_ERR_NONE, CcmGetFirmwareVersion(major, minor, build))
        Assert.Equal("1.0.0", $"{major}.{minor}.{build}")
        Assert.Equal(CCM_ERR_NONE, CcmGetMicrophoneCount(count))
        Assert.Equal(8UI, count)
        Assert.Equal(CCM_ERR_NONE, CcmGetModel(text, text.Capacity))
        ' A 4-character limit is refused. The next line checks what the builder holds after the
        ' model query followed by this refused serial-number query.
        Assert.Equal(CCM_ERR_BUFFER_TOO_SMALL, CcmGetSerialNumber(text, 4))
        Assert.Equal("CCM-STAND-IN", text.ToString())
    End Sub

    <Fact>
    Public Sub ReceiverSettings()
        Dim value As UInteger
        Assert.Equal(CCM_ERR_NONE, CcmSetSampleRate(CCM_SAMPLERATE_25000))
        ' 12345 is not one of the rate constants. The refused set leaves the rate at 25000, as the
        ' get below shows.
        Assert.Equal(CCM_ERR_INVALID_PARAMETER, CcmSetSampleRate(12345))
        Assert.Equal(CCM_ERR_NONE, CcmGetSampleRate(value))
        Assert.Equal(CCM_SAMPLERATE_25000, value)
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainWindowType(CCM_FFT_WINDOW_HANNING))
        Assert.Equal(CCM_ERR_NONE, CcmGetFrequencyDomainWindowType(value))
        Assert.Equal(CCM_FFT_WINDOW_HANNING, value)
        Assert.Equal(CCM_ERR_NONE, CcmStartInput())
        ' Block sizes cannot change while input runs. Power-off is accepted with input running,
        ' and afterwards input cannot start.
        Assert.Equal(CCM_ERR_IO_ACTIVE, CcmSetTimeDomainBlockSize(CCM_FFT_BLOCKSIZE_512))
        Assert.Equal(CCM_ERR_NONE, CcmPowerOff())
        Assert.Equal(CCM_ERR_CCM_POWER_OFF, CcmStartInput())
    End Sub

    <Fact>
    Public Sub MicrophoneLocations()
        Dim coordinates(23) As UInteger, available As UInteger
        ' Eight microphones with three coordinates each fill 24 words. Skip(21) is microphone 7's
        ' triple, and a 3-word buffer is refused.
        Assert.Equal(CCM_ERR_NONE, CcmGetMicrophoneCoordinates(coordinates, 24, available))
        Assert.Equal(24UI, available)
        Assert.Equal({60UI, 20UI, 0UI}, coordinates.Skip(21))
        Assert.Equal(CCM_ERR_BUFFER_TOO_SMALL, CcmGetMicrophoneCoordinates(coordinates, 3, available))
    End Sub

    <Fact>
    Public Sub ConfigurationFiles()
        Dim fileName = Path.GetTempFileName(), rate As UInteger
        Assert.Equal(CCM_ERR_NONE, CcmSetSampleRate(CCM_SAMPLERATE_20000))
        Assert.Equal(CCM_ERR_NONE, CcmSaveConfiguration(New StringBuilder(fileName)))
        Assert.Equal(CCM_ERR_NONE, CcmSetSampleRate(CCM_SAMPLERATE_10000))
        Assert.Equal(CCM_ERR_NONE, CcmLoadConfiguration(New StringBuilder(fileName)))
        Assert.Equal(CCM_ERR_NONE, CcmGetSampleRate(rate))
        Assert.Equal(CCM_SAMPLERATE_20000, rate)
        Assert.Equal(CCM_ERR_UNABLE_TO_OPEN_CONFIG, CcmLoadConfiguration(New StringBuilder(fileName & ".missing")))
        ' The saved first line is kept with an invalid rate after it, and the rate is reported as
        ' invalid. Without that first line, even a valid rate is refused as incompatible.
        File.WriteAllText(fileName, File.ReadLines(fileName).First() & vbLf & "SampleRate 12345" & vbLf)
        Assert.Equal(CCM_ERR_INVALID_PARAMETER, CcmLoadConfiguration(New StringBuilder(fileName)))
        File.WriteAllText(fileName, "SampleRate 20000" & vbLf)
        Assert.Equal(CCM_ERR_CONFIG_INCOMPATIBLE, CcmLoadConfiguration(New StringBuilder(fileName)))
    End Sub

    <Fact>
    Public Sub ErrorHandling()
        Dim text As New StringBuilder(64)
        Assert.Equal(CCM_ERR_INVALID_PARAMETER, CcmSetTimeDomainBlockSize(100))
        Assert.Equal(CCM_ERR_INVALID_PARAMETER, CcmGetLastError())
        CcmGetLastErrorString(text, text.Capacity)
        Assert.Equal("CCM_ERR_INVALID_PARAMETER", text.ToString())
        ' A length of 8 yields only the first seven characters.
        CcmGetLastErrorString(text, 8)
        Assert.Equal("CCM_ERR", text.ToString())
    End Sub

    <Fact>
    Public Sub Acquisition()
        ' 8192 words are 1024 samples times 8 microphones; 4096 are 512 bins times 8.
        Dim timeFrame(8191), transposed(8191), frequencyFrame(4095), timeRead, frequencyRead As UInteger
        ReadOnce(timeFrame, frequencyFrame)
        Dim spectrum = frequencyFrame.Take(512).ToList()
        ' The expected bin is frequency*block/rate, here round(1000*1024/50000) = round(20.48) =
        ' 20.
        Assert.Equal(CInt(Math.Round(1000 * 1024 / 50000)), spectrum.IndexOf(spectrum.Max()))
        ReadOnce(transposed, frequencyFrame, CCM_TRANSPOSE)
        ' The transposed layout is microphone after microphone. Index j is microphone j\1024 at
        ' sample j Mod 1024, which sits at sample*8+microphone untransposed; j=1025 maps to index
        ' 9.
        Assert.Equal(Enumerable.Range(0, 8192).Select(Function(j) timeFrame((j Mod 1024) * 8 + j \ 1024)), transposed)
        ' 100 words is less than one frame, so the read is refused even with input stopped and no
        ' wait.
        Assert.Equal(CCM_ERR_BUFFER_TOO_SMALL, CcmReadFrames(timeFrame, frequencyFrame, 100, 4096, timeRead, frequencyRead,
                                                             CCM_NO_TRANSPOSE, CCM_NO_WAIT))
    End Sub

    <Fact>
    Public Sub FrameBuffers()
        Dim timeFrame(511), frequencyFrame(4095), frames, free As UInteger
        Assert.Equal(CCM_ERR_PARAM_OUT_OF_RANGE, CcmSetTimeDomainFrameBufferSize(0))
        ' A buffer of two 64-sample frames fills within the 50 ms sleep. Both slots are free
        ' before input starts and none are free after it stops, and the overflow bit is set.
        Assert.Equal(CCM_ERR_NONE, CcmSetTimeDomainFrameBufferSize(2))
        Assert.Equal(CCM_ERR_NONE, CcmSetTimeDomainBlockSize(CCM_FFT_BLOCKSIZE_64))
        Assert.Equal(CCM_ERR_NONE, CcmGetTimeDomainFrameBufferAvailable(free))
        Assert.Equal(2UI, free)
        Assert.Equal(CCM_ERR_NONE, CcmStartInput())
        Threading.Thread.Sleep(50)
        Assert.Equal(CCM_ERR_NONE, CcmStopInput())
        Assert.Equal(CCM_ERR_NONE, CcmGetTimeDomainFramesAvailable(frames))
        Assert.Equal(CCM_ERR_NONE, CcmGetTimeDomainFrameBufferAvailable(free))
        Assert.Equal((2UI, 0UI), (frames, free))
        Dim status As Short, valid As Integer
        Assert.Equal(CCM_ERR_NONE, CcmGetStatus(status, valid))
        Assert.True((status And CCM_STATUS_OVERFLOW) <> 0)
        ' 512 words is one frame of 64 samples times 8 microphones. A frequency length of 0 takes
        ' no frequency frame, and reading one frame frees one slot.
        Assert.Equal(CCM_ERR_NONE, CcmReadFrames(timeFrame, frequencyFrame, 512, 0, frames, free, CCM_NO_TRANSPOSE, CCM_NO_WAIT))
        Assert.Equal(CCM_ERR_NONE, CcmGetTimeDomainFrameBufferAvailable(free))
        Assert.Equal(1UI, free)
    End Sub

    <Fact>
    Public Sub FrameSelectionAndWindows()
        Dim timeFrames, frequencyFrames, count As UInteger
        Assert.Equal(CCM_ERR_NONE, CcmSetTimeDomainBlockSize(CCM_FFT_BLOCKSIZE_64))
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainBlockSize(CCM_FFT_BLOCKSIZE_64))
        Assert.Equal(CCM_ERR_NONE, CcmSetTimeDomainFrameBufferSize(1024))
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainFrameBufferSize(1024))
        ' One time-domain frame of four is kept; frequency-domain frames overlap, so twice as many
        ' come due, and two of four are kept.
        Assert.Equal(CCM_ERR_NONE, CcmSetTimeDomainSkipFrames(3))
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainOverlapEnabled(CCM_ENABLED))
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainTakeFrames(2))
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainSkipFrames(2))
        Assert.Equal(CCM_ERR_NONE, CcmStartInput())
        Threading.Thread.Sleep(50)
        Assert.Equal(CCM_ERR_NONE, CcmStopInput())
        Assert.Equal(CCM_ERR_NONE, CcmGetTimeDomainFramesAvailable(timeFrames))
        Assert.Equal(CCM_ERR_NONE, CcmGetFrequencyDomainFramesAvailable(frequencyFrames))
        ' Per four time frames due, one time frame and four frequency frames are kept. The range
        ' allows frequencyFrames from 4t-3 to 4t, e.g. 37 to 40 when t is 10.
        Assert.InRange(frequencyFrames + 3UI, 4UI * timeFrames, 4UI * timeFrames + 3UI)

        ' 512 words are 64 samples times 8 microphones; 256 are 32 bins times 8.
        Dim timeFrame(511), rectangular(255), custom(255) As UInteger, coefficients(63) As Double
        ReadOnce(timeFrame, rectangular)
        coefficients(0) = 2
        Assert.Equal(CCM_ERR_INVALID_COEFFICIENT, CcmSetFrequencyDomainCustomWindowCoefficients(coefficients, 64, count))
        Array.Fill(coefficients, 0.5)
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainCustomWindowCoefficients(coefficients, 64, count))
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainWindowType(CCM_FFT_WINDOW_CUSTOM))
        ReadOnce(timeFrame, custom)
        Assert.NotEqual(rectangular, custom)
        ' With every coefficient 0.5, each value should be half the earlier one. Doubling it may
        ' miss by one through rounding, e.g. 101 read as 50 gives -1.
        Assert.All(Enumerable.Range(0, 256), Sub(i) Assert.InRange(2 * CLng(custom(i)) - rectangular(i), -1, 1))
    End Sub

    <Fact>
    Public Sub Logging()
        Dim logFile = Path.GetTempFileName()
        Dim timeFrame(8191), frequencyFrame(4095) As UInteger
        Assert.Equal(CCM_ERR_BAD_PATH, CcmSetLogfilePath(""))
        Assert.Equal(CCM_ERR_NONE, CcmSetLogfilePath(logFile))
        Assert.Equal(CCM_ERR_NONE, CcmSetTimeDomainLoggingEnabled(CCM_ENABLED))
        ReadOnce(timeFrame, frequencyFrame)
        Dim logged = File.ReadAllBytes(logFile)
        ' The log holds one frame as raw 4-byte words, so word 100 starts at byte offset 400.
        Assert.Equal(8192 * 4, logged.Length)
        Assert.Equal(timeFrame(100), BitConverter.ToUInt32(logged, 400))
    End Sub

    <Fact>
    Public Sub StatusAndMemory()
        Dim status As Short, valid As Integer, used As UInteger
        Assert.Equal(CCM_ERR_NONE, CcmSetFrequencyDomainFrameBufferEnabled(CCM_DISABLED))
        Assert.Equal(CCM_ERR_NONE, CcmStartInput())
        Threading.Thread.Sleep(100)
        Assert.Equal(CCM_ERR_NONE, CcmGetStatus(status, valid))
        ' A negative Short means bit 15 is set. Input is left running until Dispose closes the
        ' device.
        Assert.True(status < 0)
        Assert.True((status And CCM_STATUS_MEMORY_FULL) <> 0 AndAlso (status And CCM_STATUS_RUNNING) <> 0)
        Assert.Equal(CCM_ERR_NONE, CcmGetMemoryPercentUsed(used))
        Assert.Equal(100UI, used)
    End Sub
End Class
