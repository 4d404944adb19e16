''' <summary>
''' Declares the managed entry points into the native CCMAPI.DLL and the numeric settings passed
''' through them. Every entry is a VB Declare, so the runtime binds it from the DLL on first call
''' and marshals strings as ANSI by default. Most entries return a UInteger and deliver values
''' through ByRef UInteger arguments. Get/Set pairs each read or write one receiver setting, and the
''' frame-reading and buffer calls move captured data into caller arrays. No handle is passed
''' between calls, so connection and input state live inside the DLL across CcmOpen, CcmStartInput,
''' CcmStopInput and CcmClose.
''' </summary>
Friend Module CcmApi

#Region "Constants"
    ''' <summary>
    ''' Window types are enumerated values 0 to 3, not bit flags. Pass exactly one to
    ''' CcmSetFrequencyDomainWindowType, and compare what CcmGetFrequencyDomainWindowType returns
    ''' with =, not And; And with CCM_FFT_WINDOW_RECTANGULAR is always zero.
    ''' </summary>
    Public Const CCM_FFT_WINDOW_RECTANGULAR As UInteger = &H0
    Public Const CCM_FFT_WINDOW_CUSTOM As UInteger = &H1
    Public Const CCM_FFT_WINDOW_HAMMING As UInteger = &H2
    Public Const CCM_FFT_WINDOW_HANNING As UInteger = &H3

    ''' <summary>
    ''' Status values are single-bit flags, combined and tested with And. For example, a word of
    ''' &amp;H2003 has RUNNING, OVERFLOW and LOGGING_ENA set but not VALID_MASK, since &amp;H2003
    ''' And &amp;H1000 = 0. CcmGetStatus returns the word as a Short, so with MEMORY_FULL set the
    ''' value is negative. And still finds the bit because both sides widen to Long, but an equality
    ''' test against CCM_STATUS_MEMORY_FULL fails (-32768 against 32768).
    ''' </summary>
    Public Const CCM_STATUS_RUNNING As UInteger = &H1
    Public Const CCM_STATUS_OVERFLOW As UInteger = &H2
    Public Const CCM_STATUS_VALID_MASK As UInteger = &H1000
    Public Const CCM_STATUS_LOGGING_ENA As UInteger = &H2000
    Public Const CCM_STATUS_MEMORY_FULL As UInteger = &H8000

    ''' <summary>
    ''' ENABLED/DISABLED and POWER_ON/OFF are the 1/0 values handed to the enabled and state
    ''' parameters declared below.
    ''' </summary>
    Public Const CCM_ENABLED As UInteger = &H1
    Public Const CCM_DISABLED As UInteger = &H0

    Public Const CCM_POWER_ON As UInteger = &H1
    Public Const CCM_POWER_OFF As UInteger = &H0

    ''' <summary>
    ''' Each sample-rate constant carries the rate in hertz as its literal value, so
    ''' CCM_SAMPLERATE_25000 is passed unchanged as sampleRateHz.
    ''' </summary>
    Public Const CCM_SAMPLERATE_10000 As UInteger = 10000
    Public Const CCM_SAMPLERATE_12500 As UInteger = 12500
    Public Const CCM_SAMPLERATE_20000 As UInteger = 20000
    Public Const CCM_SAMPLERATE_25000 As UInteger = 25000
    Public Const CCM_SAMPLERATE_40000 As UInteger = 40000
    Public Const CCM_SAMPLERATE_50000 As UInteger = 50000

    ''' <summary>
    ''' Block sizes are powers of two from 64 (2^6) to 2048 (2^11), each double the one before. The
    ''' constant is the element count itself, not an index into a table.
    ''' </summary>
    Public Const CCM_FFT_BLOCKSIZE_64 As UInteger = 64
    Public Const CCM_FFT_BLOCKSIZE_128 As UInteger = 128
    Public Const CCM_FFT_BLOCKSIZE_256 As UInteger = 256
    Public Const CCM_FFT_BLOCKSIZE_512 As UInteger = 512
    Public Const CCM_FFT_BLOCKSIZE_1024 As UInteger = 1024
    Public Const CCM_FFT_BLOCKSIZE_2048 As UInteger = 2048

    ''' <summary>
    ''' WAIT/NO_WAIT and TRANSPOSE/NO_TRANSPOSE are the 1/0 values for the last two arguments of
    ''' CcmReadFrames.
    ''' </summary>
    Public Const CCM_WAIT As UInteger = &H1
    Public Const CCM_NO_WAIT As UInteger = &H0

    Public Const CCM_TRANSPOSE As UInteger = &H1
    Public Const CCM_NO_TRANSPOSE As UInteger = &H0
#End Region

#Region "Functions"

#Region "Version and Device Information APIs"
    ''' <summary>
    ''' Each version getter writes through three ByRef UInteger pointers. A version such as 1.2.345
    ''' is therefore read from three caller variables after the call, not from the UInteger return
    ''' value.
    ''' </summary>
    Public Declare Function CcmGetDllVersion Lib "CCMAPI.DLL" (ByRef major As UInteger,
                                                               ByRef minor As UInteger,
                                                               ByRef build As UInteger) As UInteger
    Public Declare Function CcmGetServiceVersion Lib "CCMAPI.DLL" (ByRef major As UInteger,
                                                                   ByRef minor As UInteger,
                                                                   ByRef build As UInteger) As UInteger
    Public Declare Function CcmGetFirmwareVersion Lib "CCMAPI.DLL" (ByRef major As UInteger,
                                                                    ByRef minor As UInteger,
                                                                    ByRef build As UInteger) As UInteger
    ''' <summary>
    ''' StringBuilder arguments are marshaled as an ANSI character buffer that the DLL fills in
    ''' place. size tells the DLL how long that buffer is, so the StringBuilder must be created with
    ''' at least that capacity, e.g. New StringBuilder(256) paired with size 256.
    ''' </summary>
    Public Declare Function CcmGetDescription Lib "CCMAPI.DLL" (ByVal desc As StringBuilder,
                                                                ByVal size As UInteger) As UInteger
    Public Declare Function CcmGetModel Lib "CCMAPI.DLL" (ByVal model As StringBuilder,
                                                          ByVal size As UInteger) As UInteger
    Public Declare Function CcmGetSerialNumber Lib "CCMAPI.DLL" (ByVal sn As StringBuilder,
                                                                 ByVal size As UInteger) As UInteger
    Public Declare Function CcmGetMicrophoneCount Lib "CCMAPI.DLL" (ByRef count As UInteger) As UInteger


#End Region

#Region "Connection Control APIs"
    Public Declare Function CcmClose Lib "CCMAPI.DLL" () As UInteger
    Public Declare Function CcmOpen Lib "CCMAPI.DLL" () As UInteger

#End Region

#Region "Receiver Control APIs"
    Public Declare Function CcmSetPowerState Lib "CCMAPI.DLL" (ByVal state As UInteger) As UInteger
    Public Declare Function CcmPowerOff Lib "CCMAPI.DLL" () As UInteger
    Public Declare Function CcmSetSampleRate Lib "CCMAPI.DLL" (ByVal sampleRateHz As UInteger) As UInteger
    Public Declare Function CcmGetSampleRate Lib "CCMAPI.DLL" (ByRef sampleRateHz As UInteger) As UInteger
    Public Declare Function CcmSetTimeDomainBlockSize Lib "CCMAPI.DLL" (ByVal blockSize As UInteger) As UInteger
    Public Declare Function CcmGetTimeDomainBlockSize Lib "CCMAPI.DLL" (ByRef blockSize As UInteger) As UInteger
    Public Declare Function CcmSetTimeDomainEnabled Lib "CCMAPI.DLL" (ByVal enabled As UInteger) As UInteger
    Public Declare Function CcmGetTimeDomainEnabled Lib "CCMAPI.DLL" (ByRef enabled As UInteger) As UInteger
    Public Declare Function CcmSetFrequencyDomainBlockSize Lib "CCMAPI.DLL" (ByVal blockSize As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainBlockSize Lib "CCMAPI.DLL" (ByRef blockSize As UInteger) As UInteger
    Public Declare Function CcmSetFrequencyDomainEnabled Lib "CCMAPI.DLL" (ByVal enabled As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainEnabled Lib "CCMAPI.DLL" (ByRef enabled As UInteger) As UInteger
    Public Declare Function CcmSetFrequencyDomainWindowType Lib "CCMAPI.DLL" (ByVal windowType As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainWindowType Lib "CCMAPI.DLL" (ByRef windowType As UInteger) As UInteger
    Public Declare Function CcmSetFrequencyDomainLoggingEnabled Lib "CCMAPI.DLL" (ByVal enabled As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainLoggingEnabled Lib "CCMAPI.DLL" (ByRef enabled As UInteger) As UInteger
    Public Declare Function CcmSetTimeDomainLoggingEnabled Lib "CCMAPI.DLL" (ByVal enabled As UInteger) As UInteger
    Public Declare Function CcmGetTimeDomainLoggingEnabled Lib "CCMAPI.DLL" (ByRef enabled As UInteger) As UInteger

    ''' <summary>
    ''' The setter sends an ordinary ANSI string through LPStr. The getter passes a StringBuilder
    ''' with no size argument, so the DLL receives no buffer length and the StringBuilder's capacity
    ''' must cover the longest path it could write.
    ''' </summary>
    Public Declare Function CcmSetLogfilePath Lib "CCMAPI.DLL" (<MarshalAs(UnmanagedType.LPStr)> ByVal path As String) As UInteger
    Public Declare Function CcmGetLogfilePath Lib "CCMAPI.DLL" (ByVal path As StringBuilder) As UInteger

