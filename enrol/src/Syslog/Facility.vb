' Syslog facility codes in the standard numbering, where Local0 to Local7 take 16 to 23 and 10 to
' 15 are not defined.
Namespace Syslog
Public Enum Facility
    Kernel = 0
    User = 1
    Mail = 2
    Daemon = 3
    Auth = 4
    Syslog = 5
    Lpr = 6
    News = 7
    UUCP = 8
    Cron = 9
    Local0 = 16
    Local1 = 17
    Local2 = 18
    Local3 = 19
    Local4 = 20
    Local5 = 21
    Local6 = 22
    Local7 = 23
End Enum
End Namespace
