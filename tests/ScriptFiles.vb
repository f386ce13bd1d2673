''' <summary>
''' Makes LD script files for the tests from the stand-in's blank file.
''' </summary>
Friend Module ScriptFiles
    Private ReadOnly Blank As String = New IO.StreamReader(GetType(ScriptFiles).Assembly.GetManifestResourceStream("blank.sql")).ReadToEnd()

    Function MakeBlank(ByVal path As String) As String
        Sql(path, Blank)
        Return path
    End Function

    ''' <summary>
    ''' Runs a query on a script file, with its values as @p0, @p1 and on, and returns the first value
    ''' it selects.
    ''' </summary>
    Function Sql(ByVal path As String, ByVal query As String, ByVal ParamArray values() As Object) As Object
        Using connection As New SqliteConnection("Data Source=" & path), command = connection.CreateCommand()
            connection.Open()
            command.CommandText = query
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Adds a script line holding the values given, in the table's column order from SeqNo on.
    ''' </summary>
    Sub InsertLine(ByVal path As String, ByVal ParamArray values() As Object)
        Sql(path, "INSERT INTO LoopTable VALUES (" & String.Join(", ", Enumerable.Range(0, 17).Select(Function(i) "@p" & i)) & ")", values)
    End Sub

    ''' <summary>
    ''' An older file: no ScalingFactor and ScriptType in InfoTable, L1 in use from 1 to 50 with 3,
    ''' one line and sim data 1 to 9.
    ''' </summary>
    Function MakeOlder(ByVal path As String) As String
        MakeBlank(path)
        Sql(path, "ALTER TABLE InfoTable DROP COLUMN ScalingFactor")
        Sql(path, "ALTER TABLE InfoTable DROP COLUMN ScriptType")
        Sql(path, "UPDATE Variables SET MinValue = @p0, MaxValue = @p1, Value = @p2, InUse = @p3 WHERE ID = 'L1'", 1, 50, 3, True)
        InsertLine(path, 1, 1, 2, 21474835, 21474836, -5, 7, 2, 10, 3, 4, 6, 8, 20, 30, 40, "old")
        Sql(path, "UPDATE SimData SET OvertravelBond1 = 1, Bond1X = 2, Bond1Y = 3, Bond1Z = 4, Bond1Theta = 5, Bond2X = 6, Bond2Y = 7, Bond2Z = 8, Bond2Theta = 9")
        Return path
    End Function

    Function NewLine(ByVal x As Integer, ByVal comment As String) As LDScriptLine
        Dim data As New LDScript.ScriptLineData With {.RefSel = 1, .Mode = 2, .X = x, .Y = x + 1, .Z = x + 2, .Theta = 90,
            .ThetaOffset = 5, .RoundingPercent = 50, .RotationType = 1, .Operation = 3, .TearFeed = 12, .UltrasonicPower = 70,
            .V_percent = 80, .A_percent = 60, .J_percent = 40}
        Dim line As New LDScriptLine With {.Comment = comment}
        line.SetData(data)
        Return line
    End Function

    ''' <summary>
    ''' The variables a script holds, as GetVarStructure hands them to a caller.
    ''' </summary>
    Function LoadedVars(ByVal script As LDScript) As LDScript.ScriptVarStruct
        Dim vars As New LDScript.ScriptVarStruct
        vars.Initialize()
        script.GetVarStructure(vars)
        Return vars
    End Function

    ''' <summary>
    ''' A script saved through LDScript's setters: L1 in use from 0 to 1000 with 500, two lines and
    ''' sim data 11 to 19.
    ''' </summary>
    Function MakeScript(ByVal folder As String, ByVal name As String, ByVal uid As Integer, Optional ByVal headType As Short = 1) As String
        Dim path = MakeBlank(IO.Path.Combine(folder, name & ".mdb"))
        Dim script As New LDScript
        Dim info = script.Info
        info.HeadType = headType
        info.LoopName = name
        info.UID = uid
        info.Version = "2.1"
        info.ReleasedDate = CStr(#1/15/2026#)
        info.NumberofPoints = 2
        script.SetScriptInfo(info)
        Dim vars = LoadedVars(script)
        vars.Vars(0) = New LDScript.ScriptVariable With {.VarName = "L1", .Description = "speed", .Min = 0, .Max = 1000, .Default_Value = 500, .InUse = 1}
        script.SetVars(vars)
        script.SetSimData(New LDScript.SimulationStruct With {.simOt = 11, .x1 = 12, .y1 = 13, .z1 = 14, .th1 = 15, .x2 = 16, .y2 = 17, .z2 = 18, .th2 = 19})
        script.ScriptLines.Add(NewLine(100, "approach"))
        script.ScriptLines.Add(NewLine(200, "bond"))
        If script.SaveAs(path) <> 0 Then Throw New Exception(script.LastError)
        Return path
    End Function
End Module

''' <summary>
''' A test that keeps its script files in a temporary folder of its own.
''' </summary>
Public MustInherit Class InAFolder
    Implements IDisposable

    Protected ReadOnly folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "belreren-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(folder, True)
    End Sub
End Class
