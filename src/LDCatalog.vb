' Loads every .mdb file in a folder as an LDScript and indexes the loaded scripts two ways: a flat
' LDScripts list searched by UID or loop name, and a Collection of LDScripts per head type, keyed
' by that type as a string. Initialize creates both lists, so the reload and search members need
' it first. Error text lives in a shared CErrCode that LastError reports, and events announce each
' file opened and each script reloaded.
Option Strict Off
Option Explicit On

<ComClass(LDCatalog.ClassId, LDCatalog.InterfaceId, LDCatalog.EventsId)> _
Public Class LDCatalog

#Region "COM GUIDs"
	Public Const ClassId As String = "2C8B0AED-02C9-486e-B809-C780A11530FE"
	Public Const InterfaceId As String = "3D8B5BA3-FB8C-5ff8-8468-11BF6BD5CF91"
	Public Const EventsId As String = "2B691786-6ED7-401e-90A4-B3B9C0360E31"
#End Region

	Private m_scriptLists As Collection
	Private m_scripts As LDScripts
	
	Private m_error As CErrCode
	Private m_ignoreDuplicates As Boolean
	
	Public Event ProcessingFile(ByRef FileName As String)
	Public Event Reloading(ByRef LoopName As String)
	
	Public Function Initialize(ByVal path As String) As Short
		
		m_error.Reset_Renamed()
		
		Dim fl As String
		Dim failures As String = ""
		
		' Failed files only return -1 from ProcessFile and are collected, so Initialize still
		' returns 0; only a raised error, such as AddScript's duplicate UID, jumps to
		' Initialize_Error and returns -1.
		On Error GoTo Initialize_Error
		' Calling Initialize again replaces both lists, dropping every script loaded before.
		m_scriptLists = New Collection
		m_scripts = New LDScripts
		
		' Dir returns the first matching name without its folder, or "" when none match; each bare
		' Dir call in the loop returns the next match.
		fl = Dir(path & "\*.mdb")
		m_error.SetErrStr(fl)
		
		Do While fl <> ""
			' The path being loaded is stored first, so the message built at Initialize_Error names
			' the file that failed.
			m_error.SetErrStr((path & "\" & fl))
			If ProcessFile((path & "\" & fl)) <> 0 Then failures = failures & m_error.ErrMsg & vbCrLf
			fl = Dir
		Loop 
		' The next file's path replaces a failed file's error, so the errors are gathered and kept.
		' With none, the last path is cleared and LastError reads "None".
		If Len(failures) > 0 Then m_error.SetErrStr(failures) Else m_error.Reset_Renamed()
		
		Return 0
		
Initialize_Error:
		
		' For example, "AddScript Error - Duplicate UID 7 in C:\d\a.mdb" becomes "Failed to
		' Initialize C:\d. AddScript Error - ...".
		m_error.SetErrStr(("Failed to Initialize " & path & ". " & m_error.ErrMsg))
		Return - 1
		
	End Function
	
	Public Property IngoreDuplicates() As Short
		Get
			If m_ignoreDuplicates = True Then
				IngoreDuplicates = 1
			Else
				IngoreDuplicates = 0
			End If
		End Get
		Set(ByVal Value As Short)
			' Any nonzero value turns the flag on, and the getter reads it back as 1, so setting 5
			' reads 1.
			If Value = 0 Then
				m_ignoreDuplicates = False
			Else
				m_ignoreDuplicates = True
			End If
		End Set
	End Property
	
	Public ReadOnly Property TotalCount() As Short
		Get
			
			If m_scripts Is Nothing Then
				' -1 tells a catalog never initialized apart from one that loaded no files.
				TotalCount = -1
				Exit Property
			End If
			
			TotalCount = m_scripts.Count
			
		End Get
	End Property
	
	Public ReadOnly Property Count(ByVal HeadType As Short) As Short
		Get
			
			Dim sl As LDScripts
			
			On Error Resume Next
			' An unknown key raises an error that Resume Next absorbs, so an unused head type
			' counts 0; CStr gives the same key AddScript uses.
			sl = m_scriptLists.Item(CStr(HeadType))
			
			If Err.Number = 0 Then
				Count = sl.Count
			Else
				Count = 0
			End If
			
		End Get
	End Property
	
	Public ReadOnly Property LastError() As String
		Get
			If Len(m_error.ErrMsg) > 0 Then
				LastError = m_error.ErrMsg
			Else
				LastError = "None"
			End If
		End Get
	End Property
	
	Public Function ReloadAll() As Short
		
		Dim cnt As Short
		
		' The flat list holds each script once, so nothing reloads twice.
		For cnt = 1 To m_scripts.Count
			With m_scripts.Item(cnt)
				RaiseEvent Reloading((.Info.LoopName))
				.Reload()
			End With
		Next cnt
		
	End Function
	
	Public Function Reload(ByVal HeadType As Integer) As Short
		Dim s As LDScripts
		Dim cnt As Short
		
		s = FindList(HeadType)
		If Not s Is Nothing Then
			For cnt = 1 To s.Count
				With s.Item(cnt)
					RaiseEvent Reloading((.Info.LoopName))
					.Reload()
				End With
			Next cnt
		End If
	End Function
	
	Public Function FindList(ByVal HeadType As Short) As LDScripts
		
		Dim sl As LDScripts
		
		On Error Resume Next
		sl = m_scriptLists.Item(CStr(HeadType))
		
		If Err.Number = 0 Then
			FindList = sl
		Else
			FindList = Nothing
		End If
		
	End Function
	
	Public Function FindScriptByID(ByVal UID As Integer) As LDScript
		
		FindScriptByID = m_scripts.FindID(UID)
		
	End Function
	
	Public Function FindScript(ByVal LoopName As String) As LDScript
		FindScript = m_scripts.FindName(LoopName)
	End Function
	
	Private Function ProcessFile(ByVal FileName As String)
		Dim s As New LDScript
		
		' On failure, the script's LastError is appended to the path Initialize stored, as in
		' "C:\d\a.mdb, reason".
		RaiseEvent ProcessingFile(FileName)
		If s.OpenScript((FileName)) = 0 Then
			AddScript(s)
			ProcessFile = 0
		Else
			m_error.SetErrStr((m_error.ErrMsg & ", " & s.LastError))
			ProcessFile = - 1
		End If
	End Function
	
	Private Sub AddScript(ByRef s As LDScript)
		Dim tmp As String
		Dim sl As LDScripts
		
		' The first script of a head type creates that type's list. Each script goes into both its
		' type list and the flat list; the flat list first, so that a UID already loaded under
		' another head type leaves it out of both.
		tmp = CStr(s.Info.HeadType)
		On Error Resume Next
		sl = m_scriptLists.Item(tmp)
		If Err.Number <> 0 Then
			sl = New LDScripts
			m_scriptLists.Add(sl, tmp)
		End If
		
		On Error GoTo AddScript_Error
		m_scripts.Add(s)
		sl.Add(s)
		
		Exit Sub
AddScript_Error: 
		' With duplicates ignored, the script is dropped without a message and ProcessFile still
		' returns 0.
		If Not m_ignoreDuplicates Then
			m_error.SetErrStr(("AddScript Error - Duplicate UID " & s.Info.UID & " in " & s.FileName))
			' Error 12999 passes through ProcessFile to Initialize's handler, which ends the
			' folder scan.
			Err.Raise(12999, "LDCatalog:AddScript:", m_error.ErrMsg)
		End If
	End Sub
	
	Private Sub RemoveAll()
		
		Dim i As Object
		Dim sl As LDScripts
		
		If m_scriptLists Is Nothing Then
			Exit Sub
		End If
		
		For Each sl In m_scriptLists
			sl = Nothing
		Next sl
		' Count is read once and each Remove(1) shifts the rest down, so the loop empties the
		' collection.
		For i = 1 To m_scriptLists.Count() Step 1
			m_scriptLists.Remove(1)
		Next i
		
	End Sub
	
	Private Sub Class_Initialize_Renamed()
		m_ignoreDuplicates = False
	End Sub
	Public Sub New()
		MyBase.New()
		' m_error is made here so LastError works before Initialize; the script lists wait for
		' Initialize.
		m_error = New CErrCode
		Class_Initialize_Renamed()
	End Sub
	
	Private Sub Class_Terminate_Renamed()
		
		Call RemoveAll()
		
		m_scriptLists = Nothing
		m_scripts = Nothing
		
	End Sub
	Protected Overloads Overrides Sub Finalize()
		Class_Terminate_Renamed()
		MyBase.Finalize()
	End Sub
End Class
