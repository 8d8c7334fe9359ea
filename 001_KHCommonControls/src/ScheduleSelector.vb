' Enumerations describing a recurring schedule: how often it repeats, how it ends, the daily,
' monthly and yearly pattern choices, and ordinals from first to last. Each member has an explicit
' number starting at zero, so its stored integer does not depend on declaration order.
#Region " Imports "

Imports System.Windows
Imports System.Windows.Controls

#End Region ' Imports

#Region " Schedule Selector - User Interface Elements "

Public Enum enumScheduleFrequency
    Once = 0
    Daily = 1
    Weekly = 2
    Monthly = 3
    Yearly = 4
End Enum

Public Enum enumScheduleEndType
    EndBy = 0
    EndAfter = 1
    NoEndDate = 2
End Enum

Public Enum enumScheduleInstance
    first = 0
    second = 1
    third = 2
    fourth = 3
    last = 4
End Enum

Public Enum enumScheduleDailyType
    EveryXDay = 0
    EveryWeekday = 1
End Enum

Public Enum enumScheduleMonthlyType
    DayXOfEveryY = 0
    TheXYOfEveryZ = 1
End Enum

Public Enum enumScheduleYearlyType
    OnMonthXDayY = 0
    TheXYOfY = 1
End Enum

#End Region ' Schedule Selector - User Interface Elements
