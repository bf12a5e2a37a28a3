Imports Xunit

Public Class CGlobalTests

    <Fact>
    Public Sub GetNodeList_ReadsIdsAndRanges_AndGivesNothingForText()
        Reset()
        ' Only nodes 10, 12 and 20 have readings. A range such as 10-12 is therefore expected to
        ' yield just 10 and 12, while a single ID such as 3 is kept without a reading, and a
        ' repeated one appears once.
        For Each NodeID As Integer In {10, 12, 20}
            Reading("WGRData", "WTRReadings", NodeID, Now, 1, 1, 1, 1, 1)
        Next
        Dim Helper As New CGlobal

        Assert.Equal({3, 10, 12}, Helper.GetNodeList("3,10-12,3"))
        Assert.Equal({10, 12}, Helper.GetNodeList("9-15"))
        Assert.Equal({7}, Helper.GetNodeList("7"))
        Assert.Empty(Helper.GetNodeList(""))
        Assert.Null(Helper.GetNodeList("3,x"))
    End Sub

    <Fact>
    Public Sub GetCompressedData_KeepsTheEndsAndEachMoveBeyondOnePercentOfTheSpan()
        Dim Start As New DateTime(2026, 1, 1)
        Dim Data As New Dictionary(Of DateTime, Double)
        Dim Values As Double() = {5, 5, 5.3, 5, 9, 9, 9, 9.3, 9}
        For i As Integer = 0 To Values.Length - 1
            Data.Add(Start.AddMinutes(i), Values(i))
        Next

        ' Maps each kept timestamp back to its minute offset from Start, so the assertions compare
        ' plain integers.
        Dim Kept As Func(Of Integer, IEnumerable(Of Integer)) =
            Function(Delta) New CGlobal().GetCompressedData(Data, Delta).Keys.Select(Function(t) CInt((t - Start).TotalMinutes))

        ' With 40, only the two ends and the jump from 5 to 9 at minute 4 should survive. With 0,
        ' every change of value is kept, which means minutes 2, 3, 4, 7 and 8 besides minute 0.
        Assert.Equal({0, 4, 8}, Kept(40))
        Assert.Equal({0, 2, 3, 4, 7, 8}, Kept(0))
    End Sub
End Class
