''' <summary>
''' Defines the numeric codes for the CCM library, each formed by adding a group number to
''' CUSTOMER_ERROR_OFFSET. Only constants are declared, all UInteger like the values returned by
''' CcmGetLastError.
''' </summary>
Friend Module CcmErrors
    ''' <summary>
    ''' &amp;H20000000 is bit 29, the Win32 customer bit marking application-defined codes. Every
    ''' code below except CCM_ERR_NONE includes it, so code And Not CUSTOMER_ERROR_OFFSET gives the
    ''' local number; for example, CCM_ERR_IO &amp;H20000102 gives &amp;H102.
    ''' </summary>
    Public Const CUSTOMER_ERROR_OFFSET As UInteger = &H20000000

    ''' <summary>
    ''' Zero alone carries no offset, so success is tested by equality with CCM_ERR_NONE, not by
    ''' checking bit 29.
    ''' </summary>
    Public Const CCM_ERR_NONE As UInteger = &H0

    ''' <summary>
    ''' Codes fall into groups by the third hex digit: &amp;H1xx, &amp;H2xx, &amp;H3xx and
    ''' &amp;H4xx. The &amp;H1xx, &amp;H3xx and &amp;H4xx groups start at a BASE constant, while the
    ''' &amp;H2xx group has none and starts at MISSING_CONFIG. code And &amp;HF00 selects the group,
    ''' e.g. &amp;H2000030A And &amp;HF00 = &amp;H300.
    ''' </summary>
    Public Const CCM_ERR_HW_BASE As UInteger = &H20000100
    Public Const CCM_ERR_RESOURCES As UInteger = &H20000101
    Public Const CCM_ERR_IO As UInteger = &H20000102
    Public Const CCM_ERR_INVALID_PARAMETER As UInteger = &H20000103
    Public Const CCM_ERR_INVALID_HANDLE As UInteger = &H20000104
    Public Const CCM_ERR_INVALID_DEVICE As UInteger = &H20000105
    Public Const CCM_ERR_INVALID_COEFFICIENT As UInteger = &H20000106
    Public Const CCM_ERR_INVALID_SERVICE_REQUEST As UInteger = &H20000107
    Public Const CCM_ERR_USB_NOT_OPENED As UInteger = &H20000110
    ''' <summary>
    ''' Numbers within a group are not contiguous: &amp;H206 is absent here, as are &amp;H310 to
    ''' &amp;H317 and &amp;H31B below. A code falling inside a group's range is therefore not proof
    ''' that a constant names it.
    ''' </summary>
    Public Const CCM_ERR_MISSING_CONFIG As UInteger = &H20000200
    Public Const CCM_ERR_CONFIG_DATA_OVERFLOW As UInteger = &H20000201
    Public Const CCM_ERR_CONFIG_DATA_UNDERFLOW As UInteger = &H20000202
    Public Const CCM_ERR_CONFIG_INCOMPATIBLE As UInteger = &H20000203
    Public Const CCM_ERR_CONFIG_MISMATCH As UInteger = &H20000204
    Public Const CCM_ERR_CONFIG_NAME_OVERFLOW As UInteger = &H20000205
    Public Const CCM_ERR_PARAM_OUT_OF_RANGE As UInteger = &H20000207
    Public Const CCM_ERR_INVALID_APP_PARAMETER As UInteger = &H20000210

    Public Const CCM_ERR_BASE As UInteger = &H20000300
    Public Const CCM_ERR_UNKNOWN As UInteger = &H20000301
    Public Const CCM_ERR_DISCONNECTED As UInteger = &H20000302
    Public Const CCM_ERR_FLASH_NOT_READY As UInteger = &H20000303
    Public Const CCM_ERR_FLASH_READ_TIMEOUT As UInteger = &H20000304
    Public Const CCM_ERR_FLUSH_TIMEOUT As UInteger = &H20000305
    Public Const CCM_ERR_INIT_REG_READ As UInteger = &H20000306
    Public Const CCM_ERR_BAD_FLASH_ADDR As UInteger = &H20000307
    Public Const CCM_ERR_NOT_FOUND As UInteger = &H20000308
    Public Const CCM_ERR_NOT_OPENED As UInteger = &H20000309
    ''' <summary>
    ''' Numbering continues in hex past 9, so READ_TIMEOUT is &amp;H30A (778 after the offset is
    ''' removed) and directly follows NOT_OPENED at &amp;H309.
    ''' </summary>
    Public Const CCM_ERR_READ_TIMEOUT As UInteger = &H2000030A
    Public Const CCM_ERR_REGISTER_READ_FAIL As UInteger = &H2000030B
    Public Const CCM_ERR_UNABLE_TO_WRITE As UInteger = &H2000030C
    Public Const CCM_ERR_RAW_DATA_ERROR As UInteger = &H2000030D
    Public Const CCM_ERR_DEVICE_IN_USE As UInteger = &H2000030E
    Public Const CCM_ERR_UNKNOWN_SYSTEM As UInteger = &H2000030F
    Public Const CCM_ERR_CCM_NOT_AVAIL As UInteger = &H20000318
    Public Const CCM_ERR_USB_NOT_CONNECTED As UInteger = &H20000319
    Public Const CCM_ERR_CCM_POWER_OFF As UInteger = &H2000031A
    Public Const CCM_ERR_FRAMESIZE_INVALID As UInteger = &H2000031C
    Public Const CCM_ERR_FACTORY_CAL_EXISTS As UInteger = &H2000031D
    Public Const CCM_ERR_NOT_CALIBRATED As UInteger = &H2000031E
    Public Const CCM_ERR_CAMERA_NOT_OPENED As UInteger = &H2000031F

    Public Const CCM_ERR_SERVICE_BASE As UInteger = &H20000400
    Public Const CCM_ERR_SERVICE_UNKNOWN As UInteger = &H20000401
    Public Const CCM_ERR_UNABLE_TO_WRITE_CONFIG As UInteger = &H20000402
    Public Const CCM_ERR_BAD_DLL_MESSAGE As UInteger = &H20000403
    Public Const CCM_ERR_BAD_SERVICE_MESSAGE As UInteger = &H20000404
    Public Const CCM_ERR_DLL_MESSAGE_NOT_SENT As UInteger = &H20000405
    Public Const CCM_ERR_SERVICE_MESSAGE_NOT_SENT As UInteger = &H20000406
    Public Const CCM_ERR_BAD_SERVICE As UInteger = &H20000407
    Public Const CCM_ERR_SERVICE_UNAVAILABLE As UInteger = &H20000408
    Public Const CCM_ERR_IO_ACTIVE As UInteger = &H20000409
    ''' <summary>
    ''' INVALID_PIPE jumps from &amp;H409 to &amp;H410, and the timeouts start at &amp;H420, so
    ''' codes in this group are spaced by hex digit rather than by one.
    ''' </summary>
    Public Const CCM_ERR_INVALID_PIPE As UInteger = &H20000410
    Public Const CCM_ERR_BUFFER_TOO_SMALL As UInteger = &H20000411
    Public Const CCM_ERR_SERVICE_CONNECT_TIMEOUT As UInteger = &H20000420
    Public Const CCM_ERR_SERVICE_DISCONNECT_TIMEOUT As UInteger = &H20000421
    Public Const CCM_ERR_UNABLE_TO_CREATE_MUTEX As UInteger = &H20000422
    Public Const CCM_ERR_UNABLE_TO_OPEN_LOGFILE As UInteger = &H20000423
    Public Const CCM_ERR_UNABLE_TO_OPEN_CONFIG As UInteger = &H20000424
    Public Const CCM_ERR_BAD_PATH As UInteger = &H20000425
    Public Const CCM_ERR_LOGGING_ACTIVE As UInteger = &H20000426
End Module
