Imports System.Text.RegularExpressions
Imports Xunit

Public Class Part004Tests

    ''' <summary>
    ''' Finds the first element in the row whose id ends in _Id_ plus a number, as grid controls are
    ''' numbered per row, and returns its text.
    ''' </summary>
    Private Shared Function Label(ByVal Row As String, ByVal Id As String) As String
        Return Regex.Match(Row, "_" & Id & "_\d+"">([^<]*)<").Groups(1).Value
    End Function

    <Fact>
    Public Sub FreezerStatus_EachRowTakesTheFirstRuleThatHolds()
        Reset()
        ' Each node meets one or more rules. Node 1 is also under its lower limit and node 9 also
        ' over its upper one, so the expected labels show which rule takes precedence.
        Node("WGRData", 1, 1, "Broken", Failed:=1, Lcl:=1)
        Node("WGRData", 5, 5, "Stuck", Config:="EnableVerify=True", Lcl:=1)
        Node("WGRData", 9, 9, "Cold", Lcl:=1, Ucl:=1)
        Node("WGRData", 13, 13, "Warm", Ucl:=1)
        Node("WGRData", 17, 17, "Silent")
        Node("WGRData", 21, 21, "Fine")
        Node("WGRData", 25, 25, "Moving", Config:="EnableVerify=True")
        For Each Device As Integer In {1, 5, 9, 13, 21, 25}
            Reading("WGRData", "WTRReadings_EngValue", Device, Now.AddMinutes(-5), 8.26, 12, 0, 0, -70)
            ' Every device with readings gets an old value of 5.0 three hours back. Node 5's later
            ' 5.0 leaves its value unchanged, while node 25's 6.0 moves it, so only node 5 is
            ' expected to read Verify.
            Sql("WGRData", "INSERT INTO Readings_EngValue VALUES (@p0, @p1, 5.0)", Device, Now.AddHours(-3))
        Next
        Sql("WGRData", "INSERT INTO Readings_EngValue VALUES (5, @p0, 5.0)", Now.AddHours(-1))
        Sql("WGRData", "INSERT INTO Readings_EngValue VALUES (25, @p0, 6.0)", Now.AddHours(-1))

        Dim Status As Page = Page.Open("004_part/src/Default.aspx")

        ' Each entry holds: node ID, row colour pattern, lblError, lblCS1 and lblReading1. The
        ' 8.26 reading shows as 8.3 at the default precision 1, and node 17, with no reading,
        ' shows an empty value.
        For Each Expected As String() In {New String() {"1", "LightPink", "Error", "Error", "8.3    -Error"},
                                          New String() {"5", "LightYellow", "Verify", "Verify", "8.3    -Verify"},
                                          New String() {"9", "PeachPuff", "Lower Ctl Limit", "OK", "8.3    -OK"},
                                          New String() {"13", "PeachPuff", "Upper Ctl Limit", "OK", "8.3    -OK"},
                                          New String() {"17", "LightGr[ae]y", "Inactive", "Inactive", ""},
                                          New String() {"21", "White", "OK", "OK", "8.3    -OK"},
                                          New String() {"25", "White", "OK", "OK", "8.3    -OK"}}
            Dim Row As String = Status.Row(Expected(0))
            Assert.Matches("background-color:" & Expected(1) & ";", Row)
            Assert.Equal(Expected(2), Label(Row, "lblError"))
            Assert.Equal(Expected(3), Label(Row, "lblCS1"))
            Assert.Equal(Expected(4), Label(Row, "lblReading1"))
        Next
    End Sub

    <Fact>
    Public Sub FreezerStatus_FormatsByPrecisionAndWordsTheDoorSwitch()
        Reset()
        ' Four devices, 1, 5, 9 and 13, each with a main node at precision 2, one at -1, one at 0,
        ' and a door node using one of these binary formats.
        Dim Doors As String() = {"BINARY-T/F", "BINARY-O/O", "BINARY-A/I", "BINARY-O/C"}
        For d As Integer = 0 To 3
            Dim Device As Integer = 1 + 4 * d
            Node("WGRData", Device, Device, "Freezer " & d, Precision:=2)
            Node("WGRData", Device + 1, Device, "High stage", Precision:=-1)
            Node("WGRData", Device + 2, Device, "Temperature", Precision:=0)
            Node("WGRData", Device + 3, Device, "Door", Detail:=Doors(d))
            ' The fourth reading alternates 0, 1, 0, 1. The expected words show that 0 gives a
            ' format's second word (FALSE, INACTIVE) and 1 its first (ON, OPEN).
            Reading("WGRData", "WTRReadings_EngValue", Device, Now.AddMinutes(-5), 8.256, 12, 0, d Mod 2, -70.6)
        Next

        Dim Status As Page = Page.Open("004_part/src/Default.aspx")

        Dim Words As String() = {"FALSE", "ON", "INACTIVE", "OPEN"}
        For d As Integer = 0 To 3
            Dim Row As String = Status.Row((1 + 4 * d).ToString())
            Assert.Equal(Words(d), Label(Row, "lblDoorSwitch"))
            ' Precision 2 turns 8.256 into 8.26, precision -1 leaves the label empty, and
            ' precision 0 rounds -70.6 to -71.
            Assert.Equal("8.26    -OK", Label(Row, "lblReading1"))
            Assert.Equal("", Label(Row, "lblReading2"))
            Assert.Equal("-71    -OK", Label(Row, "lblReading3"))
        Next
    End Sub

    <Fact>
    Public Sub UpsStatus_ListsBatteriesBanksAndStrings_AndGraphOpensTheGraphPage()
        Reset()
        Node("TALVITRAData", 20, 0, "B1_S1_BAT1")
        Node("TALVITRAData", 21, 0, "B1_S2_BAT1")
        Node("TALVITRAData", 22, 0, "B2_S1_BAT2")
        ' A node whose device ID is non-zero is expected to stay out of the battery drop-down,
        ' just as in the UPS graph test.
        Node("TALVITRAData", 30, 30, "Freezer")
        Reading("TALVITRAData", "WTRReadings", 20, Now, 13.25, 21, 0.02, 0, 0)

        Dim Status As Page = Page.Open("004_part/src/Default_UPS.aspx")

        Assert.Equal({"20-B1_S1_BAT1", "21-B1_S2_BAT1", "22-B2_S1_BAT2"}, Status.Options("Battery_DropDownList"))
        Assert.Equal({"B1", "B2"}, Status.Options("Bank_DropDownList"))
        Assert.Equal({"S1", "S2"}, Status.Options("String_DropDownList"))
        Assert.Contains("<td>13.25</td>", Status.Row("20"))
        ' The Graph button's form is posted to the graph page, as a cross-page postback would do,
        ' and the graph page must answer with its Show button.
        Dim Graph As Page = Status.PostTo(BaseUrl & "003_part/src/Graph_UPS_Latest.aspx", "Graph_Button", "Graph")
        Assert.Contains("Show_Button", Graph.Html)
    End Sub

    <Fact>
    Public Sub AlarmReset_ClearsEveryTripFlag()
        Reset()
        Node("TALVITRAData", 1, 1, "Low", Lcl:=1)
        Node("TALVITRAData", 2, 1, "High", Ucl:=1)
        Node("TALVITRAData", 3, 1, "Both", Lcl:=1, Ucl:=1)
        Dim Before As Page = Page.Open("004_part/src/AlarmReset.aspx")
        ' The flags give 1 + 1 + 2 = 4 ticked boxes before the reset.
        Assert.Equal(4, Regex.Matches(Before.Html, "checked=""checked""").Count)

        Dim After As Page = Before.Post("Button1", "Reset alarms")

        ' After the reset each of the three nodes still has its row, each with a single-digit
        ' cell, and no box stays ticked.
        Assert.Equal(3, Regex.Matches(After.Html, "<td>\d</td>").Count)
        Assert.DoesNotContain("checked=""checked""", After.Html)
    End Sub

    <Fact>
    Public Sub NewReadings_ShowsRawAndEngineeringReadings()
        Reset()
        Reading("WGRData", "WTRReadings", 3, Now, 1150, 0, 0, 0, 0)
        Reading("WGRData", "WTRReadings_EngValue", 3, Now, 11.5, 0, 0, 0, 0)

        Dim Readings As Page = Page.Open("004_part/src/New_readings.aspx")

        ' Splitting at GridView2's id leaves the raw grid in the first part and the engineering
        ' grid in the second, so each value is checked in its own grid.
        Dim Grids As String() = Readings.Html.Split({"id=""GridView2"""}, StringSplitOptions.None)
        Assert.Contains("<td>1150</td>", Grids(0))
        Assert.Contains("<td>11.5</td>", Grids(1))
    End Sub
End Class
