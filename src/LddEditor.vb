'====================================================================================
'Our LD script contains a number of lines and each line of the script contains a
'number of items of Data e.g. location, speed and others - all of which are stored as integer.
'This object encapsulates all of the Data and stores as a pair of UDTs
'The reason for this seperation is that the one structure is Data we write to the PLC and it
'closely matches the structure in the PLC and therefore is nice and easy to write to the PLC.
'then all of the extra information (e.g. comments..) can be stored within in the second table
'LDSCriptLines - reason for this approach is that its easier to deal with within a recordstet.
<ComClass(LDScriptLine.ClassId, LDScriptLine.InterfaceId, LDScriptLine.EventsId)> _
Public Class LDScriptLine

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the class to COM clients, so changing them breaks clients that were
    ''' registered with the old values.
    ''' </summary>
    Public Const ClassId As String = "2C8B0AED-02C9-486d-B809-C780A11530FE"
    Public Const InterfaceId As String = "3D8B5BA3-FB8C-5ff7-8468-11BF6BD5CF91"
    Public Const EventsId As String = "2B691786-6ED7-401d-90A4-B3B9C0360E31"
#End Region

    Private m_data As BelreRen.LDScript.ScriptLineData
    Public Comment As String

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property Data() As BelreRen.LDScript.ScriptLineData
        Get
            Data = m_data
        End Get
    End Property

    Public Sub SetData(ByRef newData As BelreRen.LDScript.ScriptLineData)
        m_data = newData
    End Sub
    ''' <summary>
    ''' Reads only the current record and does not move the cursor. The field names must match those
    ''' used in WriteData.
    ''' </summary>
    Public Sub ReadData(ByRef rs As Microsoft.Office.Interop.Access.Dao.Recordset)
        m_data.RefSel = rs.Fields("RefSel").Value
        m_data.Mode = rs.Fields("Mode").Value
        m_data.X = rs.Fields("x").Value
        m_data.Y = rs.Fields("y").Value
        m_data.Z = rs.Fields("z").Value
        m_data.Theta = rs.Fields("Theta").Value
        m_data.ThetaOffset = rs.Fields("ThetaOffset").Value
        m_data.RoundingPercent = rs.Fields("Round").Value
        m_data.RotationType = rs.Fields("RotationType").Value
        m_data.Operation = rs.Fields("OperationSelection").Value
        m_data.TearFeed = rs.Fields("TearFeed").Value
        m_data.UltrasonicPower = rs.Fields("UltrasonicPower").Value
        m_data.V_percent = rs.Fields("vPercent").Value
        m_data.A_percent = rs.Fields("aPercent").Value
        m_data.J_percent = rs.Fields("jPercent").Value
        ' A Null comment reads as "".
        Comment = rs.Fields("Comment").Value & ""
    End Sub
End Class
'Collection of loader driver lines in a loader editor application
<ComClass(LDSCriptLines.ClassId, LDSCriptLines.InterfaceId, LDSCriptLines.EventsId)> _
Public Class LDSCriptLines

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the class to COM clients, so changing them breaks registered clients.
    ''' </summary>
    Public Const ClassId As String = "2C8B0AED-02C9-486e-B808-C780A11530FE"
    Public Const InterfaceId As String = "3D8B5BA3-FB8C-5ff8-8467-11BF6BD5CF91"
    Public Const EventsId As String = "2B691786-6ED7-401e-90A3-B3B9C0360E31"
#End Region

    Private m_lines As Collection

    Public Sub New()
        m_lines = New Collection
    End Sub

    ''' <summary>
    ''' Reads from the current position up to EOF and leaves rs at EOF, so the caller positions rs
    ''' before calling this.
    ''' </summary>
    Public Sub ReadData(ByRef rs As Microsoft.Office.Interop.Access.Dao.Recordset)
        ' Clears first, so lines from an earlier read are not kept.
        Me.Clear()
        Do Until rs.EOF
            Dim aline As New LDScriptLine
            aline.ReadData(rs)
            m_lines.Add(aline)
            rs.MoveNext()
        Loop
    End Sub
    Public Sub Clear()
        Dim line As LDScriptLine
        For Each line In m_lines
            line = Nothing
        Next line
        Dim i As Object
        ' The bound is fixed when the loop starts. Each removal of item 1 shifts the rest down, so
        ' Count removals empty the collection.
        For i = 1 To m_lines.Count
            m_lines.Remove(1)
        Next i
    End Sub

    Public Sub Add(ByRef line As LDScriptLine)
        m_lines.Add(line)
    End Sub

    ''' <summary>
    ''' Only appends records; anything already in rs is left as it is.
    ''' </summary>
    Public Function WriteData(ByRef rs As Microsoft.Office.Interop.Access.Dao.Recordset)
        Dim line As LDScriptLine
        ' SeqNo follows the collection order, starting at 1, so the line order is kept. It is a
        ' Short, so more than 32767 lines overflows.
        Dim seqNo As Short = 1
        For Each line In m_lines
            rs.AddNew()
            With line.Data
                rs.Fields("SeqNo").Value = seqNo
                rs.Fields("RefSel").Value = .RefSel
                rs.Fields("Mode").Value = .Mode
                rs.Fields("x").Value = .X
                rs.Fields("y").Value = .Y
                rs.Fields("z").Value = .Z
                rs.Fields("Theta").Value = .Theta
                rs.Fields("ThetaOffset").Value = .ThetaOffset
                rs.Fields("Round").Value = .RoundingPercent
                rs.Fields("RotationType").Value = .RotationType
                rs.Fields("OperationSelection").Value = .Operation
                rs.Fields("TearFeed").Value = .TearFeed
                rs.Fields("UltrasonicPower").Value = .UltrasonicPower
                rs.Fields("vPercent").Value = .V_percent
                rs.Fields("aPercent").Value = .A_percent
                rs.Fields("jPercent").Value = .J_percent
            End With
            rs.Fields("Comment").Value = line.Comment
            rs.Update(, False)
            seqNo += 1
        Next
    End Function
    Public Function Count() As Short
        Count = m_lines.Count
    End Function
    ''' <summary>
    ''' The Collection is 1-based, and an index out of range raises an error.
    ''' </summary>
    Public Function GetItem(ByRef index As Short) As LDScriptLine
        GetItem = m_lines.Item(index)
    End Function
End Class
'Collection of Loader drivers in a loader editor application
<ComClass(LDScripts.ClassId, LDScripts.InterfaceId, LDScripts.EventsId)> _
Public Class LDScripts

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the class to COM clients, so changing them breaks registered clients.
    ''' </summary>
    Public Const ClassId As String = "2C8B0AED-02C9-486e-B809-C780A11530FD"
    Public Const InterfaceId As String = "3D8B5BA3-FB8C-5ff8-8468-11BF6BD5CF90"
    Public Const EventsId As String = "2B691786-6ED7-401e-90A4-B3B9C0360E30"
