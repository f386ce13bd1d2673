' Loads and saves a script held in an Access database through DAO: an info row, up to ten variable
' slots, loop lines and one simulation row, all kept in memory between calls. OpenScript opens the
' file and reads the info table first, so the scaling factor is known. It then reads variables,
' loop lines and simulation data and closes the database again; Save and SaveAs reopen the file
' and write the same four tables back. When the info table lacks the newer columns or too few
' variable rows are found, scaled values are multiplied by the scaling factor in memory, and a
' file not marked read-only has its table layouts rewritten and saved. The XFER methods copy
' variables and lines into and out of the fixed-size structures at the end of the class, and check
' incoming variables against the stored limits.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Access.Dao

''' <summary>
''' LDT Scriptfile (LDS).
''' </summary>
''' <remarks></remarks>
<ComClass(LDScript.ClassId, LDScript.InterfaceId, LDScript.EventsId)> _
Public Class LDScript


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "2C8B0AED-02C8-486e-B809-C780A11530FE"
    Public Const InterfaceId As String = "3D8B5BA3-FB8B-5ff8-8468-11BF6BD5CF91"
    Public Const EventsId As String = "2B691786-6ED6-401e-90A4-B3B9C0360E31"
#End Region


#Region "Private Constants & variables"
    ''' <summary>
    ''' Highest slot index, not a count: arrays sized with it hold ten variables, indexes 0 to 9.
    ''' </summary>
    Private Const MaxVars As Short = 9
    ''' <summary>
    ''' Open only inside OpenScript, Save and the upgrade steps; each of these closes it and sets it
    ''' to Nothing before returning, apart from the upgrade steps, which leave that to Save.
    ''' </summary>
    Private m_db As Database
    Private m_info As ScriptInfo
    ''' <summary>
    ''' Ten slots allocated in New; reads, conversions, SetVars and Validate all index them from 0
    ''' to MaxVars.
    ''' </summary>
    Private m_variables() As ScriptVariable
    Private m_simData As SimulationStruct
    Private m_scriptLines As LDSCriptLines
    Private m_fileName As String
    ''' <summary>
    ''' Created in New; public operations and each read or write step reset it first, so its message
    ''' belongs to the latest call.
    ''' </summary>
    Private m_error As CErrCode
    ' VB Constants for Zero and -1.
    Private Const Ret_OK As Short = 0
    ''' <summary>
    ''' The Short-returning methods here report success with Ret_OK and failure with Ret_ERROR; the
    ''' detail goes to m_error.
    ''' </summary>
    Private Const Ret_ERROR As Short = -1
    ''' <summary>
    ''' Divided by the scaling factor in convertValue to get the threshold below which a value is
    ''' treated as still unscaled.
    ''' </summary>
    Private Const MARKER_VALUE As Integer = 2147483617
    ' Set when database is an earlier version.
    Private m_needUpgrade As Boolean
#End Region

#Region "Public Members"
#Region "Read-only properties"
    Public ReadOnly Property FileName() As String
        Get
            FileName = m_fileName
        End Get
    End Property

    Public ReadOnly Property SimData() As SimulationStruct
        Get
            SimData = m_simData
        End Get
    End Property

    Public ReadOnly Property Info() As ScriptInfo
        Get
            Info = m_info
        End Get
    End Property

    ''' <summary>
    ''' Valid indexes are 0 to MaxVars; any other index raises locally, which records the message,
    ''' shows it in a message box and returns an empty ScriptVariable instead of failing the caller.
    ''' </summary>
    Public ReadOnly Property Vars(ByVal index As Short) As ScriptVariable
        Get
            On Error GoTo GetVar_Error
            Call m_error.Reset_Renamed()
            If (index <= LDScript.MaxVars) And (index >= 0) Then
                Vars = m_variables(index)
            Else
                Err.Raise(32767, , "Index out of range for Vars")
            End If
            Exit Property
GetVar_Error:
            Call m_error.SetErrStr(Err.Description)
            MsgBox(Err.Description)
            Vars = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns the object held by this instance, so lines changed through it are what
    ''' WriteScriptContent later writes.
    ''' </summary>
    Public ReadOnly Property ScriptLines() As LDSCriptLines
        Get
            ScriptLines = m_scriptLines
        End Get
    End Property
#End Region

#Region "Read-write properties"
    Public ReadOnly Property LastError() As String
        Get
            ' An empty message is reported as the text "None", so callers always receive a string.
            If Len(m_error.ErrMsg) > 0 Then
                LastError = m_error.ErrMsg
            Else
                LastError = "None"
            End If
        End Get
    End Property
#End Region

#Region "ScriptFile File handling methods"
    ''' <summary>
    ''' ReadScriptInfo must run first because it sets the scaling factor and the upgrade flag that
    ''' the later conversions use. Any read returning Ret_ERROR jumps to the handler, which closes
    ''' the database and puts the file name in front of that step's message.
    ''' </summary>
    Public Function OpenScript(ByVal FileName As String) As Short
        On Error GoTo Open_Error
        Call m_error.Reset_Renamed()
        ' Cleared on each open so a flag left by an earlier old-format file does not carry over to
        ' this one.
        m_needUpgrade = False
        m_db = UpgradeSupport.DAODBEngine_definst.Workspaces(0).OpenDatabase(FileName)
        If ReadScriptInfo() = Ret_ERROR Then GoTo Open_Error
        If ReadVariables() = Ret_ERROR Then GoTo Open_Error
        If ReadScriptContent() = Ret_ERROR Then GoTo Open_Error
        If ReadSimData() = Ret_ERROR Then GoTo Open_Error
        ' Set only after all four reads succeed; a failed open keeps the previous name for Reload
        ' and Save.
        m_fileName = FileName
        ' Conversion runs before the upgrade so that Save, called from UpgradeDatabase, writes
        ' scaled values into the new Long columns. For a read-only file the scaled values stay
        ' only in memory. The upgrade's result is not checked, so OpenScript returns Ret_OK even
        ' if the upgrade recorded an error.
        If m_needUpgrade Then
            convertVariables()
            convertScriptContent()
            convertSimData()
            If FileIsWritable() Then
                UpgradeDatabase()
            End If
        End If
        ' UpgradeDatabase ends with Save, which leaves m_db Nothing, so this test avoids a second
        ' Close.
        If Not (m_db Is Nothing) Then Call m_db.Close()
        m_db = Nothing
        OpenScript = Ret_OK
        Exit Function