#End Region

#Region "Data Reading APIs"

    ''' <summary>
    ''' Both buffers are UInteger arrays, which are blittable, so the marshaler pins them and the
    ''' DLL writes frames straight into the caller's memory. The two Elements arguments state how
    ''' many UInteger slots each array offers and must not exceed its Length. The frame counts
    ''' actually delivered come back through the two ByRef arguments.
    ''' </summary>
    Public Declare Function CcmReadFrames Lib "CCMAPI.DLL" (ByVal timeDomainBuffer As UInteger(),
                                                            ByVal frequencyDomainBuffer As UInteger(),
                                                            ByVal timeDomainBufferElements As UInteger,
                                                            ByVal frequencyDomainBufferElements As UInteger,
                                                            ByRef timeDomainFramesRead As UInteger,
                                                            ByRef frequencyDomainFramesRead As UInteger,
                                                            ByVal timeDomainTranspose As UInteger,
                                                            ByVal wait As UInteger) As UInteger
    ''' <summary>
    ''' Both calls report a frame count through a ByRef argument, separately for each domain,
    ''' matching the two counts CcmReadFrames returns.
    ''' </summary>
    Public Declare Function CcmGetFrequencyDomainFramesAvailable Lib "CCMAPI.DLL" (ByRef frames As UInteger) As UInteger
    Public Declare Function CcmGetTimeDomainFramesAvailable Lib "CCMAPI.DLL" (ByRef frames As UInteger) As UInteger
    Public Declare Function CcmStartInput Lib "CCMAPI.DLL" () As UInteger
    Public Declare Function CcmStopInput Lib "CCMAPI.DLL" () As UInteger
