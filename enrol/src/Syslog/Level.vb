' Syslog severities in the standard numbering, from 0 (most severe) to 7.
Namespace Syslog
Public Enum Level
    Emergency = 0
    Alert = 1
    Critical = 2
    [Error] = 3
    Warning = 4
    Notice = 5
    Information = 6
    Debug = 7
End Enum
End Namespace