Open_Error:
        Call m_error.SetErrStr("Error Opening " & FileName & ". " & Err.Description & vbCrLf & m_error.ErrMsg)
        If Not (m_db Is Nothing) Then
            Call m_db.Close()
            m_db = Nothing
        End If
        OpenScript = Ret_ERROR
    End Function

    ''' <summary>
    ''' Reopens the last opened or saved-as name, replacing all in-memory data with the file's
    ''' contents.
    ''' </summary>
    Public Function Reload() As Short
        Reload = OpenScript(m_fileName)
    End Function

    ''' <summary>
    ''' The new name is stored before saving, so it stays current even when Save fails.
    ''' </summary>
    Public Function SaveAs(ByRef FileName As String) As Short
        'Saves the script to a new file....
        On Error GoTo SaveAs_ERROR
        m_fileName = FileName
        SaveAs = Save()
        Exit Function
SaveAs_ERROR:
        Call m_error.SetErrStr("Error Saving " & FileName & ". " & Err.Description & vbCrLf & m_error.ErrMsg)
        SaveAs = Ret_ERROR
    End Function

    ''' <summary>
    ''' OpenDatabase opens an existing file, so the target must already be a database with
    ''' InfoTable, Variables, SimData and LoopTable. There is no On Error here: a raise from
    ''' OpenDatabase or Close goes to the caller's handler, while a Ret_ERROR from a write step
    ''' jumps to Save_ERROR, which closes the database.
    ''' </summary>
    Public Function Save() As Short
        m_db = UpgradeSupport.DAODBEngine_definst.Workspaces(0).OpenDatabase(m_fileName)
        If WriteScriptInfo() = Ret_ERROR Then GoTo Save_ERROR
        If WriteVariables() = Ret_ERROR Then GoTo Save_ERROR
        If WriteSimData() = Ret_ERROR Then GoTo Save_ERROR
        If WriteScriptContent() = Ret_ERROR Then GoTo Save_ERROR
        Call m_db.Close()
        m_db = Nothing
        Save = Ret_OK
        Exit Function
Save_ERROR:
        Call m_error.SetErrStr("Error Saving " & m_fileName & ". " & Err.Description & vbCrLf & m_error.ErrMsg)
        If Not (m_db Is Nothing) Then
            Call m_db.Close()
            m_db = Nothing
        End If
        Save = Ret_ERROR
    End Function
#End Region

#Region "ScriptFile Writing methods"
    Private Function WriteScriptContent() As Short
        'Assuming Loop table exists, and starts empty
        On Error GoTo Err_WriteScriptContent
        Dim records As Recordset

        Call m_error.Reset_Renamed()
        ' All loop rows are deleted first, so the written set matches m_scriptLines exactly, with
        ' no leftovers when the script now has fewer lines.
        Call m_db.Execute("DELETE * FROM LoopTable;")
        records = m_db.OpenRecordset("LoopTable")
        ' WriteData receives the open, emptied recordset and adds the rows itself.
        Call m_scriptLines.WriteData(records)
        Call records.Close()
        records = Nothing
        WriteScriptContent = Ret_OK
        Exit Function
Err_WriteScriptContent:
        Call m_error.SetErrStr("Error Reading Script Content. " & Err.Description)
        WriteScriptContent = Ret_ERROR
    End Function

    Private Function ReadScriptContent() As Short
        On Error GoTo Err_ReadScriptContent
        Dim records As Recordset

        Call m_error.Reset_Renamed()
        records = m_db.OpenRecordset("LoopTable")
        Call m_scriptLines.ReadData(records)
        Call records.Close()
        records = Nothing
        ReadScriptContent = Ret_OK
        Exit Function
Err_ReadScriptContent:
        Call m_error.SetErrStr("Error Reading Script Content. " & Err.Description)
        ReadScriptContent = Ret_ERROR
    End Function

    Private Function WriteSimData() As Short
        Dim records As Recordset
        Call m_error.Reset_Renamed()
        On Error GoTo Err_WriteSimData
        records = m_db.OpenRecordset("SimData")
        ' Edit applies to the current record, the first row of SimData, so the table must already
        ' hold a row; on an empty table Edit raises and the method returns Ret_ERROR.
        Call records.Edit()
        records.Fields("OvertravelBond1").Value = m_simData.simOt
        records.Fields("Bond1X").Value = m_simData.x1
        records.Fields("Bond1Y").Value = m_simData.y1
        records.Fields("Bond1Z").Value = m_simData.z1
        records.Fields("Bond1Theta").Value = m_simData.th1
        records.Fields("Bond2X").Value = m_simData.x2
        records.Fields("Bond2Y").Value = m_simData.y2
        records.Fields("Bond2Z").Value = m_simData.z2
        records.Fields("Bond2Theta").Value = m_simData.th2
        Call records.Update()
        Call records.Close()
        records = Nothing
        WriteSimData = Ret_OK
        Exit Function
Err_WriteSimData:
        Call m_error.SetErrStr("Error Writing Script SimData. " & Err.Description)
        WriteSimData = Ret_ERROR
    End Function

    ''' <summary>
    ''' Replaces the in-memory data only; nothing reaches the file until Save.
    ''' </summary>
    Public Sub SetSimData(ByRef inSimData As SimulationStruct)
        m_simData = inSimData
    End Sub

    ''' <summary>
    ''' Called only from OpenScript when m_needUpgrade is set; all nine values pass through the same
    ''' threshold test in convertValue.
    ''' </summary>
    Private Sub convertSimData()
        m_simData.simOt = convertValue(m_simData.simOt)
        m_simData.x1 = convertValue(m_simData.x1)
        m_simData.y1 = convertValue(m_simData.y1)
        m_simData.z1 = convertValue(m_simData.z1)
        m_simData.th1 = convertValue(m_simData.th1)
        m_simData.x2 = convertValue(m_simData.x2)
        m_simData.y2 = convertValue(m_simData.y2)
        m_simData.z2 = convertValue(m_simData.z2)
        m_simData.th2 = convertValue(m_simData.th2)
    End Sub
