Namespace Global.eTimeTrackLiteLibrary.Data.Master
    Public Class ShiftRotationMaster
        Public Property BeginDay As Date
        ''' <summary>
        ''' Day1 to Day31 are declared in text order (Day1, Day10, Day11 …). Declaration order has
        ''' no effect on the code.
        ''' </summary>
        Public Property Day1 As String
        Public Property Day10 As String
        Public Property Day11 As String
        Public Property Day12 As String
        Public Property Day13 As String
        Public Property Day14 As String
        Public Property Day15 As String
        Public Property Day16 As String
        Public Property Day17 As String
        Public Property Day18 As String
        Public Property Day19 As String
        Public Property Day2 As String
        Public Property Day20 As String
        Public Property Day21 As String
        Public Property Day22 As String
        Public Property Day23 As String
        Public Property Day24 As String
        Public Property Day25 As String
        Public Property Day26 As String
        Public Property Day27 As String
        Public Property Day28 As String
        Public Property Day29 As String
        Public Property Day3 As String
        Public Property Day30 As String
        Public Property Day31 As String
        Public Property Day4 As String
        Public Property Day5 As String
        Public Property Day6 As String
        Public Property Day7 As String
        Public Property Day8 As String
        Public Property Day9 As String
        ''' <summary>
        ''' BeginDay and EndDay are Dates that start as Date.MinValue, and nothing here orders them.
        ''' </summary>
        Public Property EndDay As Date
        Public Property SaturdayWeeklyOff As String
        ''' <summary>
        ''' ShiftId1 to ShiftId31 are reached by name through CallByName in Shiftidlist. Renaming
        ''' any of them breaks that property at run time, not at compile time.
        ''' </summary>
        Public Property ShiftId1 As Integer
        Public Property ShiftId10 As Integer
        Public Property ShiftId11 As Integer
        Public Property ShiftId12 As Integer
        Public Property ShiftId13 As Integer
        Public Property ShiftId14 As Integer
        Public Property ShiftId15 As Integer
        Public Property ShiftId16 As Integer
        Public Property ShiftId17 As Integer
        Public Property ShiftId18 As Integer
        Public Property ShiftId19 As Integer
        Public Property ShiftId2 As Integer
        Public Property ShiftId20 As Integer
        Public Property ShiftId21 As Integer
        Public Property ShiftId22 As Integer
        Public Property ShiftId23 As Integer
        Public Property ShiftId24 As Integer
        Public Property ShiftId25 As Integer
        Public Property ShiftId26 As Integer
        Public Property ShiftId27 As Integer
        Public Property ShiftId28 As Integer
        Public Property ShiftId29 As Integer
        Public Property ShiftId3 As Integer
        Public Property ShiftId30 As Integer
        Public Property ShiftId31 As Integer
        Public Property ShiftId4 As Integer
        Public Property ShiftId5 As Integer
        Public Property ShiftId6 As Integer
        Public Property ShiftId7 As Integer
        Public Property ShiftId8 As Integer
        Public Property ShiftId9 As Integer
        ''' <summary>
        ''' ShiftId1 to ShiftId31 as one comma list, the form the rotation is generated from; setting it
        ''' fills them in order and sets the ones after the list to 0.
        ''' </summary>
        Public Property Shiftidlist As String
            Get
                ' Ids(30) gives 31 slots, indices 0 to 30, one for each ShiftId.
                Dim Ids(30) As String
                For i As Integer = 1 To 31
                    ' CallByName reads the property named "ShiftId" & i by late binding, and an
                    ' unset id gives "0". For example, ShiftId1=5, ShiftId2=7 and the rest unset
                    ' give "5,7,0,…,0" with 31 values.
                    Ids(i - 1) = CStr(CallByName(Me, "ShiftId" & i, CallType.Get))
                Next
                ' The joined result always has exactly 31 values and 30 commas.
                Return String.Join(",", Ids)
            End Get
            Set(ByVal value As String)
                ' Appending "" turns Nothing into an empty string, so Split does not fail. An
                ' empty value then splits into one empty element, which Val reads as 0.
                Dim Ids() As String = (value & "").Split(","c)
                ' The loop always visits all 31 ids, so ids past the end of the list are reset to
                ' 0 rather than kept.
                For i As Integer = 1 To 31
                    ' Val reads leading numeric text and gives 0 otherwise, so "3,x,9" sets 3, 0
                    ' and 9. Entries beyond the 31st are ignored. CInt rounds, so "2.7" becomes 3,
                    ' and a value too large for Integer throws OverflowException.
                    CallByName(Me, "ShiftId" & i, CallType.Let, If(i <= Ids.Length, CInt(Val(Ids(i - 1))), 0))
                Next
            End Set
        End Property
        Public Property ShiftRotationMasterId As Integer
        Public Property ShiftRotationMasterName As String
        Public Property ShiftRotationMasterType As String
        ''' <summary>
        ''' SundayWeeklyOff and SaturdayWeeklyOff are strings, and nothing here restricts their
        ''' values.
        ''' </summary>
        Public Property SundayWeeklyOff As String
        Public Property WeeklyOff1 As String
        Public Property WeeklyOff2 As String
        ''' <summary>The same value as WeeklyOff1, the day name stored with the master.</summary>
        Public Property WhichDayWeeklyOff1 As String
            Get
                ' There is no separate field behind this property; it reads WeeklyOff1 directly,
                ' so both names always return the same value.
                Return WeeklyOff1
            End Get
            Set(ByVal value As String)
                ' Writing either WhichDayWeeklyOff1 or WeeklyOff1 changes the same stored value.
                WeeklyOff1 = value
            End Set
        End Property
        ''' <summary>The same value as WeeklyOff2, the day name stored with the master.</summary>
        Public Property WhichDayWeeklyOff2 As String
            Get
                ' This reads WeeklyOff2 directly, so the two names never disagree.
                Return WeeklyOff2
            End Get
            Set(ByVal value As String)
                ' Writing here changes WeeklyOff2 itself.
                WeeklyOff2 = value
            End Set
        End Property
        ''' <summary>
        ''' WhichSaturDay is a free string with no checking here.
        ''' </summary>
        Public Property WhichSaturDay As String
    End Class
End Namespace
