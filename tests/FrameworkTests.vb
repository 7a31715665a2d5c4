''' <summary>TransferOptions.InitLists, NLS and the preferences read through MyProgramOptions.</summary>
Public Class FrameworkTests

    <Fact>
    Public Sub InitLists_NumbersFieldsFillsTranslatorsAndNamesEachFault()
        Dim opts As New TransferOptions
        opts.IDFields.Add(Fld("prop", "DocumentNumber"))
        opts.ElementFields.AddRange({Fld("BL", "id"), Fld("NODE", "id", "bogus"), Fld("CPROP", "Finish", "Translate", "zinc=ZN;paint")})
        opts.StructureFields.Add(Fld("NODE", "id"))

        ' Faults are joined by new lines with none at the end, so splitting gives exactly one
        ' entry per fault.
        Dim faults As String() = opts.InitLists({"PROP", "CPROP", "NODE"}.ToList, {"BL"}.ToList, {"STRING", "TRANSLATE"}.ToList).Split({vbNewLine}, StringSplitOptions.None)

        ' The five faults come in field order: the ID fields, the element fields 2, 3 and 4, then
        ' the structure field, which got number 5.
        Assert.Equal(5, faults.Length)
        Assert.Contains("Two ID fields", faults(0))
        Assert.Contains("from BL.id", faults(1))
        Assert.Contains("(bogus)", faults(2))
        Assert.Contains("paint", faults(3))
        Assert.Contains("(5)", faults(4))
        ' Numbers run 1 to 5 across the ID, Element and Structure lists in that order. Fields with
        ' faults are numbered too.
        Assert.Equal({1, 2, 3, 4, 5}, opts.IDFields.Concat(opts.ElementFields).Concat(opts.StructureFields).Select(Function(f) f.FieldID))
        ' The zinc=ZN entry is still loaded even though the paint entry in the same table is
        ' faulty.
        Assert.Equal("ZN", opts.ElementFields(2).Translator("zinc"))
    End Sub

    <Fact>
    Public Sub NLS_FoundNotFoundAndWithArguments()
        Dim file As String = Path.Combine(NewFolder(), "texts.txt")
        ' The lines are a comment line, which is skipped, then key=value lines, one of which holds
        ' format placeholders.
        IO.File.WriteAllLines(file, {"# comment", "Form1.ButtonOK=OK", "Parse.ReadingError=Error reading {0}: {1}"})
        Dim nls As New VALRETIA.Framework.Text.NLS(file)
        Dim result As Integer = -1

        Assert.Equal("OK", nls.GetNLString("Form1.ButtonOK", result))
        Assert.Equal(0, result)
        Assert.Equal("Error reading a: b", nls.GetNLString("Parse.ReadingError", result, "a", "b"))
        ' An unknown key returns the key itself and sets result above 0, where a found key sets it
        ' to 0.
        Assert.Equal("No.Such.Key", nls.GetNLString("No.Such.Key", result))
        Assert.True(result > 0)
    End Sub

    <Fact>
    Public Sub GlobalPreferences_ValidFileIsRead()
        Dim folder As String = NewFolder()
        GlobalXml(folder).Save(Path.Combine(folder, "ExpERP.xml"))

        ' The global preferences are read from ExpERP.xml in the folder given.
        Dim prefs As New MyProgramOptions(folder)

        Assert.True(prefs.HasGlobalPrefs, prefs.GlobalPrefsError)
        Assert.Equal(folder, prefs.PrefsOutput.TargetPath)
        Assert.Equal(Interfaces.ITransferOutputOptions.eOutputNodeMode.AllInOneFile, prefs.PrefsOutput.OutputNodesMode)
        Assert.Equal(";", prefs.PrefsOutput.NodeFieldSeparator)
        Assert.Equal("|", prefs.PrefsOutput.BomFieldSeparator)
        Assert.Equal({"ID", "Material"}, prefs.PrefsTransfer.ElementFields.Select(Function(f) f.Name))
        ' The third structure field, since the list counts from 0.
        Assert.Equal("quantity", prefs.PrefsTransfer.StructureFields(2).SourceName)
        Assert.Equal(2, prefs.PrefsTransfer.IDFields.Count)
    End Sub

    <Theory>
    <InlineData("missing", "Preferences not found")>
    <InlineData("not xml", "no valid XML")>
    <InlineData("no section", "section TransferOptions missing")>
    <InlineData("no target", "Target Path not found")>
    <InlineData("no element fields", "No Element fields")>
    <InlineData("no structure fields", "No Structure fields")>
    Public Sub GlobalPreferences_FaultsAreRefusedWithTheirReason(ByVal Fault As String, ByVal Reason As String)
        Dim folder As String = NewFolder()
        ' GlobalXml takes the target path, whether to write Element fields and whether to write
        ' Structure fields. "no target" points at a folder that does not exist.
        Dim xml As XElement = GlobalXml(If(Fault = "no target", Path.Combine(folder, "gone"), folder), Fault <> "no element fields", Fault <> "no structure fields")
        If Fault = "no section" Then xml.Element("TransferOptions").Remove()
        ' Plain text in place of XML.
        If Fault = "not xml" Then IO.File.WriteAllText(Path.Combine(folder, "ExpERP.xml"), "TargetPath=" & folder)
        If Fault <> "missing" AndAlso Fault <> "not xml" Then xml.Save(Path.Combine(folder, "ExpERP.xml"))

        Dim prefs As New MyProgramOptions(folder)

        Assert.False(prefs.HasGlobalPrefs)
        Assert.Contains(Reason, prefs.GlobalPrefsError)
    End Sub

    <Fact>
    Public Sub PrivateOptions_AreSavedAndReadBack()
        ' The empty folder does not affect the private preferences file. That file is shared with
        ' the position test in AddInTests, which also deletes it.
        Dim prefs As New MyProgramOptions("")
        IO.File.Delete(prefs.PrivatePrefsFilename)
        ' With no saved file, a fresh instance reports NoPosition.
        Assert.Equal(VALRETIA.SETool.Framework.ToolBase.NoPosition, New MyProgramOptions("").PrivateConfig.ToolForm1Left)
        prefs.PrivateConfig.ToolForm1Left = 120
        prefs.PrivateConfig.ToolForm1Top = 80

        prefs.SaveMyUserChanges()
        ' A new instance must read back what SaveMyUserChanges wrote.
        Dim again As New MyProgramOptions("")

        Assert.Equal(120, again.PrivateConfig.ToolForm1Left)
        Assert.Equal(80, again.PrivateConfig.ToolForm1Top)
    End Sub

End Class