#End Region

#Region "ScriptFile Reading methods"
    Private Function ReadSimData() As Short
        Dim records As Recordset
        Call m_error.Reset_Renamed()
        On Error GoTo Err_ReadSimData
        records = m_db.OpenRecordset("SimData")
        ' A Null column cannot be converted to Integer, so it raises and fails the read.
        m_simData.simOt = records.Fields("OvertravelBond1").Value
        m_simData.x1 = records.Fields("Bond1X").Value
        m_simData.y1 = records.Fields("Bond1Y").Value
        m_simData.z1 = records.Fields("Bond1Z").Value
        m_simData.th1 = records.Fields("Bond1Theta").Value
        m_simData.x2 = records.Fields("Bond2X").Value
        m_simData.y2 = records.Fields("Bond2Y").Value
        m_simData.z2 = records.Fields("Bond2Z").Value
        m_simData.th2 = records.Fields("Bond2Theta").Value
        Call records.Close()
        records = Nothing
        ReadSimData = Ret_OK
        Exit Function
Err_ReadSimData:
        Call m_error.SetErrStr("Error Reading Script SimData. " & Err.Description)
        ReadSimData = Ret_ERROR
    End Function

    ''' <summary>
    ''' This also replaces ScalingFactor, which convertValue divides by.
    ''' </summary>
    Public Sub SetScriptInfo(ByRef inInfo As ScriptInfo)
        m_info = inInfo
    End Sub

    ''' <summary>
    ''' Hands the caller the current info; changes to outInfo reach this object only through
    ''' SetScriptInfo.
    ''' </summary>
    Public Sub GetScriptInfo(ByRef outInfo As ScriptInfo)
        outInfo = m_info
    End Sub

    Private Function WriteScriptInfo() As Short
        Dim records As Recordset
        Call m_error.Reset_Renamed()
        On Error GoTo Err_WriteScriptInfo
        records = m_db.OpenRecordset("InfoTable")
        Call records.Edit()
        records.Fields("HeadType").Value = m_info.HeadType
        records.Fields("LoopName").Value = m_info.LoopName
        records.Fields("UID").Value = m_info.UID
        records.Fields("Version").Value = m_info.Version
        records.Fields("ScriptType").Value = m_info.ScriptType
        ' A nonzero Short becomes True. Reading the Boolean back in ReadScriptInfo gives -1 for
        ' True and 0 for False, and -1 still passes this test as True.
        records.Fields("WaitatEachPoint").Value = Not (m_info.WaitatEachPoint = 0)
        ' ReleasedDate is held as a string; text that CType cannot turn into a Date raises, and
        ' the write fails.
        records.Fields("ReleasedDate").Value = CType(m_info.ReleasedDate, Date)
        records.Fields("NumberofPoints").Value = m_info.NumberofPoints
        records.Fields("ScalingFactor").Value = m_info.ScalingFactor
        Call records.Update()
        Call records.Close()
        records = Nothing
        WriteScriptInfo = Ret_OK
        Exit Function
Err_WriteScriptInfo:
        WriteScriptInfo = Ret_ERROR
        Call m_error.SetErrStr("Error writing script Info table " & Err.Description)
    End Function

    Private Function ReadScriptInfo() As Short
        Dim records As Recordset
        Call m_error.Reset_Renamed()
        On Error GoTo Err_ReadScriptInfo
        records = m_db.OpenRecordset("InfoTable")
        m_info.HeadType = records.Fields("HeadType").Value
        m_info.LoopName = records.Fields("LoopName").Value
        m_info.UID = records.Fields("UID").Value
        m_info.Version = records.Fields("Version").Value
        m_info.WaitatEachPoint = records.Fields("WaitatEachPoint").Value
        m_info.ReleasedDate = records.Fields("ReleasedDate").Value
        m_info.NumberofPoints = records.Fields("NumberofPoints").Value
        ' Fewer than nine columns means ScalingFactor and ScriptType are absent, so defaults of
        ' 100 and 0 are used and the file is marked for upgrade. With nine or more columns both
        ' are read from the row.
        If records.Fields.Count < 9 Then
            ' This implies that the new controls are new
            m_info.ScriptType = 0
            m_info.ScalingFactor = 100
            m_needUpgrade = True
        Else
            m_info.ScalingFactor = records.Fields("ScalingFactor").Value
            m_info.ScriptType = records.Fields("ScriptType").Value
        End If
        Call records.Close()
        records = Nothing
        ReadScriptInfo = Ret_OK
        Exit Function
Err_ReadScriptInfo:
        ReadScriptInfo = Ret_ERROR
        Call m_error.SetErrStr("Error reading script Info table " & Err.Description)
    End Function
#End Region

#Region "Converting to a pre-release version"
    Private Function FileIsWritable() As Boolean
        Dim attr As Integer

        ' Only the read-only attribute is tested; other reasons a write could fail show up later
        ' in Save.
        attr = GetAttr(m_fileName)
        If ((attr And FileAttribute.ReadOnly) <> 0) Then
            FileIsWritable = False
        Else
            FileIsWritable = True
        End If
    End Function

    ''' <summary>
    ''' Changes the schema through the database opened by OpenScript, then closes it and calls Save
    ''' to write the in-memory values into the new columns.
    ''' </summary>
    Private Function UpgradeDatabase() As Boolean
        On Error GoTo UpgradeDatabase_ERROR
        Call m_error.Reset_Renamed()

        Call AddFieldToInfoTable()
        Call ChangeDataTypeInVariablesTable()
        Call ChangeDataTypeInSimDataTable()
        ' Save opens the file anew into m_db and leaves it Nothing, so this one is closed first.
        Call m_db.Close()
        Call Save()
        UpgradeDatabase = True
        Exit Function
UpgradeDatabase_ERROR:
        Call m_error.SetErrStr("Error Upgrading database " & m_fileName & ". " & Err.Description & vbCrLf & m_error.ErrMsg)
        UpgradeDatabase = False
    End Function

    Private Sub AddFieldToInfoTable()
        ' Add the required new fields to the Info Table
        Dim tdef As TableDef

        'Add ScalingFactor and ScriptType fields
        tdef = m_db.TableDefs("InfoTable")
        ' The new columns are Null in the existing row until Save writes the values ReadScriptInfo
        ' defaulted.
        tdef.Fields.Append(tdef.CreateField("ScalingFactor", DataTypeEnum.dbInteger))
        tdef.Fields.Append(tdef.CreateField("ScriptType", DataTypeEnum.dbInteger))
        tdef = Nothing
    End Sub

    Private Sub ChangeDataTypeInVariablesTable()
        Dim tdef As TableDef

        'Change DataTypes for 3 rows in Variables table
        tdef = m_db.TableDefs("Variables")
        ' Deleting and re-adding the three columns as Long discards their stored data; the
        ' converted values held in m_variables are written back by Save.
        tdef.Fields.Delete("Value")
        tdef.Fields.Delete("MinValue")
        tdef.Fields.Delete("MaxValue")
        tdef.Fields.Append(tdef.CreateField("Value", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("MinValue", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("MaxValue", DataTypeEnum.dbLong))
        tdef = Nothing
    End Sub

    Private Sub ChangeDataTypeInSimDataTable()
        Dim tdef As TableDef

        'Change DataTypes for 9 rows in Simdata table
        tdef = m_db.TableDefs("SimData")
        ' Same drop-and-recreate as for Variables: the nine columns lose their data and
        ' WriteSimData refills them from m_simData.
        tdef.Fields.Delete("OvertravelBond1")
        tdef.Fields.Delete("Bond1X")
        tdef.Fields.Delete("Bond1Y")
        tdef.Fields.Delete("Bond1Z")
        tdef.Fields.Delete("Bond1Theta")
        tdef.Fields.Delete("Bond2X")
        tdef.Fields.Delete("Bond2Y")
        tdef.Fields.Delete("Bond2Z")
        tdef.Fields.Delete("Bond2Theta")
        tdef.Fields.Append(tdef.CreateField("OvertravelBond1", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("Bond1X", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("Bond1Y", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("Bond1Z", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("Bond1Theta", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("Bond2X", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("Bond2Y", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("Bond2Z", DataTypeEnum.dbLong))
        tdef.Fields.Append(tdef.CreateField("Bond2Theta", DataTypeEnum.dbLong))
        tdef = Nothing
    End Sub
#End Region

#Region "Converting to a post-release version"
    ''' <summary>
    ''' Existing rows are overwritten in table order, one per slot, and slots left over are appended
    ''' as new rows. Example: with 6 rows, rows are updated from slots 0 to 5, then slots 6 to 9 are
    ''' added; with 12 rows, the first 10 are updated and the last 2 stay as they were.
    ''' </summary>
    Private Function WriteVariables() As Short
        Dim i As Short
        Dim records As Recordset

        On Error GoTo Err_WriteVariables
        Call m_error.Reset_Renamed()
        records = m_db.OpenRecordset("Variables")
        i = 0
        ' MoveFirst raises on a table with no rows; then every slot is added below.
        If Not records.EOF Then Call records.MoveFirst()
        While Not records.EOF And (i <= LDScript.MaxVars)
            With records
                Call .Edit()
                .Fields("ID").Value = m_variables(i).VarName
                .Fields("Description").Value = m_variables(i).Description
                .Fields("MinValue").Value = m_variables(i).Min
                .Fields("MaxValue").Value = m_variables(i).Max
                .Fields("Value").Value = m_variables(i).Default_Value
                ' InUse is stored as a Boolean: only the value 1 is written as True, any other
                ' number as False.
                .Fields("InUse").Value = (m_variables(i).InUse = 1)
                Call .Update()
                Call .MoveNext()
            End With
            i += 1
        End While
        While i <= LDScript.MaxVars
            With records
                Call .AddNew()
                .Fields("ID").Value = m_variables(i).VarName
                .Fields("Description").Value = m_variables(i).Description
                .Fields("MinValue").Value = m_variables(i).Min
                .Fields("MaxValue").Value = m_variables(i).Max
                .Fields("Value").Value = m_variables(i).Default_Value
                .Fields("InUse").Value = (m_variables(i).InUse = 1)
                Call .Update()
            End With
            i += 1
        End While
        Call records.Close()
        WriteVariables = Ret_OK
        Exit Function
