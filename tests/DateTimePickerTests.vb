''' <summary>
''' Tests the date-time picker widget by setting its date and time whole, by date or time alone and
''' part by part, then reading back its Value and attributes. Attributes are set either on the
''' picker directly or through SysSet, which goes the interpreter's way by runtime ID. NewPicker
''' registers the picker under ID 501 and SysSet addresses that same ID, so SysSet reaches a picker
''' only after NewPicker has run. SysSet clears the last error before setting, so the error it
''' returns comes from that one set.
''' </summary>
Public Class DateTimePickerTests
    ' A picker as a child widget on a shown form, registered under a runtime ID as the SYSTEM
    ' widget registers what it creates.
    Private Shared Function NewPicker(ByVal f As Form) As WDateTimePicker.WDateTimePicker
        Dim d As New WDateTimePicker.WDateTimePicker()
        d.Name = "Picker1"
        f.Controls.Add(d)
        f.Show()
        ' The ID 501 given here is the one SysSet puts in p.wid; a picker not registered under it
        ' could not be reached through SysSetBPlusAttribute.
        WidgetManagement.AddNamedWidget("Picker1", 501, d, 0)
        Return d
    End Function

    ' Sets an attribute the way the interpreter does, and returns the error it left.
    Private Shared Function SysSet(ByVal name As String, ByVal value As Object) As Errors
        ' Clearing first keeps an error left by an earlier call from being returned as this call's
        ' result.
        WidgetManagement.Report_Error(Errors.ERR_NO_ERROR)
        Dim p As New Param_Value(value)
        p.wid = 501
        WidgetManagement.SysSetBPlusAttribute(name, p)
        Return WidgetManagement.GetLastError()
    End Function

    <Fact>
    Public Sub DateAndTimeAsAWholeAndByParts()
        Using f As New Form()
            Dim d = NewPicker(f)
            d.Attribute("DateTimeString") = "2024-04-15 10:20:30"
            Assert.Equal(New Date(2024, 4, 15, 10, 20, 30), d.Value)
            Assert.Equal(d.Text, d.Attribute("DATETIMESTRING"))
            ' DateString takes only the date from its text: the 23:59:59 is dropped and the
            ' earlier 10:20:30 stays, giving 2025-01-02 10:20:30.
            d.Attribute("DateString") = "2025-01-02 23:59:59"
            Assert.Equal(New Date(2025, 1, 2, 10, 20, 30), d.Value)
            ' TimeString takes only the time: the 2000-06-06 is dropped, giving 2025-01-02
            ' 08:09:10.
            d.Attribute("TimeString") = "2000-06-06 08:09:10"
            Assert.Equal(New Date(2025, 1, 2, 8, 9, 10), d.Value)
            ' Read back, the two parts come as the current culture's short date and short time
            ' strings, not in the form they were set in.
            Assert.Equal(New Date(2025, 1, 2).ToShortDateString(), d.Attribute("DateString"))
            Assert.Equal(New Date(1, 1, 1, 8, 9, 10).ToShortTimeString(), d.Attribute("TimeString"))
            For Each part In {"Year=2026", "Month=3", "Day=4", "Hour=5", "Minute=6", "Second=7"}
                ' Each pair is split at "=" into the attribute name and its integer, so "Month=3"
                ' becomes SysSet("Month", 3).
                Assert.Equal(Errors.ERR_NO_ERROR, SysSet(part.Split("="c)(0), CInt(part.Split("="c)(1))))
            Next
            Assert.Equal(New Date(2026, 3, 4, 5, 6, 7), d.Value)
            Dim parts As New List(Of Integer)
            For Each n In {"YEAR", "MONTH", "DAY", "HOUR", "MINUTE", "SECOND"}
                parts.Add(CInt(d.Attribute(n)))
            Next
            Assert.Equal({2026, 3, 4, 5, 6, 7}, parts)
            ' DayOfWeek follows from the date: 2026-03-04 falls on a Wednesday.
            Assert.Equal(DayOfWeek.Wednesday, d.Attribute("DayOfWeek"))
        End Using
    End Sub

    <Fact>
    Public Sub APartThatMakesNoDateIsRefused()
        Using f As New Form()
            Dim d = NewPicker(f)
            d.Value = New Date(2024, 4, 15, 10, 0, 0)
            ' April has 30 days, so day 31 makes no date; hour 24 lies past 0 to 23.
            Assert.Equal(Errors.ERR_BPLUS_BADVALUE, SysSet("Day", 31))
            Assert.Equal(Errors.ERR_BPLUS_BADVALUE, SysSet("Hour", 24))
            ' DayOfWeek follows from the date and cannot be set.
            Assert.Equal(Errors.ERR_BPLUS_BADVALUE, SysSet("DayOfWeek", 0))
            d.Attribute("MaxDateString") = "2030-12-31"
            ' With the maximum at 2030-12-31, year 2031 would pass it.
            Assert.Equal(Errors.ERR_BPLUS_BADVALUE, SysSet("Year", 2031))
            ' None of the refused sets changed the value.
            Assert.Equal(New Date(2024, 4, 15, 10, 0, 0), d.Value)
        End Using
    End Sub

    <Fact>
    Public Sub PropertyGridShowsTheVisiblePropertiesOnly()
        Using f As New Form()
            Dim d = NewPicker(f)
            ' TypeDescriptor gives the properties a property grid lists, so Millisecond is kept
            ' out of the grid while DateTimeString is shown.
            Dim grid = ComponentModel.TypeDescriptor.GetProperties(d)
            Assert.NotNull(grid("DateTimeString"))
            Assert.Null(grid("Millisecond"))
            ' Setting Year through its descriptor, as the grid does, changes the picker's date.
            grid("Year").SetValue(d, 2001)
            Assert.Equal(2001, d.Value.Year)
        End Using
    End Sub
End Class