#End Region

#Region "Status Query APIs"
    ''' <summary>
    ''' status is a 16-bit Short and valid a 32-bit Integer, so the native side receives pointers of
    ''' those widths rather than UInteger pointers like the other getters.
    ''' </summary>
    Public Declare Function CcmGetStatus Lib "CCMAPI.DLL" (ByRef status As Short,
                                                           ByRef valid As Integer) As UInteger
    Public Declare Function CcmGetMemoryPercentUsed Lib "CCMAPI.DLL" (ByRef memoryUsed As UInteger) As UInteger
#End Region

#Region "Configuration APIs"
    ''' <summary>
    ''' The file name travels as a StringBuilder, marshaled as an ANSI buffer, so it is sent as the
    ''' builder's current contents.
    ''' </summary>
    Public Declare Function CcmLoadConfiguration Lib "CCMAPI.DLL" (ByVal filename As StringBuilder) As UInteger
    Public Declare Function CcmSaveConfiguration Lib "CCMAPI.DLL" (ByVal filename As StringBuilder) As UInteger
#End Region

#Region "Error Handling APIs"
    ''' <summary>
    ''' These two are Subs, so the call itself returns nothing. CcmGetLastErrorString fills err up
    ''' to size like the other StringBuilder getters, and CcmGetLastError yields a UInteger of the
    ''' same type as the CcmErrors constants.
    ''' </summary>
    Public Declare Sub CcmSetExceptionsEnabled Lib "CCMAPI.DLL" (ByVal enabled As UInteger)
    Public Declare Function CcmGetLastError Lib "CCMAPI.DLL" () As UInteger
    Public Declare Sub CcmGetLastErrorString Lib "CCMAPI.DLL" (ByVal err As StringBuilder,
                                                               ByVal size As UInteger)
#End Region 'Error Handling APIs

#Region "Time Domain Frame Buffer Control APIs"
    ''' <summary>
    ''' Time-domain and frequency-domain frame buffers have matching setter and getter sets, each
    ''' taking or returning a single UInteger value.
    ''' </summary>
    Public Declare Function CcmSetTimeDomainFrameBufferEnabled Lib "CCMAPI.DLL" (ByVal enabled As UInteger) As UInteger
    Public Declare Function CcmSetTimeDomainFrameBufferSize Lib "CCMAPI.DLL" (ByVal frames As UInteger) As UInteger
    Public Declare Function CcmGetTimeDomainFrameBufferEnabled Lib "CCMAPI.DLL" (ByRef enabled As UInteger) As UInteger
    Public Declare Function CcmGetTimeDomainFrameBufferSize Lib "CCMAPI.DLL" (ByRef frames As UInteger) As UInteger
    Public Declare Function CcmGetTimeDomainFrameBufferAvailable Lib "CCMAPI.DLL" (ByRef available As UInteger) As UInteger
#End Region 'Time Domain Frame Buffer Control APIs

#Region "Frequency Domain Frame Buffer Control APIs"
    Public Declare Function CcmSetFrequencyDomainFrameBufferEnabled Lib "CCMAPI.DLL" (ByVal enabled As UInteger) As UInteger
    Public Declare Function CcmSetFrequencyDomainFrameBufferSize Lib "CCMAPI.DLL" (ByVal frames As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainFrameBufferEnabled Lib "CCMAPI.DLL" (ByRef enabled As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainFrameBufferSize Lib "CCMAPI.DLL" (ByRef frames As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainFrameBufferAvailable Lib "CCMAPI.DLL" (ByRef available As UInteger) As UInteger
#End Region 'Frequency Domain Frame Buffer Control APIs

#Region "Microphone Locations APIs"
    ''' <summary>
    ''' buffer is a pinned UInteger array written in place. maxCoords is the capacity passed in and
    ''' coordsAvail a count returned ByRef, so buffer's Length should be at least maxCoords.
    ''' </summary>
    Public Declare Function CcmGetMicrophoneCoordinates Lib "CCMAPI.DLL" (ByVal buffer As UInteger(),
                                                          ByVal maxCoords As UInteger,
                                                          ByRef coordsAvail As UInteger) As UInteger
#End Region 'Microphone Locations APIs

#Region "Frequency Domain Overlap/Skip APIs"
    ''' <summary>
    ''' Despite the Set name, coeffAvail is ByRef, so the DLL can write a count back. The Double
    ''' array is blittable and passed as a pointer to its first element, with maxCoeff stating how
    ''' many coefficients it holds.
    ''' </summary>
    Public Declare Function CcmSetFrequencyDomainCustomWindowCoefficients Lib "CCMAPI.DLL" (ByVal buffer As Double(),
                                                   ByVal maxCoeff As UInteger,
                                                   ByRef coeffAvail As UInteger) As UInteger
    ''' <summary>
    ''' Skip and take counts are plain frame numbers, set and read per domain. The time-domain
    ''' skip/take pair is also declared in this region.
    ''' </summary>
    Public Declare Function CcmSetFrequencyDomainOverlapEnabled Lib "CCMAPI.DLL" (ByVal enabled As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainOverlapEnabled Lib "CCMAPI.DLL" (ByRef enabled As UInteger) As UInteger
    Public Declare Function CcmSetFrequencyDomainSkipFrames Lib "CCMAPI.DLL" (ByVal frames As UInteger) As UInteger
    Public Declare Function CcmSetFrequencyDomainTakeFrames Lib "CCMAPI.DLL" (ByVal frames As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainSkipFrames Lib "CCMAPI.DLL" (ByRef frames As UInteger) As UInteger
    Public Declare Function CcmGetFrequencyDomainTakeFrames Lib "CCMAPI.DLL" (ByRef frames As UInteger) As UInteger
    Public Declare Function CcmSetTimeDomainSkipFrames Lib "CCMAPI.DLL" (ByVal frames As UInteger) As UInteger
    Public Declare Function CcmSetTimeDomainTakeFrames Lib "CCMAPI.DLL" (ByVal frames As UInteger) As UInteger
    Public Declare Function CcmGetTimeDomainSkipFrames Lib "CCMAPI.DLL" (ByRef frames As UInteger) As UInteger
    Public Declare Function CcmGetTimeDomainTakeFrames Lib "CCMAPI.DLL" (ByRef frames As UInteger) As UInteger
#End Region 'Frequency Domain Overlap/Skip APIs
#End Region 'Functions

End Module