Err_WriteVariables:
        Call m_error.SetErrStr("Error Writing Script Variables. " & Err.Description)
        WriteVariables = Ret_ERROR
    End Function

    Private Sub convertVariables()
        Dim i As Short

        For i = 0 To LDScript.MaxVars
            m_variables(i).Max = convertValue(m_variables(i).Max)
            m_variables(i).Min = convertValue(m_variables(i).Min)
            m_variables(i).Default_Value = convertValue(m_variables(i).Default_Value)
        Next
    End Sub

    Private Function ReadVariables() As Short
        Dim i As Short
        Dim records As Recordset

        On Error GoTo Err_ReadVariables
        Call m_error.Reset_Renamed()
        records = m_db.OpenRecordset("Variables")
        i = 0
        ' Reads at most ten rows in table order; extra rows are ignored, and slots with no row
        ' keep their earlier values, either constructor defaults or those from a previous open.
        While (Not records.EOF) And (i <= LDScript.MaxVars)
            With records
                m_variables(i).VarName = .Fields("ID").Value
                m_variables(i).Description = .Fields("Description").Value
                m_variables(i).Min = .Fields("MinValue").Value
                m_variables(i).Max = .Fields("MaxValue").Value
                m_variables(i).Default_Value = .Fields("Value").Value
                ' True maps to 1 and anything else to 0, matching the InUse = 1 test used by
                ' WriteVariables and Validate.
                If .Fields("InUse").Value = True Then
                    m_variables(i).InUse = 1
                Else
                    m_variables(i).InUse = 0
                End If
                i += 1
                Call records.MoveNext()
            End With
        End While
        ' Clean Up
        Call records.Close()
        ' Fewer than eight rows marks the file as old format, which triggers the conversions and
        ' the upgrade in OpenScript.
        If i < 8 Then m_needUpgrade = True
        ReadVariables = Ret_OK
        Exit Function
