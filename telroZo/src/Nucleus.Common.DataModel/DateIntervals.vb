Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' The unit an age or a span is counted in (Person.CalcEletkor). The singular and plural
    ''' names are the same unit: Year, Years and dFull count completed years; Month, Months and
    ''' MonthsAndYears completed months; Day and Days days.
    ''' </summary>
    Public Enum DateIntervals
        Day
        Days
        Month
        Months
        MonthsAndYears
        Year
        Years
        dFull
    End Enum

End Namespace
