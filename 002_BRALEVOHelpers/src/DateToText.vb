''' <summary>
''' Turns a time span, or the gap between two dates, into English text: either an exact breakdown
''' over a chosen range of units or one rough phrase. TimeSpanToDateUnit uses fixed unit sizes (a
''' 365-day year, a 30-day month, 100 such years to a century). The exact breakdown peels whole
''' units from the highest unit to the lowest, and the date overloads take the absolute difference
''' and then add "ago" or "in" depending on which date is later.
''' </summary>
Public Module DateToText
    ''' <summary>
    ''' Values grow as units shrink, so a larger number means a smaller unit; the swap in
    ''' GetDateDifferenceInWords relies on this ordering.
    ''' </summary>
    Public Enum DateUnits
        Century = 10
        Decade = 20
        Year = 30
        Month = 40
        Day = 50
        Hour = 60
        Minute = 70
        Second = 80
        Millisecond = 90
    End Enum

    ''' <summary>
    ''' Divides by a fixed tick count per unit, with a day being 864,000,000,000 ticks; for example,
    ''' 36,000,000,000 ticks in Hour gives 1.0. Any unknown unit divides by 1.
    ''' </summary>
    Public Function TimeSpanToDateUnit(Ticks As Long, toUnit As DateUnits) As Double
        Dim ticksInUnit As Long

        Select Case toUnit
            Case DateUnits.Century : ticksInUnit = 31536000000000000
            Case DateUnits.Decade : ticksInUnit = 3153600000000000
            Case DateUnits.Year : ticksInUnit = 315360000000000
            Case DateUnits.Month : ticksInUnit = 25920000000000
            Case DateUnits.Day : ticksInUnit = 864000000000
            Case DateUnits.Hour : ticksInUnit = 36000000000
            Case DateUnits.Minute : ticksInUnit = 600000000
            Case DateUnits.Second : ticksInUnit = 10000000
            Case DateUnits.Millisecond : ticksInUnit = 10000
            Case Else : ticksInUnit = 1
        End Select

        Return Ticks / ticksInUnit
    End Function

    Public Function GetDateDifferenceInWords(ts As TimeSpan, Optional lowestUnit As DateUnits = DateUnits.Minute, Optional highestUnit As DateUnits = DateUnits.Year) As String
        ' A lower enum value is a larger unit, so, for example, lowest Year with highest Minute
        ' gets swapped to lowest Minute with highest Year.
        If lowestUnit < highestUnit Then
            Dim swapUnit As DateUnits = lowestUnit
            lowestUnit = highestUnit
            highestUnit = swapUnit
        End If

        Dim remainingTicks As Long

        ' Units above highestUnit see zero ticks and come out 0; the full tick count is loaded at
        ' highestUnit, which absorbs everything above it, and each smaller unit gets what is left.
        ' For example, 400 days with highest Year gives 1 year, then 35 days giving 1 month, then
        ' 5 days.
        If highestUnit = DateUnits.Century Then remainingTicks = ts.Ticks Else remainingTicks = 0
        ' Convert.ToInt32 throws OverflowException when a count exceeds Integer range, which can
        ' happen for long spans with a small highest unit such as Minute.
        Dim Centuries As Integer = Convert.ToInt32(Math.Floor(TimeSpanToDateUnit(remainingTicks, DateUnits.Century)))
        If highestUnit = DateUnits.Decade Then remainingTicks = ts.Ticks Else remainingTicks = remainingTicks - (Centuries * 31536000000000000)
        Dim Decades As Integer = Convert.ToInt32(Math.Floor(TimeSpanToDateUnit(remainingTicks, DateUnits.Decade)))
        If highestUnit = DateUnits.Year Then remainingTicks = ts.Ticks Else remainingTicks = remainingTicks - (Decades * 3153600000000000)
        Dim Years As Integer = Convert.ToInt32(Math.Floor(TimeSpanToDateUnit(remainingTicks, DateUnits.Year)))
        If highestUnit = DateUnits.Month Then remainingTicks = ts.Ticks Else remainingTicks = remainingTicks - (Years * 315360000000000)
        Dim Months As Integer = Convert.ToInt32(Math.Floor(TimeSpanToDateUnit(remainingTicks, DateUnits.Month)))
        If highestUnit = DateUnits.Day Then remainingTicks = ts.Ticks Else remainingTicks = remainingTicks - (Months * 25920000000000)
        Dim Days As Integer = Convert.ToInt32(Math.Floor(TimeSpanToDateUnit(remainingTicks, DateUnits.Day)))
        If highestUnit = DateUnits.Hour Then remainingTicks = ts.Ticks Else remainingTicks = remainingTicks - (Days * 864000000000)
        Dim Hours As Integer = Convert.ToInt32(Math.Floor(TimeSpanToDateUnit(remainingTicks, DateUnits.Hour)))
        If highestUnit = DateUnits.Minute Then remainingTicks = ts.Ticks Else remainingTicks = remainingTicks - (Hours * 36000000000)
        Dim Minutes As Integer = Convert.ToInt32(Math.Floor(TimeSpanToDateUnit(remainingTicks, DateUnits.Minute)))
        If highestUnit = DateUnits.Second Then remainingTicks = ts.Ticks Else remainingTicks = remainingTicks - (Minutes * 600000000L)
        Dim Seconds As Integer = Convert.ToInt32(Math.Floor(TimeSpanToDateUnit(remainingTicks, DateUnits.Second)))
        If highestUnit = DateUnits.Millisecond Then remainingTicks = ts.Ticks Else remainingTicks = remainingTicks - (Seconds * 10000000L)
        ' Milliseconds are rounded with CInt rather than floored like the other units.
        Dim Millisecond As Integer = CInt(TimeSpanToDateUnit(remainingTicks, DateUnits.Millisecond))

        ' Each entry is {count converted to text, unit name}, kept from largest to smallest unit
        ' because the loop below depends on that order.
        Dim lstNums As New List(Of String())
        'set order
        lstNums.Add({Centuries, DateUnits.Century.ToString})
        lstNums.Add({Decades, DateUnits.Decade.ToString})
        lstNums.Add({Years, DateUnits.Year.ToString})
        lstNums.Add({Months, DateUnits.Month.ToString})
        lstNums.Add({Days, DateUnits.Day.ToString})
        lstNums.Add({Hours, DateUnits.Hour.ToString})
        lstNums.Add({Minutes, DateUnits.Minute.ToString})
        lstNums.Add({Seconds, DateUnits.Second.ToString})
        lstNums.Add({Millisecond, DateUnits.Millisecond.ToString})

        Dim startAdding As Boolean = False
        Dim endAdding As Boolean = False
        Dim result As String = ""
        ' Output starts at highestUnit and stops after lowestUnit; zero counts are skipped, a
        ' count of 1 keeps the singular name, other counts go through Pluralizer, and parts are
        ' joined with ", ". If every count in range is zero, the result is empty.
        For Each val() As String In lstNums
            If startAdding = False And val(1).ToString.ToLower = highestUnit.ToString.ToLower Then
                startAdding = True
            End If

            If startAdding = True And endAdding = False Then
                If CDbl(val(0)) = 1 Then
                    result = BRALEVO.Helpers.Core.ConcatCSV(result, val(0) & " " & val(1).ToLower, ", ")
                ElseIf CDbl(val(0)) <> 0 Then
                    result = BRALEVO.Helpers.Core.ConcatCSV(result, val(0) & " " & BRALEVO.Helpers.Pingularizer.Pluralizer.Pluralize(val(1).ToLower), ", ")
                End If
            End If

            If endAdding = False And val(1).ToString.ToLower = lowestUnit.ToString.ToLower Then
                endAdding = True
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Picks one phrase from total seconds: under 60 seconds, under 2 minutes, under 45 minutes,
    ''' under 2 hours, under a day, under 2 days ("yesterday"), under 30 days, under 360 days
    ''' (months as Days/30), else years as Days/365. For example, 100 days gives "3 months".
    ''' </summary>
    Public Function GetDateDifferenceApproximate(ts As TimeSpan) As String
        Dim totals As Double = ts.TotalSeconds

        Dim result As String = ""

        Select Case totals
            Case Is < 60
                ' Below 60 total seconds, the Seconds component equals the whole count, so zero
                ' gives "0 seconds".
                result = If(ts.Seconds = 1, "one second", Convert.ToString(ts.Seconds) & " seconds")
            Case Is < 120
                result = "a minute"
            Case Is < 2700
                result = Convert.ToString(ts.Minutes) & " minutes"
            Case Is < 7200
                result = "an hour"
            Case Is < 86400
                result = Convert.ToString(ts.Hours) & " hours"
            Case Is < 172800
                result = "yesterday"
            Case Is < 2592000
                result = Convert.ToString(ts.Days) & " days"
            Case Is < 31104000
                Dim months As Integer = Convert.ToInt32(Math.Floor(ts.Days / 30))
                result = If(months <= 1, "one month", months & " months")
            Case Else
                ' Spans from 360 to 364 days floor to 0 years and still read "one year" because of
                ' the <= 1 test.
                Dim years As Integer = Convert.ToInt32(Math.Floor(ts.Days / 365))
                result = If(years <= 1, "one year", years & " years")
        End Select

        Return result
    End Function

    ''' <summary>
    ''' The magnitude ignores which date is first; the direction only picks the defaults, "... ago"
    ''' when compareToDate is later and "in ..." otherwise, including for equal dates.
    ''' </summary>
    Public Function GetDateDifferenceInWords(dateToBeCompared As Date, compareToDate As Date, Optional prefix As String = Nothing, Optional suffix As String = Nothing, Optional lowestUnit As DateUnits = DateUnits.Minute, Optional highestUnit As DateUnits = DateUnits.Year) As String
        Dim ts As New TimeSpan(System.Math.Abs(compareToDate.Ticks - dateToBeCompared.Ticks))

        ' Defaults apply only when both are Nothing; if one is given, the other Nothing
        ' concatenates as empty text.
        If IsNothing(prefix) And IsNothing(suffix) Then
            If compareToDate > dateToBeCompared Then
                prefix = ""
                suffix = " ago"
            Else
                prefix = "in "
                suffix = ""
            End If
        End If

        Return prefix & BRALEVO.Helpers.GetDateDifferenceInWords(ts, lowestUnit, highestUnit) & suffix
    End Function

    Public Function GetDateDifferenceInWordsApproximate(dateToBeCompared As Date, compareToDate As Date, Optional prefix As String = Nothing, Optional suffix As String = Nothing) As String
        If IsNothing(dateToBeCompared) Then Return ""

        Dim result As String = ""

        Dim ts As New TimeSpan(System.Math.Abs(compareToDate.Ticks - dateToBeCompared.Ticks))
        result = BRALEVO.Helpers.GetDateDifferenceApproximate(ts)

        If IsNothing(prefix) And IsNothing(suffix) Then
            If compareToDate > dateToBeCompared Then
                prefix = ""
                suffix = " ago"
            Else
                prefix = "in "
                suffix = ""
            End If
        End If

        ' The same 1 to 2 day range reads "tomorrow" when dateToBeCompared is the later date.
        If compareToDate < dateToBeCompared AndAlso result.ToLower = "yesterday" Then result = "tomorrow"

        ' "yesterday" and "tomorrow" already carry their direction, so they are returned without
        ' prefix or suffix.
        If Not (result = "yesterday" Or result = "tomorrow") Then
            result = prefix & result & suffix
        End If

        Return result
    End Function
End Module
