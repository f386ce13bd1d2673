''' <summary>
''' The jobs of one script file, through LDScript.
''' </summary>
Public Class ScriptTests
    Inherits InAFolder

    ''' <summary>
    ''' The script's LastError is the assertion message, so a failed open reports why.
    ''' </summary>
    Private Shared Function Opened(ByVal path As String) As LDScript
        Dim script As New LDScript
        Assert.True(script.OpenScript(path) = 0, script.LastError)
        Return script
    End Function

    <Fact> Public Sub OpenScriptReadsEveryTable()
        Dim path = MakeBlank(IO.Path.Combine(folder, "pick.mdb"))
        ' True in WaitatEachPoint reads back as -1, the integer value of True, and the date comes
        ' back in its string form.
        Sql(path, "UPDATE InfoTable SET HeadType = @p0, LoopName = @p1, UID = @p2, Version = @p3, WaitatEachPoint = @p4, ReleasedDate = @p5, NumberofPoints = @p6, ScalingFactor = @p7, ScriptType = @p8",
            3, "Pick", 42, "2.1", True, #1/15/2026#, 1, 100, 2)
        ' Only L3 is set; Vars holds L1 to L10 at indexes 0 to 9, so it appears as Vars(2), while
        ' L10 keeps the blank file's defaults.
        Sql(path, "UPDATE Variables SET Description = @p0, MinValue = @p1, MaxValue = @p2, Value = @p3, InUse = @p4 WHERE ID = 'L3'", "gap", -20, 900, 450, True)
        ' The arguments are SeqNo, then the fifteen line values in the order asserted below, then
        ' the comment; a Null comment reads back as an empty string.
        InsertLine(path, 1, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, "first")
        InsertLine(path, 2, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, Nothing)
        Sql(path, "UPDATE SimData SET OvertravelBond1 = 21, Bond1X = 22, Bond1Y = 23, Bond1Z = 24, Bond1Theta = 25, Bond2X = 26, Bond2Y = 27, Bond2Z = 28, Bond2Theta = 29")

        Dim script = Opened(path)

        Assert.Equal(path, script.FileName)
        Assert.Equal("None", script.LastError)
        With script.Info
            Assert.Equal({3, 42, -1, 1, 100, 2}, {.HeadType, .UID, .WaitatEachPoint, .NumberofPoints, .ScalingFactor, .ScriptType})
            Assert.Equal({"Pick", "2.1", CStr(#1/15/2026#)}, {.LoopName, .Version, .ReleasedDate})
        End With
        Assert.Equal(New LDScript.ScriptVariable With {.VarName = "L3", .Description = "gap", .Min = -20, .Max = 900, .Default_Value = 450, .InUse = 1}, script.Vars(2))
        Assert.Equal(New LDScript.ScriptVariable With {.VarName = "L10", .Description = "none", .Min = 0, .Max = 10000, .Default_Value = 100, .InUse = 0}, script.Vars(9))
        Assert.Equal(2S, script.ScriptLines.Count)
        With script.ScriptLines.GetItem(1).Data
            Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15}, {.RefSel, .Mode, .X, .Y, .Z, .Theta, .ThetaOffset, .RoundingPercent,
                .RotationType, .Operation, .TearFeed, .UltrasonicPower, .V_percent, .A_percent, .J_percent})
        End With
        Assert.Equal({"first", ""}, {script.ScriptLines.GetItem(1).Comment, script.ScriptLines.GetItem(2).Comment})
        With script.SimData
            Assert.Equal({21, 22, 23, 24, 25, 26, 27, 28, 29}, {.simOt, .x1, .y1, .z1, .th1, .x2, .y2, .z2, .th2})
        End With
    End Sub

    <Fact> Public Sub OpenScriptFailsOnMissingFileOrTable()
        Dim script As New LDScript
        Dim missing = IO.Path.Combine(folder, "missing.mdb")
        ' A missing file fails with -1 and its path in LastError, and is not created; a file that
        ' lacks a table fails with that table named.
        Assert.Equal(-1S, script.OpenScript(missing))
        Assert.Contains("Error Opening " & missing, script.LastError)
        Assert.False(IO.File.Exists(missing))

        Dim path = MakeBlank(IO.Path.Combine(folder, "nosim.mdb"))
        Sql(path, "DROP TABLE SimData")
        Assert.Equal(-1S, script.OpenScript(path))
        Assert.Contains("SimData", script.LastError)
    End Sub

    <Fact> Public Sub OpenScriptUpgradesAnOlderFile()
        ' The older file has no ScalingFactor column, and opening it multiplies stored lengths by
        ' 100: L1's range of 1 to 50 with 3 becomes 100 to 5000 with 300, and X 21474835 becomes
        ' 2147483500, while the line's Theta of 7 stays 7 and the sim data thetas are scaled.
        Dim path = MakeOlder(IO.Path.Combine(folder, "old.mdb"))

        ' Opening twice gives the same values: the first open writes the scaled values and
        ' ScalingFactor back to the file, as the queries after the loop show, so the second open
        ' does not scale them again.
        For Each script In {Opened(path), Opened(path)}
            Assert.Equal(100S, script.Info.ScalingFactor)
            With script.Vars(0)
                Assert.Equal({100, 5000, 300, 1}, {.Min, .Max, .Default_Value, .InUse})
            End With
            With script.ScriptLines.GetItem(1).Data
                ' 21474836 is MARKER_VALUE / 100 and is kept; Theta and the selections are not scaled.
                Assert.Equal({2147483500, 21474836, -500, 7, 200, 1000, 600, 800, 2000, 3000, 4000, 1, 2, 3, 4},
                    {.X, .Y, .Z, .Theta, .ThetaOffset, .RoundingPercent, .TearFeed, .UltrasonicPower, .V_percent, .A_percent, .J_percent,
                     .RefSel, .Mode, .RotationType, .Operation})
            End With
            With script.SimData
                Assert.Equal({100, 200, 300, 400, 500, 600, 700, 800, 900}, {.simOt, .x1, .y1, .z1, .th1, .x2, .y2, .z2, .th2})
            End With
        Next
        Assert.Equal(100L, Sql(path, "SELECT ScalingFactor FROM InfoTable"))
        Assert.Equal(300L, Sql(path, "SELECT Value FROM Variables WHERE ID = 'L1'"))
        Assert.Equal(2147483500L, Sql(path, "SELECT x FROM LoopTable"))
        Assert.Equal(900L, Sql(path, "SELECT Bond2Theta FROM SimData"))
    End Sub

    <Fact> Public Sub OpenScriptLeavesAReadOnlyOlderFileAsItWas()
        Dim path = MakeOlder(IO.Path.Combine(folder, "old.mdb"))
        Dim before = IO.File.ReadAllBytes(path)
        ' A read-only file is still scaled in memory, but its bytes stay untouched.
        IO.File.SetAttributes(path, IO.FileAttributes.ReadOnly)

        Dim script = Opened(path)

        Assert.Equal(300, script.Vars(0).Default_Value)
        Assert.Equal(2147483500, script.ScriptLines.GetItem(1).Data.X)
        Assert.Equal(before, IO.File.ReadAllBytes(path))
        ' Cleared so that the file is not left read-only when Dispose deletes the folder.
        IO.File.SetAttributes(path, IO.FileAttributes.Normal)
    End Sub

    <Fact> Public Sub SaveWritesWhatOpenReadsBack()
        ' MakeScript saves through LDScript's setters and SaveAs, so this reads back what a save
        ' wrote.
        Dim path = MakeScript(folder, "Pick", 42)
        Dim script = Opened(path)

        With script.Info
            Assert.Equal({"Pick", "2.1", CStr(#1/15/2026#)}, {.LoopName, .Version, .ReleasedDate})
            Assert.Equal({1, 42, 2, 100}, {.HeadType, .UID, .NumberofPoints, .ScalingFactor})
        End With
        Assert.Equal(New LDScript.ScriptVariable With {.VarName = "L1", .Description = "speed", .Min = 0, .Max = 1000, .Default_Value = 500, .InUse = 1}, script.Vars(0))
        Assert.Equal(New LDScript.ScriptVariable With {.VarName = "L10", .Description = "none", .Min = 0, .Max = 10000, .Default_Value = 100, .InUse = 0}, script.Vars(9))
        Assert.Equal(2S, script.ScriptLines.Count)
        ' Comments are compared apart from Data, so the lines here are built with empty comments.
        Assert.Equal({NewLine(100, "").Data, NewLine(200, "").Data}, {script.ScriptLines.GetItem(1).Data, script.ScriptLines.GetItem(2).Data})
        Assert.Equal({"approach", "bond"}, {script.ScriptLines.GetItem(1).Comment, script.ScriptLines.GetItem(2).Comment})
        Assert.Equal(New LDScript.SimulationStruct With {.simOt = 11, .x1 = 12, .y1 = 13, .z1 = 14, .th1 = 15, .x2 = 16, .y2 = 17, .z2 = 18, .th2 = 19}, script.SimData)

        ' Save again, into a file whose Variables rows are gone: the lines are written anew, not added
        ' to, the ten variables are added back, and only InUse = 1 is stored as in use.
        Sql(path, "DELETE FROM Variables")
        Dim vars = LoadedVars(script)
        vars.Vars(1).InUse = 2
        script.SetVars(vars)
        script.ScriptLines.Add(NewLine(300, "lift"))
        ' Save writes to the file the script was opened from.
        Assert.Equal(0S, script.Save())
        script = Opened(path)
        Assert.Equal(3S, script.ScriptLines.Count)
        Assert.Equal({1, 0}, {script.Vars(0).InUse, script.Vars(1).InUse})
        Assert.Equal("L10", script.Vars(9).VarName)

        Dim missing = IO.Path.Combine(folder, "missing.mdb")
        ' SaveAs does not create a missing file: it returns -1 and names the path.
        Assert.Equal(-1S, script.SaveAs(missing))
        Assert.Contains("Error Saving " & missing, script.LastError)
    End Sub

    <Fact> Public Sub ReloadReadsTheFileAgain()
        Dim path = MakeOlder(IO.Path.Combine(folder, "old.mdb"))
        Dim script = Opened(path)

        ' Reloading an upgraded file does not scale it again: L1 stays 300 and X stays 2147483500.
        Assert.Equal(0S, script.Reload())
        Assert.Equal(1S, script.ScriptLines.Count)
        Assert.Equal(300, script.Vars(0).Default_Value)
        Assert.Equal(2147483500, script.ScriptLines.GetItem(1).Data.X)

        Sql(path, "UPDATE LoopTable SET x = 7")
        ' A change made in the file shows after Reload, and the count stays 1, so the lines are
        ' replaced rather than added to.
        Assert.Equal(0S, script.Reload())
        Assert.Equal(1S, script.ScriptLines.Count)
        Assert.Equal(7, script.ScriptLines.GetItem(1).Data.X)
    End Sub

    ''' <summary>
    ''' Validate checks an in-use variable's range against the one loaded, here 0 to 1000: 100 to
    ''' 900 lies inside it.
    ''' </summary>
    <Fact> Public Sub ValidateAcceptsASetWithinTheLoadedRanges()
        Dim script = Opened(MakeScript(folder, "Pick", 1))
        Dim vars = LoadedVars(script)
        vars.Vars(0).Min = 100
        vars.Vars(0).Max = 900
        ' L2 is not in use, so its range is not checked.
        vars.Vars(1).Min = 50000

        Assert.Equal(0S, script.Validate(vars))
        Assert.Equal("None", script.LastError)
    End Sub

    <Fact> Public Sub ValidateRefusesEachWayASetCanBeWrong()
        Dim script = Opened(MakeScript(folder, "Pick", 1))
        ' Each case starts from freshly loaded variables, so that only its one change is tested.
        Dim refuses = Sub(expected As String, change As Action(Of LDScript.ScriptVarStruct))
                          Dim vars = LoadedVars(script)
                          change(vars)
                          Assert.Equal(-1S, script.Validate(vars))
                          Assert.Equal(expected, script.LastError)
                      End Sub
        ' L4 is not in use in the file, so turning it on is inconsistent; the other cases leave
        ' L1's range of 0 to 1000 with Min -1, Max 1001 or a default of 1001.
        refuses("Inconsistent InUse Flag detected", Sub(v) v.Vars(3).InUse = 1)
        refuses("Script Variable Out of Range", Sub(v) v.Vars(0).Min = -1)
        refuses("Script Variable Out of Range", Sub(v) v.Vars(0).Max = 1001)
        refuses("Script Variable Out of Range", Sub(v) v.Vars(0).Default_Value = 1001)
    End Sub

    <Fact> Public Sub TheStructuresCarryTheValuesLoaded()
        Dim script = Opened(MakeScript(folder, "Pick", 42))

        Assert.Equal(script.Vars(0), LoadedVars(script).Vars(0))
        Assert.Equal(script.Vars(9), LoadedVars(script).Vars(9))
        Dim info As LDScript.ScriptInfo
        script.GetScriptInfo(info)
        Assert.Equal(script.Info, info)
        ' The transfer structure is initialized before GetXferStructure fills it.
        Dim xfer As New LDScript.ScriptXferStruct
        xfer.Initialize()
        script.GetXferStructure(xfer)
        Assert.Equal(2S, xfer.nRows)
        ' rows is zero-based while GetItem counts from 1; the entry after the two lines stays at
        ' its default.
        Assert.Equal({script.ScriptLines.GetItem(1).Data, script.ScriptLines.GetItem(2).Data, Nothing}, xfer.rows.Take(3))
    End Sub
End Class
