' A caller of the library: loads a folder of LD script files and prints the scripts of one head type.
' Usage: mono Example.exe FOLDER HEADTYPE
Module Program
    ''' <summary>
    ''' WithEvents lets catalog_ProcessingFile below handle the ProcessingFile event that Initialize
    ''' raises for each file it loads.
    ''' </summary>
    Private WithEvents catalog As New BelreRen.LDCatalog

    Sub Main(ByVal args() As String)
        ' args(0) is the folder; the result of Initialize goes unchecked, so a failure shows only
        ' in the count and LastError printed next.
        catalog.Initialize(args(0))
        Console.WriteLine("TotalCount: " & catalog.TotalCount)
        Console.WriteLine("LastError: " & catalog.LastError)
        ' Nothing means that no script has this head type.
        Dim scripts = catalog.FindList(CShort(args(1)))
        If scripts Is Nothing Then Return
        ' The list's Item counts from 1, Vars runs from 0 to 9 and GetItem counts from 1.
        For i As Short = 1 To scripts.Count
            Dim script = scripts.Item(i)
            Console.WriteLine(script.Info.LoopName & " (UID " & script.Info.UID & ")")
            For v As Short = 0 To 9
                With script.Vars(v)
                    If .InUse = 1 Then Console.WriteLine("  " & .VarName & " " & .Description & ": " & .Default_Value & " in " & .Min & " to " & .Max)
                End With
            Next
            For n As Short = 1 To script.ScriptLines.Count
                With script.ScriptLines.GetItem(n)
                    Console.WriteLine("  line " & n & ": x " & .Data.X & ", y " & .Data.Y & ", z " & .Data.Z & ", theta " & .Data.Theta & "  " & .Comment)
                End With
            Next
        Next
    End Sub

    Private Sub catalog_ProcessingFile(ByRef FileName As String) Handles catalog.ProcessingFile
        Console.WriteLine("Loading " & FileName)
    End Sub
End Module
