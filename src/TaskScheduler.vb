' Declares schedule frequencies and week-of-month positions, with the Last variants numbered
' explicitly.
Imports System.Management

Enum ScheduleType
    Daily
    Weekly
    Monthly
End Enum

Enum WhichDays
    First
    Second
    Third
    Fourth
    Fifth
    Last = 7
    LastFourth = 5
    LastFifth = 6
End Enum
