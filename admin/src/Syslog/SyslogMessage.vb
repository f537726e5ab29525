Namespace Syslog
''' <summary>
''' Syslog severity level
''' </summary>
Public Enum Level
    ''' <summary>
    ''' System is unusable (0)
    ''' </summary>
    Emergency = 0
    ''' <summary>
    ''' Action must be taken immediately (1)
    ''' </summary>
    Alert = 1
    ''' <summary>
    ''' Critical conditions (2)
    ''' </summary>
    Critical = 2
    ''' <summary>
    ''' Error conditions (3)
    ''' </summary>
    [Error] = 3
    ''' <summary>
    ''' Warning conditions (4)
    ''' </summary>
    Warning = 4
    ''' <summary>
    ''' Normal but significant condition (5)
    ''' </summary>
    Notice = 5
    ''' <summary>
    ''' Informational messages (6)
    ''' </summary>
    Information = 6
    ''' <summary>
    ''' Debug-level messages (7)
    ''' </summary>
    Debug = 7
End Enum
''' <summary>
''' Represents a syslog facility
''' </summary>
Public Enum Facility
    ''' <summary>
    ''' Kernel messages (0)
    ''' </summary>
    Kernel = 0
    ''' <summary>
    ''' User-level messages (1)
    ''' </summary>
    User = 1
    ''' <summary>
    ''' Mail system (2)
    ''' </summary>
    Mail = 2
    ''' <summary>
    '''System daemons (3)
    ''' </summary>
    Daemon = 3
    ''' <summary>
    '''Security/authorization messages (4)
    ''' </summary>
    Auth = 4
    ''' <summary>
    ''' Messages generated internally by syslog daemon (5)
    ''' </summary>
    Syslog = 5
    ''' <summary>
    ''' Line printer subsystem (6)
    ''' </summary>
    Lpr = 6
    ''' <summary>
    ''' Network news subsystem (7)
    ''' </summary>
    News = 7
    ''' <summary>
    ''' UUCP subsystem
    ''' </summary>
    UUCP = 8
    ''' <summary>
    ''' Clock daemon (9)
    ''' </summary>
    Cron = 9
    ''' <summary>
    ''' Local use 0 (16)
    ''' </summary>
    Local0 = 16
    ''' <summary>
    ''' Local use 1 (17)
    ''' </summary>
    Local1 = 17
    ''' <summary>
    ''' Local use 2 (18)
    ''' </summary>
    Local2 = 18
    ''' <summary>
    ''' Local use 3 (19)
    ''' </summary>
    Local3 = 19
    ''' <summary>
    ''' Local use 4 (20)
    ''' </summary>
    Local4 = 20
    ''' <summary>
    ''' Local use 5 (21)
    ''' </summary>
    Local5 = 21
    ''' <summary>
    ''' Local use 6 (22)
    ''' </summary>
    Local6 = 22
    ''' <summary>
    ''' Local use 7 (23)
    ''' </summary>
    Local7 = 23
End Enum

End Namespace