Err_ReadVariables:
        ReadVariables = Ret_ERROR
        Call m_error.SetErrStr("Error Reading Script Variables. " & Err.Description)
    End Function

    ''' <summary>
    ''' Loop lines are numbered from 1. Ten fields are scaled; RefSel, Mode, Theta, RotationType and
    ''' Operation are copied unchanged, and the whole row is stored back through SetData.
    ''' </summary>
    Private Sub convertScriptContent()
        Dim i As Short
        Dim row As ScriptLineData

        For i = 1 To m_scriptLines.Count
            With m_scriptLines.GetItem(i).Data
                row.X = convertValue(.X)
                row.Y = convertValue(.Y)
                row.Z = convertValue(.Z)
                row.ThetaOffset = convertValue(.ThetaOffset)
                row.RoundingPercent = convertValue(.RoundingPercent)
                row.TearFeed = convertValue(.TearFeed)
                row.V_percent = convertValue(.V_percent)
                row.A_percent = convertValue(.A_percent)
                row.J_percent = convertValue(.J_percent)
                row.UltrasonicPower = convertValue(.UltrasonicPower)
                row.RefSel = .RefSel
                row.Mode = .Mode
                row.Theta = .Theta
                row.RotationType = .RotationType
                row.Operation = .Operation
            End With
            m_scriptLines.GetItem(i).SetData(row)
        Next
    End Sub

    ''' <summary>
    ''' Passes a Short through the same scaling as convertValue and returns the Integer result.
    ''' </summary>
    Private Function convertIntValue(ByRef oldValue As Short) As Integer
        convertIntValue = convertValue(oldValue)
    End Function

    ''' <summary>
    ''' Values at or above the threshold are kept; smaller ones are multiplied by the scaling
    ''' factor. Example with ScalingFactor 100: the marker is 2147483617 / 100 = 21474836.17, stored
    ''' as 21474836. 250 becomes 25000, while 30000000 is returned unchanged. The largest value that
    ''' gets multiplied, 21474835, gives 2147483500, still within the Integer range.
    ''' </summary>
    Private Function convertValue(ByRef oldValue As Integer) As Integer
        Dim marker As Integer

        marker = MARKER_VALUE / m_info.ScalingFactor
        convertValue = oldValue
        If (oldValue < marker) Then
            convertValue = oldValue * m_info.ScalingFactor
        End If
    End Function

    Private Sub RemoveAll(ByRef c As Collection)
        Dim i As Object

        ' The upper bound is taken once at the start, and item 1 is removed each time because the
        ' remaining items move down. For three items, item 1 is removed three times and the
        ' collection ends empty.
        For i = 1 To c.Count
            c.Remove(1)
        Next
    End Sub
#End Region

#Region "XFER into database class methods"
    ''' <summary>
    ''' inVars.Vars must hold at least ten elements, for example after Initialize; a shorter or
    ''' unset array raises here.
    ''' </summary>
    Public Sub SetVars(ByRef inVars As ScriptVarStruct)
        Dim i As Short

        For i = 0 To LDScript.MaxVars
            m_variables(i) = inVars.Vars(i)
        Next i
    End Sub

    ''' <summary>
    ''' Each slot's InUse must equal the stored one. For slots in use, the incoming Min may not be
    ''' below the stored Min and its Max may not be above the stored Max. The default must also lie
    ''' within the incoming Min and Max. The first failing slot stops the check. Example: stored 0
    ''' to 10000 and incoming Min 100, Max 5000, default 6000 fails on the default.
    ''' </summary>
    Public Function Validate(ByRef LDTVars As ScriptVarStruct) As Short
        Dim i As Short

        Call m_error.Reset_Renamed()
        For i = 0 To LDScript.MaxVars
            With LDTVars.Vars(i)
                If .InUse <> m_variables(i).InUse Then
                    ' Invalid InUse detected
                    Call m_error.SetErrStr("Inconsistent InUse Flag detected")
                    Validate = Ret_ERROR
                    Exit Function
                ' Slots not in use skip the range checks, whatever values they carry.
                ElseIf .InUse = 1 Then
                    If (.Min < m_variables(i).Min) Or (.Max > m_variables(i).Max) Or (Not CheckRange(LDTVars.Vars(i))) Then
                        ' Invalid range set detected
                        Call m_error.SetErrStr("Script Variable Out of Range")
                        Validate = Ret_ERROR
                        Exit Function
                    End If
                End If
            End With
        Next i
        Validate = Ret_OK
    End Function

    Private Function CheckRange(ByRef LDTVar As ScriptVariable) As Boolean
        ' Both bounds are inclusive, so a default equal to Min or Max passes.
        If (LDTVar.Default_Value >= LDTVar.Min) And (LDTVar.Default_Value <= LDTVar.Max) Then
            CheckRange = True
        Else
            CheckRange = False
        End If
    End Function

    ''' <summary>
    ''' Copies all ten slots out; the caller's array must already hold ten elements.
    ''' </summary>
    Public Function GetVarStructure(ByRef LDTVars As ScriptVarStruct) As Short
        Dim i As Object

        For i = 0 To LDScript.MaxVars
            LDTVars.Vars(i) = m_variables(i)
        Next i
        GetVarStructure = Ret_OK
    End Function

    ''' <summary>
    ''' Script lines numbered from 1 map to rows from 0. The rows array from Initialize has 21
    ''' entries (0 to 20), so more than 21 lines raise an index error here, with no local handler.
    ''' nRows tells the caller how many entries are filled.
    ''' </summary>
    Public Function GetXferStructure(ByRef xferStruct As ScriptXferStruct) As Short
        Dim i As Short

        For i = 1 To m_scriptLines.Count
            xferStruct.rows(i - 1) = m_scriptLines.GetItem(i).Data
        Next i
        xferStruct.nRows = m_scriptLines.Count
        GetXferStructure = Ret_OK
    End Function
#End Region
#End Region

#Region "Class Constructor & Destructor Methods"
    ''' <summary>
    ''' ScalingFactor is set before the loop because Max and Default_Value read it through Info.
    ''' With 100, each slot gets Max 10000, Default_Value 100 and Min 0, with names L1 to L10.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        Dim i As Short

        'The defaults here are used for new scripts
        m_info.HeadType = 0
        m_info.LoopName = "new"
        m_info.ScalingFactor = 100 'Assume that all lds's not read are scaled...
        m_info.ScriptType = 0 ' Standard LDS
        For i = 0 To LDScript.MaxVars
            m_variables(i).VarName = "L" & (i + 1)
            m_variables(i).Description = "none"
            m_variables(i).InUse = 0
            m_variables(i).Max = 100 * Info.ScalingFactor
            m_variables(i).Min = 0
            m_variables(i).Default_Value = 1 * Info.ScalingFactor
        Next
        m_needUpgrade = False
    End Sub

    Public Sub New()
        MyBase.New()
        ' Must come before Class_Initialize_Renamed, which writes into every slot.
        ReDim m_variables(MaxVars)
        m_scriptLines = New LDSCriptLines
        m_error = New CErrCode
        Call Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Releases the loop lines reference; any error here is only shown in a message box.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error GoTo ERR_TERMINATE
        If Not (m_scriptLines Is Nothing) Then
            m_scriptLines = Nothing
        End If
        Exit Sub
