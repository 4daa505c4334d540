#Region "Converter Juiceway values"
''' <summary>
''' Values form two unbroken ranges, 0 through 14 and -15 through -1, each used once, so every
''' integer from -15 to 14 converts to exactly one name and anything outside has none.
''' </summary>
Public Enum ConverterReturnCode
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
    ''' <summary>
    ''' Cancelled is -14, the negation of Timeout, so only the sign tells them apart.
    ''' </summary>
    Cancelled = -14

    ''' <summary>
    ''' From here the negative members are listed alphabetically, not by value.
    ''' </summary>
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

#End Region
