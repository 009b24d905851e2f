Public Enum enLogMode
    Simple = 10
    IncludeWebDetails = 20

End Enum
Public Enum enCacheType
    Regular = 1
    SemiPermanent = 2
    SetModifiedToStartOfMonth = 19
    SetModifiedToStartOfYear = 21
End Enum

''' <summary>
''' Stored as Short, so any added value must stay within -32768 to 32767.
''' </summary>
Public Enum cPageMessageType As Short
    Critical = 1000
    UserError = 500
    Message = 50
End Enum



Public Enum enErrorReason
    NotSpecified = 0
    Suppressed = 10

    ''' <summary>
    ''' These values equal the HTTP status codes 400, 500, 404 and 302.
    ''' </summary>
    BadRequest = 400
    GenericError = 500
    NotFound = 404
    Moved = 302
End Enum

Public Enum enLogFileMode
    Accumulate = 10 ' logs content is added to a single file - the logs folder should be cycled to archive older logs so file size is managable

    ''' <summary>
    ''' Cycle values equal the days in each period: 7, 30, 90 and 365.
    ''' </summary>
    CycleEveryWeek = 7 '  30 logs are kept 
    CycleEveryMonth = 30 ' 3 months is around 90 update files
    CycleEveryQuarter = 90 ' about 1 year is stored 
    CycleEveryYear = 365
End Enum

''' <summary>
''' Declaration order is not value order: Debug is 0, NotSpecified is -1, and Message through
''' UnhandledError are 1 to 4.
''' </summary>
Public Enum enLogLevel
    Debug = 0

    'product log areas
    LoginAudit = 10
    ProductLoginAudit = 20

    Message = 1 ' 0-20 generic
    ErrorCondition = 2 ' errors encountered and handled that need attention
    ErrorUser = 3 ' user mad a mistake - input error or logged off a session - in most cases these are lower priority than an "ErrorCondition"
    UnhandledError = 4 ' code crashed - this is the bad stuff - however compared to "ErrorCondition" these are severely violating coders assumptions and could point to intrusion attempts

    StatPage = 50 ' page load times and other general performance statistics

    SQLQUeryPerformance = 500
    ' Email contains copies of emailed content and is useful for auditing trails
    Email = 60 'contains email address, subject and time sent
    ContentUpdateAcceptance = 70
    Resource = 80 'contains resource accessed (page name, datadetail is ) file, subject and time sent

    NotSpecified = -1


    GenericWS = 100 ' the message to be logged goes in a seperate file (not TSV based)


    '1000 series
    ThreadDetails = 1000 ' thread start and end

    '10000 series - generic stats 
    Stats = 10000 ' the message to be logged goes in a seperate file (not TSV based)

    ' SPECIAL CODE for client side handling 
    ClientSideError = 20100 'handle all client side errors

    ClientSideLog = 20200
End Enum

Public Enum enSQLPerformanceLog
    None = 0
    LogFile = 1
    LogFilePlusCounter = 2
    Counter = 3
    LogFileDetailed = 5
End Enum

''' <summary>
''' No explicit values, so Ascending is 0 and Descending is 1.
''' </summary>
Public Enum SortOrder
    Ascending
    Descending
End Enum