ERR_TERMINATE:
        MsgBox(Err.Description)
    End Sub

    ''' <summary>
    ''' Runs the cleanup when the object is garbage-collected.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Call Class_Terminate_Renamed()
        MyBase.Finalize()
    End Sub
#End Region

#Region "Structures"
    Structure ScriptVarStruct
        ''' <summary>
        ''' In a new structure value Vars is Nothing; call Initialize to get ten slots before
        ''' passing it to SetVars, Validate or GetVarStructure.
        ''' </summary>
        <VBFixedArray(MaxVars)> Dim Vars() As ScriptVariable

        Public Sub Initialize()
            ReDim Vars(MaxVars)
        End Sub
    End Structure

    Structure ScriptXferStruct
        ''' <summary>
        ''' Count of filled entries in rows, set by GetXferStructure.
        ''' </summary>
        Dim nRows As Short
        <VBFixedArray(20)> Dim rows() As ScriptLineData

        Public Sub Initialize()
            ReDim rows(20)
        End Sub
    End Structure

    Structure ScriptInfo
        Dim HeadType As Short
        Dim LoopName As String
        Dim Version As String
        Dim UID As Integer
        Dim ScriptType As Short
        Dim WaitatEachPoint As Short
        Dim ReleasedDate As String
        Dim NumberofPoints As Short
        ''' <summary>
        ''' Multiplier applied by convertValue to old-format values; 100 when the info table has no
        ''' such column.
        ''' </summary>
        Dim ScalingFactor As Short
    End Structure

    Structure ScriptLineData
        Dim RefSel As Integer
        Dim Mode As Integer
        Dim X As Integer
        Dim Y As Integer
        Dim Z As Integer
        Dim Theta As Integer
        Dim ThetaOffset As Integer
        Dim RoundingPercent As Integer
        Dim RotationType As Integer
        Dim Operation As Integer
        Dim TearFeed As Integer
        Dim UltrasonicPower As Integer
        Dim V_percent As Integer
        Dim A_percent As Integer
        Dim J_percent As Integer
    End Structure

    Structure ScriptVariable
        ''' <summary>
        ''' BStr marshalling makes the strings COM BSTRs when the structure crosses the COM
        ''' interface.
        ''' </summary>
        <MarshalAs(UnmanagedType.BStr)> Dim VarName As String
        Dim Min As Integer
        Dim Max As Integer
        Dim Default_Value As Integer
        <MarshalAs(UnmanagedType.BStr)> Dim Description As String
        Dim InUse As Integer
    End Structure

    ''' <summary>
    ''' All nine fields, simOt included, are scaled by convertSimData when an old-format file is
    ''' opened, and are stored in Long columns after the upgrade.
    ''' </summary>
    Structure SimulationStruct
        'bond 1
        Dim x1 As Integer
        Dim y1 As Integer
        Dim z1 As Integer
        Dim th1 As Integer
        'bond 2
        Dim x2 As Integer
        Dim y2 As Integer
        Dim z2 As Integer
        Dim th2 As Integer
        'overtravel
        Dim simOt As Integer
    End Structure
#End Region
End Class