#End Region

    ''' <summary>
    ''' Keyed by CStr(UID); FindID relies on this key.
    ''' </summary>
    Private m_listofUIDs As Collection
    ''' <summary>
    ''' Keyed by LoopName.
    ''' </summary>
    Private m_listofNames As Collection     'List of names

    Public ReadOnly Property Count() As Short
        Get
            ' Only Count guards against the list being Nothing.
            If Not m_listofUIDs Is Nothing Then
                Count = m_listofUIDs.Count 'Return the number of items in the list
            Else
                Count = 0                    'Don't have a list yet
            End If
        End Get
    End Property
    Public ReadOnly Property ListasString() As String
        Get
            Dim s As String
            s = "" ' Empty string to start off
            Dim val As LDScript
            For Each val In m_listofUIDs
                ' For example, names A and B give "A|B". An empty list gives "".
                s = s & val.Info.LoopName & "|" 'Add this guy's name and a seperator to the list
            Next val
            If Len(s) > 0 Then
                s = Mid(s, 1, Len(s) - 1) 'Trim the extra separator off the end
            End If
            ListasString = s 'Return the string
        End Get
    End Property

    ''' <summary>
    ''' Index is 1-based. An out-of-range index returns Nothing instead of raising an error.
    ''' </summary>
    Public ReadOnly Property Item(ByVal index As Short) As LDScript
        Get
            ' This part allows us to index into here using numbers.
            If index <= m_listofUIDs.Count And index > 0 Then
                Item = m_listofUIDs.Item(index)
            Else
                Item = Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Linear scan that returns the first match in insertion order, or Nothing.
    ''' </summary>
    Public ReadOnly Property FindName(ByVal LoopName As String) As LDScript
        Get
            ' Indexing into here using the loop name.
            Dim val As LDScript
            For Each val In m_listofUIDs
                If val.Info.LoopName = LoopName Then
                    FindName = val
                    Exit Property
                End If
            Next val
            FindName = Nothing
        End Get
    End Property
    Public ReadOnly Property FindID(ByVal UID As Integer) As LDScript
        Get
            ' Indexing into here using the UID.
            On Error GoTo FindID_Error
            ' The key must be built the same way as in Add. A missing key raises an error, which
            ' is turned into Nothing.
            FindID = m_listofUIDs.Item(CStr(UID))
            Exit Property
FindID_Error:
            FindID = Nothing
        End Get
    End Property
    Public Sub Add(ByRef script As LDScript)
        ' A duplicate UID raises an error here before either collection changes.
        m_listofUIDs.Add(script, CStr(script.Info.UID))    'Add onto the collection
        ' A duplicate name raises an error here; the script is taken out of the first collection
        ' again, so the two lists stay in step.
        Try
            m_listofNames.Add(script, script.Info.LoopName) 'Also add the name onto the list of names
        Catch
            m_listofUIDs.Remove(CStr(script.Info.UID))
            Throw
        End Try
    End Sub

    Private Sub Class_Initialize_Renamed()
        m_listofUIDs = New Collection
        m_listofNames = New Collection
    End Sub
    Public Sub New()
        MyBase.New()
        ' Creates both collections so that Add and the lookups have something to work on.
        Class_Initialize_Renamed()
    End Sub
    Private Sub RemoveAll()
        Dim i As Object
        Dim val As LDScript
        For Each val In m_listofUIDs
            'access to the component because it is in another class make sure they kill it
            val = Nothing
        Next val
        For Each val In m_listofNames
            'access to the component because it is in another class make sure they kill it
            val = Nothing
        Next val
        For i = 1 To m_listofUIDs.Count
            m_listofUIDs.Remove(1)
        Next i
        For i = 1 To m_listofNames.Count
            m_listofNames.Remove(1)
        Next i
    End Sub
    Private Sub Class_Terminate_Renamed()
        RemoveAll()
        m_listofUIDs = Nothing
        m_listofNames = Nothing
    End Sub
End Class
