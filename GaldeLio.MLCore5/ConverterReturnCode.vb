''' <summary>
''' Result codes of a media conversion: 0 is success, 1 to 14 are job, file, platform and timeout
''' failures, and -1 to -15 are copy failures such as bad times, channels or files, with -14 marking
''' a cancelled copy.
''' </summary>
Public Enum ConverterReturnCode
    Cancelled = -14 ' copy cancelled

    ' Other errors
    Ok = 0
    NoJobFileSpecified = 1
    JobFileNotFound = 2
    SourceFileNotFound = 3
    InvalidFormat = 4
    MissingConverterDll = 5
    IoError = 6
    ConverterError = 7
    FileInUse = 8
    NoMovFile = 9
    NoTempFile = 10
    OsUnsupported = 11
    SourceFileInUse = 12
    RenameFailed = 13
    Timeout = 14

    ' Errors raised by call to CONVERTER_COPYMEDIAFILE
    DelExistingDestFileFail = -15
    InitCompressionFail = -9
    InvalidChannels = -4
    InvalidDestFile = -2
    InvalidDestinationFormat = -12
    InvalidEndTime = -7
    InvalidRetainTime = -13
    InvalidSamplerate = -3
    InvalidSourceFile = -1
    InvalidStartTime = -6
    NoDestFileFormat = -11
    OpenDestFileFail = -10
    OpenSourceFileFail = -5
    StartLaterThanEnd = -8
End Enum
